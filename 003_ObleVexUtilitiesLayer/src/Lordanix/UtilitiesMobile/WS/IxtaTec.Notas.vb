' Wraps a group of remote service calls for the IxtaTec client: reading and posting notes or
' proposals, marking notes read, listing door locks, and loading today's clock-in summary. Each
' method fills an AppArguments, awaits CallFunction with a function code, turns an IsError result
' into a WebserviceException, and then parses ResultString where data comes back.
' NotLoggedException passes through unwrapped, while other exceptions are wrapped in
' WebserviceException. Info_GetMarcajesToday writes its results into shared AppBase fields instead
' of returning them, so callers read AppBase after awaiting it.
Imports Xamarin.Forms
Imports ObleVex.UtilitiesLayer.Code

Namespace Lordanix.UtilitiesMobile.WS
    Partial Public Class IxtaTec : Implements IDisposable


#Region "Function Strings Proposals"

#Region "Function Strings PROPUESTAS - NOTES"

    ''' <summary>
    ''' Returns the proposals for one request id; the id travels in the Empresa slot of the
    ''' arguments and the reply text is turned into Solicitud items by
    ''' ResultStringToListSolicitudes.
    ''' </summary>
    Public Async Function Notes_GetPropuestas(ByVal IdSolicitud As Long) As Task(Of List(Of Structures.Solicitud))
        Dim xRdo As List(Of Structures.Solicitud)

        Dim xBuilderCommand As String = String.Empty

        Try

            Dim xArgs As New AppArguments
            ' CInt narrows the Long, so ids outside the Int32 range raise OverflowException, which
            ' the general handler below reports as a WebserviceException.
            xArgs.Empresa = CInt(IdSolicitud)

            Dim xResultObj As AppResult = Await CallFunction(xArgs, _EnumAppFunctions.F122_NOTAS_GetPropuestas, False)

            ' This exception is raised inside the Try, so the general handler catches it and wraps
            ' it again, keeping it as the inner exception.
            If xResultObj.IsError Then Throw New WebserviceException(xResultObj.ResultString, "Notes_GetPropuestas", xResultObj)

            xRdo = ResultStringToListSolicitudes(xResultObj.ResultString, xBuilderCommand)

        Catch ex As NotLoggedException
            ' Login failures are rethrown as they are so callers can tell them apart from ordinary
            ' service errors.
            Throw ex
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, "Notes_GetPropuestas", Nothing)
        End Try

        Return xRdo

    End Function

    ''' <summary>
    ''' Posts a new note; the result is True whenever no exception is raised, so callers must treat
    ''' failure as an exception rather than a False value.
    ''' </summary>
    Public Async Function Notes_AddNew(ByVal Empresa As Double, ByVal Productor As String, ByVal Mensaje As String, DateApply As String,
                                       ByVal iDEstado As Structures.Solicitud.Estado_Solicitud, idSolicitud As Long, Supervisores As String) As Task(Of Boolean)

        Try
            Dim xArgs As New AppArguments
            '# Build Arg
            xArgs.Empresa = CInt(Empresa)
            ' The producer identifier is sent in the Trabajador slot of the arguments.
            xArgs.Trabajador = Productor
            ' The service reads these fields by position from one pipe-joined string: message,
            ' state as an integer, idSolicitud, Supervisores, DateApply. Keep this order.
            xArgs.Datos = {$"{Mensaje}|{CInt(iDEstado)}|{idSolicitud}|{Supervisores}|{DateApply}"}

            '# Call WS
            Dim xResultObj As AppResult = Await CallFunction(xArgs, _EnumAppFunctions.F123_NOTAS_AddNew, False)

            '# Check
            If xResultObj.IsError Then Throw New WebserviceException(xResultObj.ResultString, "Propuestas_AddNew", xResultObj)

        Catch ex As NotLoggedException
            Throw ex
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, "GetVigConfig", Nothing)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Posts a reply to an existing note: the note id goes in Empresa, the message text in
    ''' Trabajador, and the rest in one pipe-joined Datos entry.
    ''' </summary>
    Public Async Function Notes_AddReplica(ByVal Id As Long, ByVal Mensaje As String, NextSupervisor As String,
                                           RespuestaBySupervisor As Long,
                                           ByVal Estado As Structures.Solicitud.Estado_Solicitud) As Task(Of Boolean)

        Try
            Dim xArgs As New AppArguments
            '# Build Arg
            xArgs.Empresa = CInt(Id)
            xArgs.Trabajador = Mensaje
            ' Field order is next supervisor, responding supervisor, state as an integer; for
            ' example "S1", 7 and a state whose value is 2 give "S1|7|2".
            xArgs.Datos = {$"{NextSupervisor}|{RespuestaBySupervisor}|{CInt(Estado)}"}

            '# Call WS
            Dim xResultObj As AppResult = Await CallFunction(xArgs, _EnumAppFunctions.F124_NOTAS_AddReplica, False)

            '# Check
            If xResultObj.IsError Then Throw New WebserviceException(xResultObj.ResultString, "Propuestas_AddNew", xResultObj)

        Catch ex As NotLoggedException
            Throw ex
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, "GetVigConfig", Nothing)
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Marks a note as read by the worker; only Id and msgLeido are sent, with no Datos entry.
    ''' </summary>
    Public Async Function Notes_ChangeLeidosTrabajador(ByVal Id As Long, ByVal msgLeido As String) As Task(Of Boolean)

        Try
            Dim xArgs As New AppArguments
            '# Build Arg
            xArgs.Empresa = CInt(Id)
            xArgs.Trabajador = msgLeido
            '# Call WS
            Dim xResultObj As AppResult = Await CallFunction(xArgs, _EnumAppFunctions.F125_NOTAS_ChangeLeidosTrab, False)

            '# Check
            If xResultObj.IsError Then Throw New WebserviceException(xResultObj.ResultString, "Propuestas_AddNew", xResultObj)

        Catch ex As NotLoggedException
            Throw ex
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, "GetVigConfig", Nothing)
        End Try

        Return True

    End Function

