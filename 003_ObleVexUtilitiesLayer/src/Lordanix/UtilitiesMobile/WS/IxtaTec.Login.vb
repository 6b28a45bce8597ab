' Authenticates a user against the remote service, turns its reply into the shared application
' state held on AppBase, and also offers a helper that reads the server clock. Login joins the
' credentials with pipes, compresses them, sends them through CallFunction and decompresses the
' reply. A numeric reply is mapped to a ResultadosLogin value. Any other reply is parsed as a
' pipe-separated user record whose optional fields are applied one by one as the record grows. The
' outcome is published through LoggedIn, the stored credentials, the LoginComplete event and
' LastresultadoLogin, while GetFechaHoraAPI fetches a compressed fourteen-digit timestamp over
' REST and stores it as ServerDateTime.
Imports ObleVex.UtilitiesLayer.Code
Imports ObleVex.UtilitiesLayer.Structures

Namespace Lordanix.UtilitiesMobile.WS
''' <summary>
''' Gestión del webserver
''' </summary>
Partial Public Class IxtaTec
    Implements IDisposable

    ''' <summary>
    ''' Sends credentials as user|password|device and fills global state from the reply; it returns
    ''' no value, so callers learn the outcome from the LoginComplete event, LastresultadoLogin or
    ''' AppBase.LoggedIn.
    ''' </summary>
    Public Async Function Login(usuario As String, pass As String) As Task
        Dim deviceId As String = String.Empty
        Dim resultado As ResultadosLogin = ResultadosLogin.Correcto
        Try
            ' If reading the device id throws, the literal "Err" is sent in the third slot so the
            ' request still carries three fields.
            deviceId = AppBase.DeviceId
        Catch ex As Exception
            deviceId = "Err"
        End Try
        Dim newData As String = String.Format("{0}|{1}|{2}",
                                usuario,
                                pass,
                                deviceId)
        ' The payload is compressed without Base64 before being wrapped in the arguments, and the
        ' reply is unpacked with the matching decompression call.
        newData = CompressionUtilities.ZipCompress_NoBase64(newData)
        Dim arg As AppArguments = New AppArguments With {.Datos = {newData}, .Funcion = _EnumAppFunctions.F001_Login}
        Dim result = Await CallFunction(arg, _EnumAppFunctions.F001_Login, False)
        newData = result.ResultString
        ' A reply that fails to decompress is kept as received and handled by the checks below.
        Try
            newData = CompressionUtilities.ZipDeCompress_NoBase64(newData)
        Catch ex As Exception

        End Try
        ' A purely numeric reply is a status code rather than a profile; values 1 through 6 map
        ' directly onto ResultadosLogin and any other number becomes Errores, so "4" gives value 4
        ' and "9" gives Errores.
        If (AppBase.IsNumeric(newData)) Then

            Select Case newData
                Case 1, 2, 3, 4, 5, 6
                    resultado = CType(newData, ResultadosLogin)
                Case Else
                    resultado = ResultadosLogin.Errores
            End Select
        Else

            ' Decompression is tried again on the text, and if it throws the text is left
            ' unchanged.
            Try
                newData = CompressionUtilities.ZipDeCompress_NoBase64(newData)
            Catch ex As Exception

            End Try
            newData = AppBase.zGetXmlItem(newData, "user")

            ' Without a pipe the user item cannot be a record, so the reply counts as an
            ' unrecognized format.
            If (String.IsNullOrWhiteSpace(newData) OrElse Not newData.Contains("|")) Then
                resultado = ResultadosLogin.FormatoNoReconocido
            Else
                Dim args As String() = newData.Split("|"c)
                ' Positions 0 to 3 are read unconditionally, and every later position is read only
                ' when the array is long enough, so shorter records are still accepted.
                If (args.Length < 5) Then
                    resultado = ResultadosLogin.FormatoNoReconocido
                Else
                    Try
                        AppBase.gUsuario = New UserAccount()
                        AppBase.gUsuario.Empresa = CInt(args(0))
                        AppBase.gUsuario.Trabajador = args(1)
                        ' A non-numeric third field is kept as EssentialsId, and UserId is set to
                        ' -1 to mark that case.
                        If (AppBase.IsNumeric(args(2))) Then
                            AppBase.gUsuario.UserId = CInt(args(2))
                        Else
                            AppBase.gUsuario.UserId = -1
                            AppBase.gUsuario.EssentialsId = args(2)
                        End If
                        AppBase.gUsuario.Nombre = args(3)

                        AppBase.gUsuario.Username = usuario
                        AppBase.gUsuario.Passw = pass
                        If (args.Length > 5 AndAlso AppBase.IsNumeric(args(5))) Then AppBase.AppType = CType(args(5), AppBase.enumAppTypes)

                    Catch ex As Exception
                        ' On any failure parsing the core fields, the profile and stored
                        ' credentials are cleared. Because gUsuario is then Nothing, the blocks
                        ' below that need it are skipped and LoggedIn ends up False, although the
                        ' other optional fields are still applied.
                        AppBase.gUsuario = Nothing
                        _login = String.Empty
                        _pass = String.Empty
                        resultado = ResultadosLogin.FormatoNoReconocido
                        AppBase.AppType = AppBase.enumAppTypes.None
                    End Try
                    If (args.Length > 6) Then

                        Try
                            AppBase.Modulos = args(6)
                            ' A numeric module field is replaced by a fixed module list.
                            If (AppBase.IsNumeric(AppBase.Modulos)) Then AppBase.Modulos = "$PRE$ACC$INTROM$"

                        Catch ex As Exception
                            AppBase.Modulos = ""
                        End Try
                    End If

                    If (args.Length > 7) Then

                        Try
                            AppBase.SN = args(7)
                        Catch x As Exception
                            AppBase.SN = ""
                        End Try
                    End If


                    If (args.Length > 8 AndAlso AppBase.gUsuario IsNot Nothing) Then
                        Try
                            AppBase.gUsuario.IsSupervisor = (args(8) = "1")
                        Catch ex As Exception
                            AppBase.gUsuario.IsSupervisor = False
                        End Try
                    End If

                    If (args.Length > 9) Then
                        Try
                            AppBase.Botones = args(9)
                        Catch x As Exception
                            AppBase.Botones = ""
                        End Try
                    End If

                    If (args.Length > 10) Then
                        Try
                            AppBase.bObligarGPS = (args(10) = "1")
                        Catch ex As Exception
                            AppBase.bObligarGPS = True
                        End Try
                    End If

                    If (args.Length > 11) Then
                        Try
                            AppBase.bPuedeCambiarPWD = (args(11) = "1")
                        Catch ex As Exception
                            AppBase.bPuedeCambiarPWD = False
                        End Try
                    End If

                    If (args.Length > 13 AndAlso AppBase.gUsuario IsNot Nothing) Then
                        Try
                            AppBase.gUsuario.SupervisoresOf = args(12)
                            AppBase.gUsuario.SupervisorDirecto = (args(13) = "1")
                        Catch ex As Exception
                            AppBase.gUsuario.SupervisorDirecto = False
                        End Try
                    End If

                    If (args.Length > 14 AndAlso AppBase.gUsuario IsNot Nothing) Then
                        Try
                            AppBase.gUsuario.DirectAccept = (args(14) = "1")
                        Catch ex As Exception
                            AppBase.gUsuario.DirectAccept = False
                        End Try
                    End If

                    If (args.Length > 15) Then

                        Try

                            If (Not String.IsNullOrWhiteSpace(args(15))) Then AppBase.HostSignal = args(15)
                        Catch
                            AppBase.HostSignal = String.Empty
                        End Try
                    End If

                    ' The incident filter, EvacuationOf and ModoIntegrator are reset before
                    ' parsing so a shorter record does not leave values from an earlier login; the
                    ' other globals set below keep their previous values when their field is
                    ' absent.
                    AppBase.FiltroIncidencias = New List(Of Integer)
                    If (args.Length > 16) Then

                        Try

                            If (Not String.IsNullOrWhiteSpace(args(16))) Then
                                ' Comma-separated ids are parsed one by one and non-numeric
                                ' entries are dropped, so "3,x,7" yields 3 and 7.
                                If (args(16).Contains(",")) Then
                                    Dim p As String() = args(16).Split(","c)
                                    For Each v As String In p
                                        If (AppBase.IsNumeric(v)) Then AppBase.FiltroIncidencias.Add(CInt(v))
                                    Next
                                Else
                                    If (AppBase.IsNumeric(args(16))) Then
                                        AppBase.FiltroIncidencias.Add(CInt(args(16)))
                                    End If

                                End If

                            End If
                        Catch
                            AppBase.FiltroIncidencias = New List(Of Integer)
                        End Try
                    End If

                    AppBase.EvacuationOf = String.Empty
                    If (args.Length > 17) Then

                        Try

                            AppBase.EvacuationOf = args(17)
                        Catch
                        End Try
                    End If

                    AppBase.ModoIntegrator = False
                    If (args.Length > 18 AndAlso AppBase.IsNumeric(args(18))) Then

                        Try

                            ' Integrator mode is turned on only after the type value converts.
                            AppBase.IntegratorTipoProg = CType(CInt(args(18)), AppBase.enumAppTypes)
                            AppBase.ModoIntegrator = True
                        Catch
                        End Try
                    End If

                    If (args.Length > 19 AndAlso AppBase.IsNumeric(args(19))) Then

                        Try

                            AppBase.SOL_WEB_SOLICITUD_EDITEXPIRED = (CInt(args(19)) = 1)
                        Catch
                        End Try
                    End If

                    If (args.Length > 20 AndAlso AppBase.IsNumeric(args(20))) Then AppBase.ModoEvacuacionOnline = (CInt(args(20)) = 1)

                    If (args.Length > 21 AndAlso AppBase.gUsuario IsNot Nothing) Then AppBase.gUsuario.SupervisorIsNivelZero = (args(21) = "1")

                    If (AppBase.gUsuario Is Nothing) Then
                        AppBase.TrabajadorSeleccionado = Nothing
                    Else
                        ' The selected worker defaults to the logged-in user's own company, worker
                        ' code and name.
                        AppBase.TrabajadorSeleccionado = New Trabajador() With {.Empresa = AppBase.gUsuario.Empresa, .Trabajador = AppBase.gUsuario.Trabajador, .TrabajadorName = AppBase.gUsuario.Nombre}
                    End If

                    If (args.Length > 22) Then AppBase.ModoDobleFactor = (args(22) = "1")

                    If (args.Length > 23) Then

                        Dim v As String = args(23)
                        ' The limit field holds two eight-digit year-month-day dates. Characters
                        ' 0–7 give the start, character 8 is skipped and characters 9–16 give the
                        ' end. An invalid first date leaves both limits as they were, and an
                        ' invalid second date leaves only the start updated.
                        If (Not String.IsNullOrWhiteSpace(v) AndAlso v.Length = 17) Then

                            Try

                                Dim dd As Date = New Date(CInt(v.Substring(0, 4)), CInt(v.Substring(4, 2)), CInt(v.Substring(6, 2)))
                                AppBase.FechaIniLimit = dd
                                dd = New Date(CInt(v.Substring(9, 4)), CInt(v.Substring(13, 2)), CInt(v.Substring(15, 2)))
                                AppBase.FechaFinLimit = dd
                            Catch
                            End Try
                        End If
                    End If

                    If (args.Length > 24) Then
                        AppBase.TrabInfo_Marcajes = args(24)

                    End If

                    If (args.Length > 25 AndAlso AppBase.IsNumeric(args(25))) Then

                        AppBase.TrabInfo_Minutos = CInt(args(25))
                    End If

                    If (args.Length > 26) Then
                        AppBase.info_dep_sec = args(26)

                    End If

                    If (args.Length > 27) Then
                        AppBase.TrabInfo_fotoBase64 = args(27)
                    End If

                    If (args.Length > 28) Then
                        AppBase.Solicitudes_HasEditMarcs = (args(28) = "1")
                    End If

                End If


            End If

        End If

        ' LoggedIn requires a correct result and a user profile. A numeric result code does not
        ' touch gUsuario here.
        AppBase.LoggedIn = (resultado = ResultadosLogin.Correcto AndAlso AppBase.gUsuario IsNot Nothing)

        ' Credentials are kept only after a successful login.
        If (AppBase.LoggedIn) Then
            _login = usuario
            _pass = pass
        End If

        ' The event fires before LastresultadoLogin is updated, so handlers reading that property
        ' still see the previous result.
        RaiseEvent LoginComplete(resultado)
        LastresultadoLogin = resultado
    End Function
    ''' <summary>
    ''' Returns True only when the decompressed reply is numeric, is exactly fourteen characters
    ''' after trimming and forms a valid date-time; request or decompression errors are rethrown to
    ''' the caller.
    ''' </summary>
    Public Async Function GetFechaHoraAPI() As Task(Of Boolean)
        Dim result As Boolean = False

        Try
            Dim es As String = Await RestConn.RestSend(AppBase.urlAPI & "/getfechahora", "G", String.Empty)
            Dim newData As String = CompressionUtilities.ZipDeCompress_NoBase64(es)
            If (AppBase.IsNumeric(newData) AndAlso newData.Trim.Length = 14) Then
                Try

                    Dim v As String = newData.Trim
                    ' Digits are read as year (4 digits), then month, day, hour, minute and second
                    ' (2 digits each); an out-of-range part throws and the result becomes False.
                    AppBase.ServerDateTime = New DateTime(CInt(v.Substring(0, 4)), CInt(v.Substring(4, 2)), CInt(v.Substring(6, 2)), CInt(v.Substring(8, 2)), CInt(v.Substring(10, 2)), CInt(v.Substring(12, 2)))
                    result = True
                Catch ex As Exception
                    result = False
                End Try
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function

End Class
End Namespace
