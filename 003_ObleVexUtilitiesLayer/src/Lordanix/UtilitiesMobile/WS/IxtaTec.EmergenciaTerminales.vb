' These members call numbered remote app functions through CallFunction and turn the replies into
' typed lists or objects. Each method fills an AppArguments, awaits the call, and throws a
' WebserviceException when the reply is flagged as an error. Otherwise it decompresses
' ResultString and parses it as '#'-separated records of '|'-separated fields wrapped in tags.
' Parse errors are wrapped with "Err 03", "Err 02" and "Err 01" prefixes as they pass up through
' the nested Try blocks. NotLoggedException is rethrown unwrapped so callers can react to a lost
' session.
Imports System.Runtime.CompilerServices
Imports ObleVex.UtilitiesLayer.Code
Imports ObleVex.UtilitiesLayer.Structures


Namespace Lordanix.UtilitiesMobile.WS

    Partial Public Class IxtaTec

#Region "Emergencia"

        ''' <summary>
        ''' Returns the emergency entries for a user or for a company and worker pair. The list is
        ''' empty when the reply is blank or holds no parsable records.
        ''' </summary>
        Public Async Function GetListadoEmergencia(UserId As Integer, empresa As Integer, trabajador As String) As Task(Of List(Of Emergencia))


            Dim res As New GetAperturaPuertasResult
            Dim lst As New List(Of Emergencia)
            Dim args As AppArguments

            args = New AppArguments
            ' A negative UserId means the caller is identifying a company and worker. Otherwise
            ' UserId is sent in the Empresa field and Trabajador is left unset.
            If UserId < 0 Then
                args.Empresa = empresa
                args.Trabajador = trabajador
            Else
                args.Empresa = UserId
            End If

            Try
                Dim rec As AppResult = Await CallFunction(args, _EnumAppFunctions.F019_ListadoEmergencia, False)

                ' This Throw is inside the outer Try. Unless the exception is a
                ' NotLoggedException, the general handler below wraps it again as "Err 01: " plus
                ' its message.
                If rec.IsError Then
                    Throw New WebserviceException(rec.ResultString, "GetListadoEmergencia", rec)
                Else

                    Dim zDevuelve As String = rec.ResultString
                    If Not String.IsNullOrWhiteSpace(zDevuelve) Then
                        Try

                            zDevuelve = CompressionUtilities.ZipDeCompress_NoBase64(zDevuelve)
                            ' Records are only read when the payload contains a '#'. A reply with
                            ' a single record and no separator gives an empty list.
                            If Not String.IsNullOrWhiteSpace(zDevuelve) AndAlso zDevuelve.Contains("#") Then
                                For Each linea In zDevuelve.Split("#"c)
                                    If linea.Contains("|") Then
                                        Try
                                            ' FromSerialized receives the whole segment, tag
                                            ' included. Segments without '|' or the Emergencia tag
                                            ' are skipped silently.
                                            If linea.Contains("<Emergencia>") Then
                                                Dim t As New Emergencia
                                                t.FromSerialized(linea)
                                                If t IsNot Nothing Then lst.Add(t)
                                            End If
                                        Catch ex As Exception
                                            Throw New WebserviceException("Err 03: " & ex.Message, ex, "GetListadoEmergencia", Nothing)
                                        End Try
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                            Throw New WebserviceException("Err 02: " & ex.Message, ex, "GetListadoEmergencia", Nothing)
                        End Try
                    End If


                End If
                ' Blank replies fall through to here, so callers get an empty list and never
                ' Nothing.
                Return lst

            Catch ex As NotLoggedException
                Throw ex
            Catch ex As Exception
                Throw New WebserviceException("Err 01: " & ex.Message, ex, "GetListadoEmergencia", Nothing)
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Sends a message to the server log. Every exception, including a lost session, is
        ''' swallowed, so the returned value is always True and does not show whether the call
        ''' succeeded.
        ''' </summary>
        Public Async Function LogInfo(Mensaje As String) As Task(Of Boolean)
            Try
                Dim args As New AppArguments
                ReDim args.Datos(0)
                ' The message is compressed before it is placed in the single Datos slot that the
                ' log function reads.
                args.Datos(0) = CompressionUtilities.ZipCompress_NoBase64(Mensaje)
                Dim rec As AppResult = Await CallFunction(args, _EnumAppFunctions.F999_LogMobile, False)
            Catch ex As NotLoggedException

            Catch ex As Exception

            End Try
            Return True
        End Function

        ''' <summary>
        ''' Lists the terminals across all companies, optionally limited to the given reader types.
        ''' Each record needs at least three '|' fields: id, description and reader type.
        ''' </summary>
        Public Async Function GetTerminales(ParamArray TiposLector() As Integer) As Task(Of List(Of Terminal))
            Dim lst As New List(Of Terminal)
            Dim args As AppArguments

            args = New AppArguments
            args.Empresa = -1 'Obten todas las empresas 
            args.Trabajador = ""
            args.FechaIni = Date.Now

            Dim lTiposLector As String = String.Empty
            ' The types are joined with a leading comma that is then removed. For example, 2 and 5
            ' give ",2,5" and then "2,5". No arguments leave an empty string, which is still sent.
            For Each tp As Integer In TiposLector
                lTiposLector &= "," & tp
            Next
            If Not String.IsNullOrWhiteSpace(lTiposLector) Then
                lTiposLector = lTiposLector.Substring(1)
            End If

            ReDim args.Datos(0)
            ' Unlike the worker lookup, this filter is sent uncompressed.
            args.Datos(0) = lTiposLector

            Try
                Dim rec As AppResult = Await CallFunction(args, _EnumAppFunctions.F020_GetTerminalesList, False)

                If rec.IsError Then
                    Throw New WebserviceException(rec.ResultString, "GetTerminales", rec)
                Else

                    Dim zDevuelve As String = rec.ResultString
                    If Not String.IsNullOrWhiteSpace(zDevuelve) Then
                        Try

                            zDevuelve = CompressionUtilities.ZipDeCompress_NoBase64(zDevuelve)
                            If Not String.IsNullOrWhiteSpace(zDevuelve) AndAlso zDevuelve.Contains("#") Then
                                For Each linea In zDevuelve.Split("#"c)
                                    If linea.Contains("|") Then
                                        Try
                                            If linea.Contains("<terminal>") Then
                                                ' Only the text returned by zGetXmlItem for the
                                                ' terminal tag is split. A blank result skips the
                                                ' segment.
                                                linea = AppBase.zGetXmlItem(linea, "terminal")
                                                If Not String.IsNullOrWhiteSpace(linea) Then
                                                    Dim res As String() = linea.Split("|"c)
                                                    Dim TL As Terminal = Nothing
                                                    ' Segments with fewer than three fields are dropped
                                                    ' without error. A non-numeric id or reader type
                                                    ' makes CInt throw, which surfaces as "Err 03".
                                                    If res.Length >= 3 Then
                                                        TL = New Terminal With {.TerminalId = CInt(res(0)), .Descripcion = res(1), .TipoLector = CInt(res(2))}
                                                        lst.Add(TL)
                                                    End If
                                                End If
                                            End If
                                        Catch ex As Exception
                                            Throw New WebserviceException("Err 03: " & ex.Message, ex, "GetTerminales", Nothing)
                                        End Try
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                            Throw New WebserviceException("Err 02: " & ex.Message, ex, "GetTerminales", Nothing)
                        End Try
                    End If


                End If
                Return lst

            Catch ex As NotLoggedException
                Throw ex
            Catch ex As Exception
                Throw New WebserviceException("Err 01: " & ex.Message, ex, "GetTerminales", Nothing)
            End Try
        End Function


        ''' <summary>
        ''' Returns the identification media of one worker. The reply is a single tagged block, not
        ''' '#'-separated records.
        ''' </summary>
        Public Async Function GetMediosTrab(Empresa As Integer, trabajador As String) As Task(Of List(Of String))


            Dim lst As New List(Of String)
            Dim args As AppArguments

            args = New AppArguments
            args.Empresa = Empresa
            args.Trabajador = trabajador
            args.FechaIni = Date.Now

            Try
                Dim rec As AppResult = Await CallFunction(args, _EnumAppFunctions.F021_GetMediosTrab, False)

                If rec.IsError Then
                    Throw New WebserviceException(rec.ResultString, "GetMediosTrab", rec)
                Else

                    Dim zDevuelve As String = rec.ResultString
                    If Not String.IsNullOrWhiteSpace(zDevuelve) Then
                        Try

                            zDevuelve = CompressionUtilities.ZipDeCompress_NoBase64(zDevuelve)
                            ' The payload must contain a '|' to be read. A worker with exactly one
                            ' medium and no separator yields an empty list.
                            If zDevuelve.Contains("|") Then
                                Try
                                    If zDevuelve.Contains("<medios>") Then
                                        zDevuelve = AppBase.zGetXmlItem(zDevuelve, "medios")
                                        If Not String.IsNullOrWhiteSpace(zDevuelve) Then
                                            Dim res As String() = zDevuelve.Split("|"c)
                                            ' Every field becomes an entry, empty ones included.
                                            ' For example, "A|B|" gives "A", "B" and "".
                                            lst = res.ToList
                                        End If
                                    End If

                                Catch ex As Exception
                                    Throw New WebserviceException("Err 03: " & ex.Message, ex, "GetMediosTrab", Nothing)
                                End Try
                            End If
                        Catch ex As Exception
                            Throw New WebserviceException("Err 02: " & ex.Message, ex, "GetMediosTrab", Nothing)
                        End Try
                    End If


                End If
                Return lst

            Catch ex As NotLoggedException
                Throw ex
            Catch ex As Exception
                Throw New WebserviceException("Err 01: " & ex.Message, ex, "GetMediosTrab", Nothing)
            End Try
        End Function

        ' Left out: the copy in UtilitiesMobile.vb, with the values the service takes, is the one built.
#If FIND_TRABAJADOR_TIPO_COPY Then
        Public Enum FindTrabajadorTipoEnum
            PorDigMedio
            NumTarjeta
        End Enum
#End If

        ''' <summary>
        ''' Looks up one worker by the given search kind and value across all companies. It returns
        ''' Nothing when the reply is blank or lacks the Trab tag or a '|'.
        ''' </summary>
        Public Async Function FindTrabajador(tipo As FindTrabajadorTipoEnum, valor As String) As Task(Of Trabajador)
            Dim lst As New List(Of String)
            Dim args As AppArguments
            Dim trab As Trabajador = Nothing

            args = New AppArguments
            args.Empresa = -1
            args.Trabajador = ""
            args.FechaIni = Date.Now

            ReDim args.Datos(0)
            ' The kind is sent as its integer value ahead of the search value, then compressed.
            ' For example, a kind whose value is 1 with "1234" becomes "1|1234" before
            ' compression.
            args.Datos(0) = CompressionUtilities.ZipCompress_NoBase64(String.Format("{0}|{1}", CInt(tipo).ToString, valor))
            Try
                Dim rec As AppResult = Await CallFunction(args, _EnumAppFunctions.F022_FindTrab, False)

                If rec.IsError Then
                    Throw New WebserviceException(rec.ResultString, "FindTrabajador", rec)
                Else

                    Dim zDevuelve As String = rec.ResultString
                    If Not String.IsNullOrWhiteSpace(zDevuelve) Then
                        Try

                            zDevuelve = CompressionUtilities.ZipDeCompress_NoBase64(zDevuelve)
                            Try
                                If zDevuelve.Contains("<Trab>") Then
                                    zDevuelve = AppBase.zGetXmlItem(zDevuelve, "Trab")
                                    ' Only the presence of a '|' is checked. A block with just two
                                    ' fields makes res(2) throw, which is reported as "Err 03".
                                    If Not String.IsNullOrWhiteSpace(zDevuelve) AndAlso zDevuelve.Contains("|") Then
                                        Dim res As String() = zDevuelve.Split("|"c)
                                        ' Fields are read in the order company, worker code,
                                        ' worker name. UserTerminal is set to -1 because the reply
                                        ' carries no terminal.
                                        trab = New Trabajador With {
                                        .Empresa = CInt(res(0)),
                                        .Trabajador = res(1),
                                        .TrabajadorName = res(2),
                                        .UserTerminal = -1L
                                    }
                                    End If
                                End If

                            Catch ex As Exception
                                Throw New WebserviceException("Err 03: " & ex.Message, ex, "FindTrabajador", Nothing)
                            End Try
                        Catch ex As Exception
                            Throw New WebserviceException("Err 02: " & ex.Message, ex, "FindTrabajador", Nothing)
                        End Try
                    End If


                End If
                ' Nothing here means no worker was found. Service errors arrive as exceptions
                ' instead.
                Return trab

            Catch ex As NotLoggedException
                Throw ex
            Catch ex As Exception
                Throw New WebserviceException("Err 01: " & ex.Message, ex, "FindTrabajador", Nothing)
            End Try
        End Function


    End Class

End Namespace
