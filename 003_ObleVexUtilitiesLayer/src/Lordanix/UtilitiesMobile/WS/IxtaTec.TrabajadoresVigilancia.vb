' Fetches vigilance data from the remote service and sends guard check-ins to it: a supervisor's
' workers, one worker's details, assigned rounds, incident types and guard configuration. Each
' call builds AppArguments, often from the logged-in user in AppBase.gUsuario, passes them to
' CallFunction with a function code, and turns an error result into a WebserviceException. Text
' replies are decompressed with ZipDeCompress_NoBase64, split into records on "#" and, within a
' record, into fields on "|". NotLoggedException is rethrown to the caller; GetTrabajadoresOfSup,
' GetRondasAsignadas and GetVigIncidencias otherwise return whatever they parsed before a failure.
Imports ObleVex.UtilitiesLayer.Code
Imports ObleVex.UtilitiesLayer.Structures
Imports ObleVex.UtilitiesLayer.Structures.Vigilance

Namespace Lordanix.UtilitiesMobile.WS
Partial Public Class IxtaTec
    Implements IDisposable

    ''' <summary>
    ''' Returns the workers linked to the logged-in user, sorted by name. Any failure other than
    ''' NotLoggedException ends the work early, and the list built up to that point is returned,
    ''' possibly empty.
    ''' </summary>
    Public Async Function GetTrabajadoresOfSup() As Task(Of List(Of Trabajador))
        Dim oList As New List(Of Trabajador)
        Dim asResult As String = String.Empty
        Dim asError As String = String.Empty

        Try
            ' The user id goes in Datos as text, while Empresa and Trabajador identify the caller.
            Dim args As New AppArguments With {
                .Empresa = AppBase.gUsuario.Empresa,
                .Trabajador = AppBase.gUsuario.Trabajador,
                .Datos = New String() {AppBase.gUsuario.UserId.ToString}
            }
            Dim oResult As AppResult = Await CallFunction(args, _EnumAppFunctions.F010_GetTrabajadoresOfSup, False)
            If oResult.IsError Then
                Throw New WebserviceException(oResult.ResultString, "GetTrabajadores", oResult)
            End If

            asResult = oResult.ResultString
            If Not String.IsNullOrWhiteSpace(asResult) Then
                Try
                    asResult = CompressionUtilities.ZipDeCompress_NoBase64(asResult)
                    ' A reply with no "#" at all yields no workers, even if it holds one
                    ' well-formed record, because every record is expected to end with "#".
                    If Not String.IsNullOrWhiteSpace(asResult) AndAlso asResult.Contains("#") Then
                        For Each asItem In asResult.Split("#"c)
                            ' Splitting "a#b#" gives a trailing empty segment; the "|" test skips
                            ' it and any other segment without fields.
                            If asItem.Contains("|") Then
                                ' This inner Try confines a bad record, such as a non-numeric
                                ' company in CInt, to that record, so the loop goes on with the
                                ' next one.
                                Try
                                    asItem = AppBase.zGetXmlItem(asItem, "trab")
                                    If Not String.IsNullOrWhiteSpace(asItem) Then
                                        Dim xItems = asItem.Split("|"c)
                                        ' Company, code and name are required. For example, the
                                        ' text "1|A01|Name|55" gives Empresa 1, Trabajador "A01",
                                        ' TrabajadorName "Name" and UserTerminal 55, while
                                        ' "1|A01|Name" leaves UserTerminal at -1.
                                        If xItems.Length >= 3 Then
                                            Dim oItem As New Trabajador With {.Empresa = CInt(xItems(0)),
                                                .Trabajador = xItems(1),
                                                .TrabajadorName = xItems(2),
                                                .UserTerminal = -1
                                            }
                                            ' A fourth field that CLng cannot convert resets
                                            ' UserTerminal to -1 but still keeps the worker.
                                            Try 'El userTerminal
                                                If xItems.Length >= 4 Then
                                                    oItem.UserTerminal = CLng(xItems(3))
                                                End If
                                            Catch ex As Exception
                                                oItem.UserTerminal = -1
                                            End Try

                                            oList.Add(oItem)
                                        End If
                                    End If
                                Catch ex As Exception
                                    Dim asErr As String = "Err 03: " & ex.Message
                                End Try
                            End If
                        Next
                    End If
                Catch ex As Exception
                    asError = "Err 02: " & ex.Message
                End Try
            End If
        Catch exLogin As NotLoggedException
            Throw exLogin
        Catch ex As Exception
            asError = "Err 01: " & ex.Message
        End Try

        ' OrderBy is stable, so workers with the same name keep their order from the reply.
        Return oList.OrderBy(Function(xTr) xTr.TrabajadorName).ToList
    End Function

    ''' <summary>
    ''' Loads a worker's data and balances. The reply holds one "Trabajador" record and one
    ''' "AgendaInfo" record, each ended by "#"; a missing record gives Nothing in its place.
    ''' </summary>
    Public Async Function GetTrabajadorInfo(Empresa As Integer, Trabajador As String) As Task(Of KeyValuePair(Of Trabajador, AgendaInfo))
        Dim oTrab As Trabajador = Nothing
        Dim oAgenda As AgendaInfo = Nothing

        Try
            Dim args As New AppArguments With {.Empresa = Empresa, .Trabajador = Trabajador}
            ' Unlike the other reads, this one sends only the company and worker it was given, not
            ' the logged-in user's id.
            Dim oResult As AppResult = Await CallFunction(args, _EnumAppFunctions.F004_GetTrabajadorInfo, False)
            If oResult.IsError Then
                Throw New WebserviceException(oResult.ResultString, "GetTrabajadorInfo", oResult)
            End If

            Dim asResult As String = oResult.ResultString
            If Not String.IsNullOrWhiteSpace(asResult) Then
                asResult = CompressionUtilities.ZipDeCompress_NoBase64(asResult)
                If Not String.IsNullOrWhiteSpace(asResult) AndAlso asResult.Contains("#") Then
                    For Each asItem In asResult.Split("#"c)
                        If asItem.Contains("|") Then
                            ' The tag tests run in this order, so a segment holding both tags is
                            ' read only as a Trabajador. If a tag appears again, the later record
                            ' replaces the earlier one.
                            If asItem.Contains("<Trabajador>") Then
                                oTrab = New Trabajador
                                oTrab.FromSerialized(asItem)
                            ElseIf asItem.Contains("<AgendaInfo>") Then
                                oAgenda = New AgendaInfo
                                oAgenda.FromSerialized(asItem)
                            End If
                        End If
                    Next
                End If
            End If
        Catch exLogin As NotLoggedException
            Throw exLogin
        Catch ex As Exception
            ' Any failure, including one from decompression or FromSerialized, reaches the caller
            ' as a WebserviceException that keeps the original exception.
            Throw New WebserviceException("Err 01: " & ex.Message, ex, "GetTrabajadorInfo", Nothing)
        End Try

        Return New KeyValuePair(Of Trabajador, AgendaInfo)(oTrab, oAgenda)
    End Function

    ''' <summary>
    ''' Returns control points, rounds and passing times for the logged-in user. The three lists are
    ''' created first, so callers get empty lists, not Nothing, when the reply is empty or parsing
    ''' stops.
    ''' </summary>
    Public Async Function GetRondasAsignadas() As Task(Of RondaInfo)
        Dim oRondaInfo As New RondaInfo With {
            .Puntos = New List(Of PuntoControl),
            .Rondas = New List(Of Ronda),
            .HorasDePaso = New List(Of HorasPaso)
        }
        Dim asResult As String = String.Empty
        Dim asError As String = String.Empty

        Try
            Dim args As New AppArguments With {
                .Empresa = AppBase.gUsuario.Empresa,
                .Trabajador = AppBase.gUsuario.Trabajador,
                .Datos = New String() {AppBase.gUsuario.UserId.ToString}
            }
            Dim oResult As AppResult = Await CallFunction(args, _EnumAppFunctions.F011_GetRondaInfo, False)
            If oResult.IsError Then
                Throw New WebserviceException(oResult.ResultString, "GetRondasAsignadas", oResult)
            End If

            asResult = oResult.ResultString
            If Not String.IsNullOrWhiteSpace(asResult) Then
                Try
                    asResult = CompressionUtilities.ZipDeCompress_NoBase64(asResult)
                    If Not String.IsNullOrWhiteSpace(asResult) AndAlso asResult.Contains("#") Then
                        For Each asItem In asResult.Split("#"c)
                            If asItem.Contains("|") Then
                                Try
                                    ' Each record goes to the first list whose tag it contains,
                                    ' checked in the order HoraPaso, PuntoControl, Ronda. Records
                                    ' with none of these tags are dropped, and the type
                                    ' constructors parse the whole segment.
                                    If asItem.Contains("<HoraPaso>") Then
                                        oRondaInfo.HorasDePaso.Add(New HorasPaso(asItem))
                                    ElseIf asItem.Contains("<PuntoControl>") Then
                                        oRondaInfo.Puntos.Add(New PuntoControl(asItem))
                                    ElseIf asItem.Contains("<Ronda>") Then
                                        oRondaInfo.Rondas.Add(New Ronda(asItem))
                                    End If
                                Catch ex As Exception
                                    Dim asErr As String = "Err 03: " & ex.Message
                                End Try
                            End If
                        Next
                    End If
                Catch ex As Exception
                    asError = "Err 02: " & ex.Message
                End Try
            End If
        Catch exLogin As NotLoggedException
            Throw exLogin
        Catch ex As Exception
            asError = "Err 01: " & ex.Message
        End Try

        Return oRondaInfo
    End Function

    ''' <summary>
    ''' Sends one check-in record and returns the server's date and time, which is also stored in
    ''' AppBase.ServerDateTime for the rest of the app.
    ''' </summary>
    Public Async Function UpdateMarcaje(oMarc As Vigilance.Marcaje, Empresa As Integer, Vigilante As String) As Task(Of KeyValuePair(Of Boolean, Date))
        Dim sbMarcaje As New Text.StringBuilder
        sbMarcaje.Append(oMarc.ToSerializedString)

        Dim args As New AppArguments With {.Empresa = Empresa,
            .Trabajador = Vigilante,
            .Datos = {CompressionUtilities.ZipCompress_NoBase64(sbMarcaje.ToString)}
        }

        Dim oResult As AppResult = Await CallFunction(args, _EnumAppFunctions.F012_AddVigMarcaje, False)
        If oResult.IsError Then
            Throw New WebserviceException(oResult.ResultString, "UpdateMarcaje", oResult)
        End If

        ' The service must send the server time back as a Date in ResultObject. Without it the
        ' call fails, even though the message says the record was saved.
        If oResult.ResultObject Is Nothing OrElse Not TypeOf (oResult.ResultObject) Is Date Then
            Throw New WebserviceException("Marcaje guardado correctamente. Error al obtener la fecha del servidor.", "UpdateMarcaje", oResult)
        Else
            Dim dtMaster As Date
            Try
                AppBase.ServerDateTime = DirectCast(oResult.ResultObject, Date)
                dtMaster = AppBase.ServerDateTime
            Catch ex As Exception
                Throw New WebserviceException("Error al obtener la FH del servidor: " & ex.Message, "UpdateMarcaje", oResult)
            End Try
            ' An error result has already thrown above, so the Boolean is True whenever this line
            ' is reached.
            Return New KeyValuePair(Of Boolean, Date)(Not oResult.IsError, dtMaster)
        End If
    End Function

    ''' <summary>
    ''' Returns the incident types for a company. Each record is read from its "incidencia" item as
    ''' "number|name", for example "3|Name" gives Incidencia 3 and Nombre "Name".
    ''' </summary>
    Public Async Function GetVigIncidencias(Empresa As Integer) As Task(Of List(Of Incidencia))
        Dim oList As New List(Of Incidencia)
        Dim asResult As String = String.Empty
        Dim asError As String = String.Empty

        Try
            Dim args As New AppArguments With {.Empresa = Empresa}
            Dim oResult As AppResult = Await CallFunction(args, _EnumAppFunctions.F013_GetVigIncidencias, False)
            If oResult.IsError Then
                Throw New WebserviceException(oResult.ResultString, "GetIncidencias", oResult)
            End If

            asResult = oResult.ResultString
            If Not String.IsNullOrWhiteSpace(asResult) Then
                Try
                    Try
                        asResult = CompressionUtilities.ZipDeCompress_NoBase64(asResult)
                    Catch ex As Exception
                        ' When decompression fails, the raw reply becomes the exception message.
                        ' The catch below stops parsing and an empty list is returned.
                        Throw New Exception(asResult)
                    End Try
                    If Not String.IsNullOrWhiteSpace(asResult) AndAlso asResult.Contains("#") Then
                        For Each asItem In asResult.Split("#"c)
                            If asItem.Contains("|") Then
                                Try
                                    asItem = AppBase.zGetXmlItem(asItem, "incidencia")
                                    If Not String.IsNullOrWhiteSpace(asItem) Then
                                        Dim xItems = asItem.Split("|"c)
                                        ' A record needs at least two fields, and a first field
                                        ' that CInt cannot convert skips only that record.
                                        If xItems.Length >= 2 Then
                                            Dim oItem As New Incidencia With {.Incidencia = CInt(xItems(0)),
                                                .Nombre = xItems(1)
                                            }
                                            oList.Add(oItem)
                                        End If
                                    End If
                                Catch ex As Exception
                                    Dim asErr As String = "Err 03: " & ex.Message
                                End Try
                            End If
                        Next
                    End If
                Catch ex As Exception
                    asError = "Err 02: " & ex.Message
                End Try
            End If
        Catch exLogin As NotLoggedException
            Throw exLogin
        Catch ex As Exception
            asError = "Err 01: " & ex.Message
        End Try

        Return oList
    End Function

