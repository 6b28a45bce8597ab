' Gets the server time, reports exceptions and loads clock-in records for the IxtaTec client.
' GetFechaHora picks either the web-service path or an API path from AppBase.TipoCnn. The
' web-service path decompresses a pipe-separated reply and stores the parsed time in
' AppBase.ServerDateTime. GetMarcajes calls a remote function through CallFunction, splits the
' decompressed reply into Marcaje objects, then links each one to its Incidencia from
' GetIncidencias. SetError sends compressed exception text and returns a Boolean instead of
' throwing.
Imports AdvanceMobileWS
Imports ObleVex.UtilitiesLayer.Code
Imports ObleVex.UtilitiesLayer.Functions
Imports ObleVex.UtilitiesLayer.Structures


Namespace Lordanix.UtilitiesMobile.WS
Partial Public Class IxtaTec
    Implements IDisposable

    Public Async Function GetFechaHoraWS() As Task(Of Boolean)
        Dim _Result As Boolean
        Dim resp As String = String.Empty
        _Result = False

        Try
            ' Turns the client's Begin/End asynchronous pair into an awaitable task. The reply
            ' arrives compressed without Base64 and is decompressed on the next line.
            resp = Await New TaskFactory().FromAsync(Of String)(AddressOf Me.Client.BeginGetFechaHoraApp, AddressOf Me.Client.EndGetFechaHoraApp, Nothing, TaskCreationOptions.None)
            resp = CompressionUtilities.ZipDeCompress_NoBase64(resp)
            ' The reply is read as "status|timestamp". A reply with no pipe returns False and
            ' leaves the server time unchanged.
            If resp.Contains("|") Then
                Dim sp As String() = resp.Split("|"c)
                ' Only a 14-digit second field is parsed. It is cut into widths 4,2,2,2,2,2 for
                ' year, month, day, hour, minute and second.
                If AppBase.IsNumeric(sp(1)) AndAlso sp(1).Trim.Length = 14 Then
                    Try
                        Dim sr = sp(1).Trim
                        AppBase.ServerDateTime = New Date(CInt(sr.Substring(0, 4)), CInt(sr.Substring(4, 2)), CInt(sr.Substring(6, 2)), CInt(sr.Substring(8, 2)), CInt(sr.Substring(10, 2)), CInt(sr.Substring(12, 2)))
                    Catch ex As Exception
                        ' An out-of-range part, such as month 13, keeps the old ServerDateTime.
                        ' The status check below still sets the final result.
                        _Result = False
                    End Try
                End If
                ' A positive numeric status returns True. Any other status throws
                ' NotSupportedException, which the outer handler passes to the caller.
                If AppBase.IsNumeric(sp(0)) AndAlso CInt(sp(0)) > 0 Then
                    _Result = True
                Else
                    Throw New NotSupportedException
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return _Result
    End Function
    Public Async Function GetFechaHora() As Task(Of Boolean)
        ' A TipoCnn of 0 selects the web-service path, and any other value uses GetFechaHoraAPI.
        If AppBase.TipoCnn = 0 Then
            Return Await GetFechaHoraWS()
        Else
            Return Await GetFechaHoraAPI()
        End If
    End Function

    Public Async Function SetError(ByVal Excep As Exception) As Task(Of Boolean)
        Dim _Result As Boolean = True
        Dim _Args As AppArguments
        Dim _Ret As AppResult
        _Args = New AppArguments
        _Args.Datos = New String(0) {}
        ' ToString includes the stack trace, and the compressed text goes into a one-element Datos
        ' array.
        _Args.Datos(0) = CompressionUtilities.ZipCompress_NoBase64(Excep.ToString)

        Try
            ' A failed call is caught and reported as False, so reporting an error never raises a
            ' new one to the caller.
            _Ret = Await CallFunction(_Args, _EnumAppFunctions.F000_SetError, False)
            _Result = Not _Ret.IsError
        Catch ex As Exception
            _Result = False
        End Try

        Return _Result
    End Function
    Public Async Function GetMarcajes(ByVal Empresa As Integer, ByVal Trabajador As String, ByVal FechaIni As Date, ByVal FechaFin As Date, Optional ByVal APP As String = "PRE") As Task(Of List(Of Marcaje))
        Dim _Args As AppArguments
        Dim _Ret As AppResult
        Dim _Result As New List(Of Marcaje)
        Dim _Msg As String = String.Empty
        Dim strDatos As String = String.Empty

        Try
            _Args = New AppArguments
            With _Args
                .Empresa = Empresa
                .Trabajador = Trabajador
                .FechaIni = FechaIni
                .FechaFin = FechaFin
            End With

            ' "ACC" requests access records through F016. Any other value, including the default
            ' "PRE", requests F002 clock-ins, and both replies are parsed the same way.
            If APP = "ACC" Then
                _Ret = Await CallFunction(_Args, _EnumAppFunctions.F016_GetAccesos, False)
            Else
                _Ret = Await CallFunction(_Args, _EnumAppFunctions.F002_GetMarcajes, False)
            End If

            ' A server error is raised here and the handler below passes it on to the caller.
            If _Ret.IsError Then Throw New WebserviceException(_Ret.ResultString, "GetMarcajes", _Ret)

            strDatos = _Ret.ResultString

            ' An empty reply gives an empty list, and the incidence lookup below still runs.
            If Not String.IsNullOrWhiteSpace(strDatos) Then
                Try
                    strDatos = CompressionUtilities.ZipDeCompress_NoBase64(strDatos)
                    If Not String.IsNullOrWhiteSpace(strDatos) AndAlso strDatos.Contains("#") Then
                        Dim _markD As Date = Nothing
                        ' Records are separated by '#'. Each record is taken from a "marcaje" item
                        ' and split by pipes: 0 timestamp, 1 movement type, 2 incidence id, 3
                        ' terminal, then optional 4 company, 5 worker, 6 id and 7 edit data.
                        Dim sp As String() = strDatos.Split("#"c)
                        Dim _tmp As String
                        Dim spt As String()
                        For Each _tmp In sp
                            If _tmp.Contains("|") Then
                                ' A malformed record is skipped and its message is kept in _Msg,
                                ' so the loop moves on to the next record.
                                Try
                                    Dim _Marc As Marcaje

                                    _tmp = AppBase.zGetXmlItem(_tmp, "marcaje")
                                    If Not String.IsNullOrWhiteSpace(_tmp) Then
                                        spt = _tmp.Split("|"c)
                                        ' A record with fewer than four fields is dropped without
                                        ' any message.
                                        If spt.Length >= 4 Then
                                            Dim straux As String = spt(0).Trim
                                            _markD = New Date(CInt(straux.Substring(0, 4)), CInt(straux.Substring(4, 2)), CInt(straux.Substring(6, 2)), CInt(straux.Substring(8, 2)), CInt(straux.Substring(10, 2)), CInt(straux.Substring(12, 2)))
                                            _Marc = New Marcaje With {.Empresa = Empresa, .Trabajador = Trabajador, .Nombre = "", .FHLocal = _markD, .IncidenciaId = CInt(spt(2)), .TerminalId = spt(3), .TipoMov = spt(1)}
                                            ' Fields 4 and 5 replace the requested company and
                                            ' worker only when field 4 is numeric.
                                            If spt.Length >= 6 AndAlso AppBase.IsNumeric(spt(4)) Then
                                                _Marc.Empresa = CInt(spt(4))
                                                _Marc.Trabajador = spt(5)
                                            End If
                                            ' A record without a numeric field 6 gets Id -1.
                                            If spt.Length >= 7 AndAlso AppBase.IsNumeric(spt(6)) Then
                                                _Marc.Id = CInt(spt(6))
                                            Else
                                                _Marc.Id = -1
                                            End If
                                            If spt.Length >= 8 Then
                                                If Not String.IsNullOrWhiteSpace(spt(7)) Then
                                                    Dim str As String = spt(7)
                                                    ' Edit data is split by '$' into request id, state
                                                    ' id, 14-digit timestamp, movement type, incidence
                                                    ' and values. If parsing fails, the record is still
                                                    ' added without MarcajeEdicion.
                                                    If spt(7).Contains("$") Then
                                                        Dim spe As String() = str.Split("$"c)
                                                        Try
                                                            str = spe(2)
                                                            _Marc.MarcajeEdicion = New Marcaje.MarcajeEdit With {.SolicitudId = CInt(spe(0)), .EstadoId = CInt(spe(1)), .FechaHora = New Date(CInt(str.Substring(0, 4)), CInt(str.Substring(4, 2)), CInt(str.Substring(6, 2)), CInt(str.Substring(8, 2)), CInt(str.Substring(10, 2)), CInt(str.Substring(12, 2))), .TipoMov = spe(3), .Incidencia = spe(4), .Valores = spe(5)}
                                                        Catch ex As Exception
                                                            Console.WriteLine("---> Error IxtaTec.GetMarcajes => MarcajesEdición ==> " & spt(7) & " ==> " & ex.Message)
                                                        End Try
                                                    End If
                                                End If
                                            End If
                                            _Result.Add(_Marc)
                                        End If
                                    End If
                                Catch ex As Exception
                                    _Msg = "Err 03: " & ex.Message
                                End Try
                            End If
                        Next
                    End If
                Catch ex As Exception
                    ' A decompression failure here returns an empty list instead of throwing.
                    _Msg = "Err 02: " & ex.Message
                End Try
            End If

        Catch wsex As NotLoggedException
            ' NotLoggedException passes through unchanged. Other exceptions, including the
            ' WebserviceException for server errors, are rethrown by the bare Throw, which keeps
            ' the original stack.
            Throw wsex
        Catch ex As Exception
            _Msg = "Err 01: " & ex.Message
            Throw
        End Try

        ' Incidences are loaded for the requested Empresa, even for records whose company came
        ' from field 4. A Nothing list becomes empty, so records with no matching id get
        ' Incidencia = Nothing.
        Dim _lstIncid As List(Of Incidencia) = Await GetIncidencias(Empresa, False)
        If _lstIncid Is Nothing Then _lstIncid = New List(Of Incidencia)
        For Each obj As Marcaje In _Result
            obj.Incidencia = (From x As Incidencia In _lstIncid Where x.Incidencia.Equals(obj.IncidenciaId)).FirstOrDefault
        Next

        Return _Result
    End Function

End Class
End Namespace
