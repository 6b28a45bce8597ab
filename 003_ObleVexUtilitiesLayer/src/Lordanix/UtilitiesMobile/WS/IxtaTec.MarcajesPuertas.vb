' Sends clock-in and access records, fetches daily accumulated totals, validates codes, lists
' openable doors with their zones, and triggers door actions, each through one CallFunction
' request built from an AppArguments. Outgoing payloads are pipe-delimited text compressed with
' ZipCompress_NoBase64 into the single Datos slot. Replies come back compressed in ResultString
' and are split into records on "#" and into fields on "|". Failures surface as
' WebserviceException, except that CheckCodigo reports them as text and NotLoggedException is
' rethrown unchanged. UpdateMarcaje also refreshes the shared AppBase.ServerDateTime.
Imports ObleVex.UtilitiesLayer.Code
Imports ObleVex.UtilitiesLayer.Structures

Namespace Lordanix.UtilitiesMobile.WS
    Partial Public Class IxtaTec
        Implements IDisposable

        ''' <summary>
        ''' App chooses the wrapper tag: "PRE" sends a marcaje record and "ACC" an acceso record
        ''' with the same ten fields. On success the pair holds True and the server time.
        ''' </summary>
        Public Async Function UpdateMarcaje(oMarc As Marcaje, Optional App As String = "PRE") As Task(Of KeyValuePair(Of Boolean, DateTime))
            Dim sb As New Text.StringBuilder
            If App = "PRE" Then
                ' Field order is company, worker, local time, movement type, incident, device,
                ' latitude, longitude, a constant "0", then telework as "1" or "0". A coordinate
                ' of 9999 or more is sent as "NO", so 9999 works as a "no position" marker.
                sb.AppendFormat("<marcaje>{0}|{1}|{2}|{3}|{4}|{5}|{6}|{7}|{8}|{9}</marcaje>",
                            oMarc.Empresa, oMarc.Trabajador, oMarc.FHLocal, oMarc.TipoMov, oMarc.IncidenciaId, AppBase.DeviceId, If(oMarc.Latitud < 9999, oMarc.Latitud, "NO"), If(oMarc.Longitud < 9999, oMarc.Longitud, "NO"), "0", If(oMarc.Teletrabajo, "1", "0"))
            ElseIf App = "ACC" Then
                sb.AppendFormat("<acceso>{0}|{1}|{2}|{3}|{4}|{5}|{6}|{7}|{8}|{9}</acceso>",
                            oMarc.Empresa, oMarc.Trabajador, oMarc.FHLocal, oMarc.TipoMov, oMarc.IncidenciaId, AppBase.DeviceId, If(oMarc.Latitud < 9999, oMarc.Latitud, "NO"), If(oMarc.Longitud < 9999, oMarc.Longitud, "NO"), "0", If(oMarc.Teletrabajo, "1", "0"))
            Else

                ' Any other App value throws here before any request is built or sent.
                Throw New WebserviceException("Aplicación incorrecta: " & App & ".", "UpdateMarcaje", Nothing)
            End If

            Dim oArgs As New AppArguments
            ' Datos is sized to exactly one element, which carries the compressed record text.
            ReDim oArgs.Datos(0)
            oArgs.Datos(0) = CompressionUtilities.ZipCompress_NoBase64(sb.ToString)


            'paso los argumentos a la funcion...

            Dim oResult As AppResult = Await CallFunction(oArgs, _EnumAppFunctions.F005_UpdateMarcaje, False)

            ' A server-side error is rethrown with the server's message and the whole result
            ' attached.
            If oResult.IsError Then
                Throw New WebserviceException(oResult.ResultString, "UpdateMarcaje", oResult)
            Else
                ' The record has already been stored at this point, so a missing or non-DateTime
                ' ResultObject is reported as a date problem, not as a failed save.
                If oResult.ResultObject Is Nothing OrElse Not TypeOf oResult.ResultObject Is DateTime Then
                    Throw New WebserviceException("Marcaje guardado correctamente. Error al obtener la fecha del servidor.", "UpdateMarcaje", oResult)
                Else
                    ' Keeps the shared server clock in step with the time this call returned.
                    AppBase.ServerDateTime = DirectCast(oResult.ResultObject, DateTime)
                    ' IsError is False on this branch, so the Boolean is always True.
                    Return New KeyValuePair(Of Boolean, DateTime)(Not oResult.IsError, AppBase.ServerDateTime)
                End If
            End If

        End Function

        ''' <summary>
        ''' Returns one AcumuladoDiario per "|"-bearing record between "#" separators. The list is
        ''' returned only if every record parses; otherwise nothing is returned and an exception is
        ''' thrown.
        ''' </summary>
        Public Async Function GetMSEI(Empresa As Integer, Trabajador As String, FechaIni As Date, FechaFin As Date) As Task(Of List(Of AcumuladoDiario))
            Dim oLst As New List(Of AcumuladoDiario)
            Try
                Dim oArgs As New AppArguments
                oArgs.Empresa = Empresa
                oArgs.Trabajador = Trabajador
                oArgs.FechaIni = FechaIni
                oArgs.FechaFin = FechaFin
                oArgs.Datos = Nothing
                ' The current user's id is sent only when a user is loaded and the id is not
                ' negative. Otherwise Datos stays Nothing and the request carries no user.
                If AppBase.gUsuario IsNot Nothing AndAlso AppBase.gUsuario.UserId >= 0 Then
                    ReDim oArgs.Datos(0)
                    oArgs.Datos(0) = AppBase.gUsuario.UserId
                End If

                Dim oResult As AppResult = Await CallFunction(oArgs, _EnumAppFunctions.F006_GetMSEI, False)


                If oResult.IsError Then
                    ' This exception is raised inside the outer Try. Unless it is a
                    ' NotLoggedException, the last handler catches it and rethrows it with an "Err
                    ' 01: " prefix.
                    Throw New WebserviceException(oResult.ResultString, "GetMSEI", oResult)
                Else
                    Dim sData As String = oResult.ResultString
                    ' An empty or whitespace reply is treated as an error rather than as an empty
                    ' result.
                    If Not String.IsNullOrWhiteSpace(sData) Then
                        Try
                            sData = CompressionUtilities.ZipDeCompress_NoBase64(sData)
                            ' Decompressed text without any "#" is not an error: the method
                            ' returns an empty list.
                            If Not String.IsNullOrWhiteSpace(sData) AndAlso sData.Contains("#") Then
                                ' Worker names are shown only for the broad query, with company 0
                                ' and no worker given.
                                Dim _ShowTrabajadorName As Boolean = (oArgs.Empresa = 0 AndAlso String.IsNullOrWhiteSpace(oArgs.Trabajador))
                                Dim prt As String() = sData.Split("#")
                                For Each item As String In prt
                                    ' Fragments without "|" are skipped, such as the empty piece
                                    ' after a trailing "#".
                                    If item.Contains("|") Then
                                        Try
                                            Dim oAcum As AcumuladoDiario
                                            oAcum = New AcumuladoDiario
                                            oAcum.FromSerialized(item)
                                            oAcum.ShowTrabajadorName = _ShowTrabajadorName
                                            oLst.Add(oAcum)
                                        Catch ex As Exception
                                            ' A record that fails FromSerialized aborts the whole
                                            ' list. Its message comes out nested, for example "Err
                                            ' 01: Err 02: Err 03: …".
                                            Throw New WebserviceException("Err 03: " & ex.Message, ex, "GetMSEI", oResult)
                                        End Try
                                    End If
                                Next
                            End If
                        Catch ex2 As Exception
                            Throw New WebserviceException("Err 02: " & ex2.Message, ex2, "GetMSEI", oResult)
                        End Try
                    Else
                        Throw New WebserviceException("Error al obtener los datos del servidor.", "GetMSEI", oResult)
                    End If
                End If

            Catch ex1 As NotLoggedException
                'se ha eviado de una llamada que ha fallado por estar desconectado y se ha reintentado sin conexion
                Throw ex1
            Catch ex As Exception
                Throw New WebserviceException("Err 01: " & ex.Message, ex, "GetMSEI", Nothing)
            End Try

            Return oLst

        End Function

        ''' <summary>
        ''' Never throws except for NotLoggedException. Every other failure comes back as message
        ''' text, with IsValid left at its current value.
        ''' </summary>
        Public Async Function CheckCodigo(Codigo As String) As Task(Of KeyValuePair(Of Boolean, String))
            Dim oLst As New List(Of AcumuladoDiario)
            Dim oError As String = String.Empty
            Dim IsValid As Boolean = False
            Try
                Dim oArgs As New AppArguments
                ReDim oArgs.Datos(0)
                ' The code is sent compressed as the only Datos element.
                oArgs.Datos(0) = CompressionUtilities.ZipCompress_NoBase64(Codigo)
                Dim oResult As AppResult = Await CallFunction(oArgs, _EnumAppFunctions.F007_CheckTicketApp, False)

                If oResult.IsError Then
                    Throw New WebserviceException(oResult.ResultString, "CheckCodigo", oResult)
                Else
                    Dim sData As String = oResult.ResultString
                    If Not String.IsNullOrWhiteSpace(sData) Then
                        Try
                            sData = CompressionUtilities.ZipDeCompress_NoBase64(sData)
                            ' The reply is expected as pipe fields where field 1 equal to "1"
                            ' means valid and field 2 is the message. At least three fields are
                            ' needed before either is read.
                            If Not String.IsNullOrWhiteSpace(sData) AndAlso sData.Contains("|") Then
                                Dim prt As String() = sData.Split("|")
                                If prt.Length > 2 Then
                                    oError = prt(2)
                                    IsValid = (prt(1) = "1")
                                    If IsValid Then
                                        Try
                                            ' For a valid code, fields 4 to 6 replace the message.
                                            ' For example "x|1|ok|y|a|b|c" yields "A - B - C".
                                            oError = String.Format("{0} - {1}{2}{3}", prt(4), prt(5), " - ", prt(6)).ToUpper
                                        Catch ex0 As Exception
                                            'nada
                                        End Try
                                    End If
                                End If
                            End If
                        Catch ex2 As Exception
                            ' Decompression or parsing failures become the returned message
                            ' instead of an exception.
                            oError = "Err 02: " & ex2.Message
                        End Try
                    End If
                End If

            Catch ex1 As NotLoggedException
                'se ha eviado de una llamada que ha fallado por estar desconectado y se ha reintentado sin conexion
                Throw ex1
            Catch ex As Exception
                oError = "Err 01: " & ex.Message
            End Try
            Return New KeyValuePair(Of Boolean, String)(IsValid, oError)

        End Function

        ''' <summary>
        ''' Builds door and zone lists from a single reply whose records are each wrapped in a
        ''' puerta or zona tag. Both lists are attached to the result only when the whole parse
        ''' succeeds.
        ''' </summary>
        Public Async Function GetAperturaPuertas(Empresa As Integer, Trabajador As String) As Task(Of GetAperturaPuertasResult)

            Dim _GetAperturaPuertasResult As New GetAperturaPuertasResult
            Dim oLstP As New List(Of PuertaApertura)
            Dim oLstR As New List(Of ZonaRele)
            Dim oArgs As New AppArguments
            oArgs.Empresa = Empresa
            oArgs.Trabajador = Trabajador
            ' FechaIni is stamped with the device's current local time, not the server time.
            oArgs.FechaIni = Date.Now
            Try


                Dim oResult As AppResult = Await CallFunction(oArgs, _EnumAppFunctions.F008_GetAperturas, False)

                If oResult.IsError Then
                    Throw New WebserviceException(oResult.ResultString, "GetAperturaPuertas", oResult)
                Else
                    Dim sData As String = oResult.ResultString
                    If Not String.IsNullOrWhiteSpace(sData) Then
                        Try
                            sData = CompressionUtilities.ZipDeCompress_NoBase64(sData)
                            If Not String.IsNullOrWhiteSpace(sData) AndAlso sData.Contains("#") Then
                                Dim prt As String() = sData.Split("#")

                                For Each item As String In prt
                                    If item.Contains("|") Then
                                        Try
                                            ' A record is classified by its tag, checked in order:
                                            ' puerta first, then zona. Any other tagged content is
                                            ' ignored.
                                            If item.Contains("<puerta>") Then
                                                item = AppBase.zGetXmlItem(item, "puerta")
                                                If Not String.IsNullOrWhiteSpace(item) Then
                                                    Dim row As String() = item.Split("|")
                                                    Dim oP As PuertaApertura = Nothing
                                                    ' Door rows with fewer than ten fields are dropped
                                                    ' silently.
                                                    If row.Length >= 10 Then
                                                        ' CInt and CDbl throw on non-numeric text, which
                                                        ' aborts the whole call as an "Err 03" error.
                                                        oP = New PuertaApertura With {
                                                                             .IdPuerta = CInt(row(0)),
                                                                             .IdPlaca = CInt(row(1)),
                                                                             .IdPinRele = CInt(row(2)),
                                                                             .Args = CInt(row(3)),
                                                                             .Nombre = row(4),
                                                                             .Latitud = CDbl(row(5)),
                                                                             .Longitud = CDbl(row(6)),
                                                                             .Calendario = row(7),
                                                                             .CalendarioName = row(8),
                                                                             .DistanciaMax = row(9)
                                                                         }

                                                        ' Tipo is present only in rows with eleven or more
                                                        ' fields; otherwise it keeps its default.
                                                        If row.Length >= 11 Then
                                                            oP.Tipo = CInt(row(10))
                                                        End If
                                                        ' A missing zone becomes an empty string, so Zona is
                                                        ' never left unset by this parser.
                                                        If row.Length >= 12 Then
                                                            oP.Zona = row(11)
                                                        Else
                                                            oP.Zona = ""
                                                        End If
                                                        oLstP.Add(oP)
                                                    End If
                                                End If
                                            ElseIf item.Contains("<zona>") Then
                                                item = AppBase.zGetXmlItem(item, "zona")
                                                If Not String.IsNullOrWhiteSpace(item) Then
                                                    Dim row As String() = item.Split("|")
                                                    Dim oZon As ZonaRele = Nothing
                                                    ' Zone rows need at least a code and a description;
                                                    ' shorter rows are skipped.
                                                    If row.Length >= 2 Then
                                                        oZon = New ZonaRele With {
                                                                             .zona = row(0),
                                                                             .descripcion = row(1)
                                                                         }
                                                        oLstR.Add(oZon)
                                                    End If
                                                End If
                                            End If


                                        Catch ex As Exception
                                            ' Unlike GetMSEI, these inner errors carry no
                                            ' AppResult.
                                            Throw New WebserviceException("Err 03: " & ex.Message, ex, "GetAperturaPuertas", Nothing)
                                        End Try
                                    End If
                                Next
                            End If
                        Catch ex2 As Exception
                            Throw New WebserviceException("Err 02: " & ex2.Message, ex2, "GetAperturaPuertas", Nothing)
                        End Try
                    End If
                End If

            Catch ex1 As NotLoggedException
                'se ha eviado de una llamada que ha fallado por estar desconectado y se ha reintentado sin conexion
                Throw ex1
            Catch ex As Exception
                Throw New WebserviceException("Err 01: " & ex.Message, ex, "GetAperturaPuertas", Nothing)
            End Try

            ' This point is reached only without an exception, so callers never receive a
            ' partially filled result.
            _GetAperturaPuertasResult.Aperturas = oLstP
            _GetAperturaPuertasResult.Zonas = oLstR
            Return _GetAperturaPuertasResult

        End Function

        ''' <summary>
        ''' Sends one command for one door. The door's stored fields are echoed back to the server,
        ''' so the PuertaApertura should come from GetAperturaPuertas.
        ''' </summary>
        Public Async Function AccionPuerta(Puerta As PuertaApertura, accion As Integer, Empresa As Integer, Trabajador As String) As Task(Of AppResult)
            Dim _AppResult As AppResult

            Dim oArgs As New AppArguments
            oArgs.Empresa = Empresa
            oArgs.Trabajador = Trabajador
            ReDim oArgs.Datos(0)
            ' Field order is door, relay pin, action, args, calendar, board and type. The server
            ' reads these by position, so reordering them changes their meaning.
            oArgs.Datos(0) = CompressionUtilities.ZipCompress_NoBase64(String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}", Puerta.IdPuerta, Puerta.IdPinRele, accion, Puerta.Args, Puerta.Calendario, Puerta.IdPlaca, Puerta.Tipo))

            'paso los argumentos a la funcion...

            _AppResult = Await CallFunction(oArgs, _EnumAppFunctions.F009_AccionPuerta, False)

            ' Only failures are converted to exceptions; a successful AppResult is returned
            ' untouched for the caller to inspect.
            If _AppResult.IsError Then
                Throw New WebserviceException(_AppResult.ResultString, "AccionPuerta", _AppResult)
            End If
            Return _AppResult

        End Function

    End Class
End Namespace