#Region "Config"

    ''' <summary>
    ''' Reads the guard configuration. Only the first "#"-separated field is used, as
    ''' TipoValidacion, so a reply of "2#" sets it to 2. A reply without "#" leaves the default
    ''' Ws_vig_config.
    ''' </summary>
    Public Async Function GetVigConfig(Empresa As Integer, Vigilante As String) As Task(Of Ws_vig_config)
        Dim oConfig As New Ws_vig_config
        Try
            Dim args As New AppArguments With {
                .Empresa = Empresa,
                .Trabajador = Vigilante
            }
            Dim oResult As AppResult = Await CallFunction(args, _EnumAppFunctions.F014_GetVigConfig, False)
            If oResult.IsError Then
                Throw New WebserviceException(oResult.ResultString, "GetVigConfig", oResult)
            End If

            Dim sResult = oResult.ResultString
            ' There is no empty check before decompressing here, unlike the other reads. Whatever
            ' ZipDeCompress_NoBase64 does with an empty reply decides the result, and any
            ' exception is wrapped below.
            sResult = CompressionUtilities.ZipDeCompress_NoBase64(sResult)
            If Not String.IsNullOrWhiteSpace(sResult) AndAlso sResult.Contains("#") Then
                Dim aItems = sResult.Split("#"c)

                oConfig.TipoValidacion = CInt(aItems(0))
            End If

        Catch exLogin As NotLoggedException
            Throw exLogin
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, "GetVigConfig", Nothing)
        End Try

        Return oConfig
    End Function

#End Region

End Class
End Namespace