#End Region

#Region "Function Strings Doorlock"
    ''' <summary>
    ''' Returns the locks for a company and worker; the reply is compressed text of records
    ''' separated by '#', each holding pipe-separated fields inside a lock element.
    ''' </summary>
    Public Async Function GetLockList(ByVal Empresa As Integer, ByVal Trabajador As String) As Task(Of List(Of Structures.Doorlock.Cerradura))
        Dim xRdo As New List(Of Structures.Doorlock.Cerradura)
        Dim xArgs As New AppArguments
        Dim xResultObj As AppResult
        Dim xInfo As String
        '# Build Arg
        xArgs.Empresa = Empresa
        xArgs.Trabajador = Trabajador
        ' The current device time goes along as the start date of the request.
        xArgs.FechaIni = Date.Now

        Try
            '# Call WS
            xResultObj = Await CallFunction(xArgs, _EnumAppFunctions.F201_BLE_GetList, False)

            '# Check
            If xResultObj.IsError Then Throw New WebserviceException(xResultObj.ResultString, "GetLockList", xResultObj)
            xInfo = xResultObj.ResultString

            ' A blank reply yields an empty list rather than an error.
            If Not String.IsNullOrWhiteSpace(xInfo) Then
                Try
                    xInfo = CompressionUtilities.ZipDeCompress_NoBase64(xInfo)
                    If Not String.IsNullOrWhiteSpace(xInfo) Then

                        ' A payload without any '#' gives an empty list, even when it holds a
                        ' single record.
                        If xInfo.Contains("#") Then
                            For Each xLineItem In xInfo.Split("#")
                                ' Only records that contain '|' and a '<lock>' tag are parsed; all
                                ' others are skipped without error.
                                If xLineItem.Contains("|") Then
                                    Try
                                        If xLineItem.Contains("<lock>") Then
                                            ' The record is replaced by the text that zGetXmlItem
                                            ' returns for the lock tag, and a blank result skips
                                            ' the record.
                                            xLineItem = AppBase.zGetXmlItem(xLineItem, "lock")

                                            If Not String.IsNullOrWhiteSpace(xLineItem) Then
                                                Dim xParams As String() = xLineItem.Split("|")
                                                Dim xItem As Structures.Doorlock.Cerradura = Nothing

                                                ' Records with fewer than ten fields are dropped;
                                                ' fields 0, 1, 2 and 5 fill the item, fields 3 and 4
                                                ' hold the start and end times, and the rest are not
                                                ' read here.
                                                If xParams.Length >= 10 Then
                                                    xItem = New Structures.Doorlock.Cerradura With {
                                                        .Id = CInt(xParams(0)),
                                                        .Descripcion = xParams(1),
                                                        .Ubicacion = xParams(2),
                                                        .nVeces = CInt(xParams(5))
                                                        }

                                                    Dim xFH As String = xParams(3).Trim
                                                    ' The time text is a four-digit year followed by two
                                                    ' digits each for month, day, hour, minute and
                                                    ' second, fourteen characters in all; shorter text
                                                    ' leaves FHIni at its default, and non-numeric
                                                    ' digits throw.
                                                    If xFH.Length >= 8 + 6 Then
                                                        xItem.FHIni = New Date(CInt(xFH.Substring(0, 4)), CInt(xFH.Substring(4, 2)), CInt(xFH.Substring(6, 2)), CInt(xFH.Substring(8, 2)), CInt(xFH.Substring(10, 2)), CInt(xFH.Substring(12, 2)))
                                                    End If
                                                    xFH = xParams(4).Trim
                                                    If xFH.Length >= 8 + 6 Then
                                                        xItem.FHFin = New Date(CInt(xFH.Substring(0, 4)), CInt(xFH.Substring(4, 2)), CInt(xFH.Substring(6, 2)), CInt(xFH.Substring(8, 2)), CInt(xFH.Substring(10, 2)), CInt(xFH.Substring(12, 2)))
                                                    End If

                                                    xRdo.Add(xItem)
                                                End If
                                            End If

                                        End If
                                    Catch ex As Exception
                                        ' One bad record stops the whole list; the error then
                                        ' passes through the Err 02 and Err 01 handlers, so it
                                        ' arrives nested three levels deep.
                                        Throw New WebserviceException($"Err 03: {ex.Message}", ex, "GetAperturaPuertas", Nothing)
                                    End Try
                                End If
                            Next
                        End If
                    End If
                Catch ex As Exception
                    Throw New WebserviceException($"Err 02: {ex.Message}", ex, "GetAperturaPuertas", Nothing)
                End Try
            End If

        Catch ex As NotLoggedException
            Throw ex
        Catch ex As Exception
            Throw New WebserviceException($"Err 01: {ex.Message}", ex, "GetAperturaPuertas", Nothing)
        End Try

        Return xRdo

    End Function
