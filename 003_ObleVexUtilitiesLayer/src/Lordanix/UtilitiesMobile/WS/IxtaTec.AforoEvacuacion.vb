' Wraps five web-service functions for per-zone occupancy and for evacuation state. Each method
' fills an AppArguments, awaits CallFunction with a function code, turns an error result into a
' WebserviceException, then decompresses the reply and reads it. List replies arrive as records
' separated by "#", with fields separated by "|" and a tag naming the record type; records lacking
' "|" or the expected tag are skipped. NotLoggedException passes through unwrapped, while other
' failures are wrapped, most with an "Err 01/02/03" prefix marking the call, decompression or
' single-record stage.
Imports ObleVex.UtilitiesLayer.Code
Imports ObleVex.UtilitiesLayer.Structures
Imports RestSharp


Namespace Lordanix.UtilitiesMobile.WS
Partial Public Class IxtaTec
    Implements IDisposable

#Region "GET value"


#Region "Aforo"
    ''' <summary>
    ''' Returns one Aforo per tagged record. An empty or whitespace reply gives an empty list rather
    ''' than an error.
    ''' </summary>
    Public Async Function GetAforoAllZones() As Task(Of List(Of Aforo))
        Dim response As New List(Of Aforo)
        Dim responseresult As Aforo
        Dim arguments As New AppArguments
        Dim resultws As AppResult
        Dim result As String

        Try
            resultws = Await CallFunction(arguments, _EnumAppFunctions.F023_GetAforoAllZones, False)
            ' The server's error text becomes the exception message, and this exception is then
            ' caught by the general handler below and wrapped again as "Err 01".
            If resultws.IsError Then Throw New WebserviceException(resultws.ResultString, "GetAforoAllZones", resultws)
            result = resultws.ResultString
            If Not String.IsNullOrWhiteSpace(result) Then
                Try
                    result = CompressionUtilities.ZipDeCompress_NoBase64(result)
                    ' Parsing needs at least one "#", so a payload holding a single record and no
                    ' "#" yields an empty list.
                    If Not String.IsNullOrWhiteSpace(result) AndAlso result.Contains("#") Then
                        Dim fila() As String = result.Split("#"c)
                        For Each i As String In fila
                            ' Pieces with no "|", such as the empty piece after a trailing "#",
                            ' are skipped.
                            If i.Contains("|") Then
                                Try
                                    ' The tag test uses Contains, and FromSerialized receives the
                                    ' whole record with its tags still in place.
                                    If i.Contains("<Aforo>") Then
                                        responseresult = New Aforo
                                        responseresult.FromSerialized(i)
                                        If responseresult IsNot Nothing Then response.Add(responseresult)
                                    End If
                                Catch ex As Exception
                                    ' One bad record aborts the whole call: this exception is
                                    ' caught by the handler at the Err 02 stage and then at the
                                    ' Err 01 stage, so the final message reads "Err 01: Err 02:
                                    ' Err 03: ..." with each earlier exception kept as the inner
                                    ' one.
                                    Throw New WebserviceException("Err 03: " & ex.Message, ex, "GetAforoAllZones", Nothing)
                                End Try
                            End If
                        Next
                    End If
                Catch ex As Exception
                    Throw New WebserviceException("Err 02: " & ex.Message, ex, "GetAforoAllZones", Nothing)
                End Try
            End If
        Catch ex2 As NotLoggedException
            ' Rethrown ahead of the general handler so a lost session reaches callers as
            ' NotLoggedException instead of a wrapped web-service error.
            Throw ex2
        Catch ex As Exception
            Throw New WebserviceException("Err 01: " & ex.Message, ex, "GetAforoAllZones", Nothing)
        End Try
        Return response
    End Function

    ''' <summary>
    ''' Datos order is zone, type, value. CStr on the enum Tipo sends its numeric value, not its
    ''' name.
    ''' </summary>
    Public Async Function SetAforoValue(Empresa As Integer, trabajador As String, Zona As Integer, Tipo As AforoValueTypes, Valor As Integer) As Task(Of Boolean)
        Dim response As New List(Of Aforo)
        Dim arguments As New AppArguments
        Dim resultws As AppResult
        Dim result As String

        arguments.Empresa = Empresa
        arguments.Trabajador = trabajador
        arguments.Datos = {CStr(Zona), CStr(Tipo), CStr(Valor)}
        Try
            resultws = Await CallFunction(arguments, _EnumAppFunctions.F024_AforoSetValue, False)
            If resultws.IsError Then Throw New WebserviceException(resultws.ResultString, "SetAforoValue", resultws)
            result = resultws.ResultString
            ' An empty reply counts as failure and is not decompressed.
            If String.IsNullOrWhiteSpace(result) Then Return False
            Try
                result = CompressionUtilities.ZipDeCompress_NoBase64(result)
                ' Only the exact text "1" means success; "0", " 1" or any other text returns
                ' False.
                Return result = "1"
            Catch ex As Exception
                Throw New WebserviceException("Err 02: " & ex.Message, ex, "SetAforoValue", Nothing)
            End Try
        Catch ex2 As NotLoggedException
            Throw ex2
        Catch ex As Exception
            Throw New WebserviceException("Err 01: " & ex.Message, ex, "SetAforoValue", Nothing)
        End Try
    End Function