#End Region


#Region "Get Marcajes Today"
    ''' <summary>
    ''' Loads today's clock-in summary into AppBase.TrabInfo_Marcajes, AppBase.TrabInfo_Minutos and
    ''' AppBase.info_dep_sec, and returns True unless an exception is raised.
    ''' </summary>
    Public Async Function Info_GetMarcajesToday(ByVal EmpresaId As Double, ByVal TrabajadorId As String) As Task(Of Boolean)
        Dim xInfo As String

        Try
            Dim xArgs As New AppArguments
            '# Build Arg
            xArgs.Empresa = CInt(EmpresaId)
            xArgs.Trabajador = TrabajadorId

            '# Call WS
            Dim xResultObj As AppResult = Await CallFunction(xArgs, _EnumAppFunctions.F060_Info_MarcajesToday, False)

            '# Check
            If xResultObj.IsError Then Throw New WebserviceException(xResultObj.ResultString, "Info_GetMarcajesToday", xResultObj)

            Dim xCompressedValue As String = xResultObj.ResultString
            If Not String.IsNullOrWhiteSpace(xCompressedValue) Then
                Try
                    xInfo = CompressionUtilities.ZipDeCompress_NoBase64(xCompressedValue)
                Catch ex As Exception
                    ' A reply that fails to decompress counts as empty instead of raising an
                    ' error.
                    xInfo = String.Empty
                End Try
            End If

            xInfo = AppBase.zGetXmlItem(xInfo, "user")
            Dim xArgList As String() = xInfo.Split("|")
            ' With fewer than three fields the AppBase values keep whatever they held before this
            ' call.
            If xArgList.Length >= 3 Then
                AppBase.TrabInfo_Marcajes = xArgList(0)
                ' If the minutes field is not numeric, CInt throws after TrabInfo_Marcajes has
                ' already been updated, so the three shared values can end up out of step.
                AppBase.TrabInfo_Minutos = CInt(xArgList(1))
                AppBase.info_dep_sec = xArgList(2)

            End If

        Catch ex As NotLoggedException
            Throw ex
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, "Info_GetMarcajesToday", Nothing)
        End Try

        Return True
    End Function

#End Region



#End Region


End Class
End Namespace