#End Region

#Region "Emergencia"
    ''' <summary>
    ''' Returns id and name pairs for evacuation groups, in reply order, with duplicates kept.
    ''' </summary>
    Public Async Function GetGruposEvacuacion() As Task(Of List(Of KeyValuePair(Of Integer, String)))
        Dim response As New List(Of KeyValuePair(Of Integer, String))
        Dim responseresult As KeyValuePair(Of Integer, String)
        Dim arguments As New AppArguments
        Dim resultws As AppResult
        Dim result As String

        Try
            resultws = Await CallFunction(arguments, _EnumAppFunctions.F025_GetGruposEvacuacion, False)
            If resultws.IsError Then Throw New WebserviceException(resultws.ResultString, "GetGruposEvacuacion", resultws)
            result = resultws.ResultString
            If Not String.IsNullOrWhiteSpace(result) Then
                Try
                    result = CompressionUtilities.ZipDeCompress_NoBase64(result)
                    If Not String.IsNullOrWhiteSpace(result) AndAlso result.Contains("#") Then
                        Dim fila() As String = result.Split("#"c)
                        For Each i As String In fila
                            If i.Contains("|") Then
                                Try
                                    If i.Contains("<GrupoEvacuacion>") Then
                                        ' Both tags are removed and the record is trimmed, so
                                        ' "<GrupoEvacuacion>3|Planta baja</GrupoEvacuacion>"
                                        ' becomes "3|Planta baja", giving key 3 and value "Planta
                                        ' baja".
                                        i = i.Replace("<GrupoEvacuacion>", "").Replace("</GrupoEvacuacion>", "").Trim
                                        Dim values() As String = i.Split("|"c)
                                        ' Records with fewer than two fields or a non-numeric id
                                        ' are dropped without error; fields after the second are
                                        ' ignored.
                                        If values.Length > 1 Then
                                            If Code.AppBase.IsNumeric(values(0)) Then
                                                responseresult = New KeyValuePair(Of Integer, String)(CInt(values(0)), values(1))
                                                response.Add(responseresult)
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    Throw New WebserviceException("Err 03: " & ex.Message, ex, "GetGruposEvacuacion", Nothing)
                                End Try
                            End If
                        Next
                    End If
                Catch ex As Exception
                    Throw New WebserviceException("Err 02: " & ex.Message, ex, "GetGruposEvacuacion", Nothing)
                End Try
            End If
        Catch ex2 As NotLoggedException
            Throw ex2
        Catch ex As Exception
            Throw New WebserviceException("Err 01: " & ex.Message, ex, "GetGruposEvacuacion", Nothing)
        End Try
        Return response
    End Function

    ''' <summary>
    ''' Datos order is new state, application, user, and the date travels in FechaIni.
    ''' </summary>
    Public Async Function Evacuation_ChangeEstado(Empresa As Integer, Trabajador As String, Fecha As Date, EstadoNuevo As Integer, Aplicacion As Integer, usuario As Integer) As Task(Of Boolean)
        Dim arguments As AppArguments
        Dim resultws As AppResult

        Try
            arguments = New AppArguments
            arguments.Empresa = Empresa
            arguments.Trabajador = Trabajador
            arguments.FechaIni = Fecha
            arguments.Datos = {CStr(EstadoNuevo), CStr(Aplicacion), CStr(usuario)}

            resultws = Await CallFunction(arguments, _EnumAppFunctions.F028_EvacuationChangeEstado, False)
            If resultws.IsError Then Throw New WebserviceException(resultws.ResultString, "Evacuation_ChangeEstado", resultws)

        Catch ex2 As NotLoggedException
            Throw ex2
        Catch ex As Exception
            ' Unlike the other methods, the wrapped message here carries no "Err" prefix.
            Throw New WebserviceException(ex.Message, ex, "Evacuation_ChangeEstado", Nothing)
        End Try
        ' The reply body is never read, so this method returns True whenever no exception was
        ' thrown and never returns False.
        Return True
    End Function

    ''' <summary>
    ''' Fetches evacuation status per worker for the worker held in AppBase.EvacuationOf, which must
    ''' be set before calling.
    ''' </summary>
    Public Async Function Evacuation_GetEvacuationChanges() As Task(Of List(Of Emergencia))
        Dim response As New List(Of Emergencia)
        Dim responseresult As Emergencia
        Dim arguments As AppArguments
        Dim resultws As AppResult
        Dim result As String

        Try
            arguments = New AppArguments
            arguments.Trabajador = Code.AppBase.EvacuationOf

            resultws = Await CallFunction(arguments, _EnumAppFunctions.F029_GetEvacuationChanges, False)
            If resultws.IsError Then Throw New WebserviceException(resultws.ResultString, "Evacuation_GetEvacuationChanges", resultws)
            result = resultws.ResultString
            If Not String.IsNullOrWhiteSpace(result) Then
                Try
                    result = CompressionUtilities.ZipDeCompress_NoBase64(result)
                    If Not String.IsNullOrWhiteSpace(result) AndAlso result.Contains("#") Then
                        Dim fila() As String = result.Split("#"c)
                        For Each i As String In fila
                            If i.Contains("|") Then
                                Try
                                    If i.Contains("<EvacStatus>") Then
                                        ' The record is not trimmed here, so any surrounding
                                        ' spaces remain in the first and last fields.
                                        i = i.Replace("<EvacStatus>", "").Replace("</EvacStatus>", "")
                                        If i.Contains("|") Then
                                            Dim values() As String = i.Split("|"c)
                                            ' The first field must convert to an integer and at
                                            ' least three fields must exist, otherwise the
                                            ' exception aborts the whole list. For example,
                                            ' "<EvacStatus>2|W1|1</EvacStatus>" gives Empresa 2,
                                            ' Trabajador "W1" and selected True, while any third
                                            ' field other than "1" gives False.
                                            responseresult = New Emergencia With {.Empresa = CInt(values(0)), .Trabajador = values(1), .selected = (values(2) = "1")}
                                            ' EvacStatus starts equal to selected, so both show
                                            ' the state as loaded from the server.
                                            responseresult.EvacStatus = responseresult.selected
                                            response.Add(responseresult)
                                        End If
                                    End If
                                Catch ex As Exception
                                    Throw New WebserviceException("Err 03: " & ex.Message, ex, "GetAforoAllZones", Nothing)
                                End Try
                            End If
                        Next
                    End If
                Catch ex As Exception
                    Throw New WebserviceException("Err 02: " & ex.Message, ex, "GetAforoAllZones", Nothing)
                End Try
            End If
        Catch ex2 As NotLoggedException
            Throw ex2
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, "Evacuation_ChangeEstado", Nothing)
        End Try
        Return response
    End Function

#End Region

#End Region

End Class
End Namespace
