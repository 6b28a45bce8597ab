Imports System.Threading.Tasks
Imports ObleVex.UtilitiesLayer.Enumerados

Namespace Lordanix.UtilitiesMobile.WS
Partial Public Class IxtaTec : Implements IDisposable


    ''' <summary>
    ''' The file is sent in chunks of at most 10000 characters. For example, 25000 characters take
    ''' three calls of 10000, 10000 and 5000. An empty string makes no call and returns an empty
    ''' string.
    ''' </summary>
    Private Async Function Viajes_sendFile(str_File As String) As Task(Of String)
        Dim Result As String = String.Empty
        Dim pendiente As String = String.Empty

        pendiente = str_File
        Do While pendiente.Length > 0
            Dim AppArgs As New AppArguments
            ' New String(1) {} declares an upper bound of 1, so Datos has two slots: slot 0 holds
            ' the previous call's result and slot 1 holds the chunk being sent.
            AppArgs.Datos = New String(1) {}
            ' Each call passes the result string from the previous successful call, chaining the
            ' chunks together.
            AppArgs.Datos(0) = Result
            ' A remainder of exactly 10000 characters goes out whole and ends the loop. For
            ' example, 20000 characters take two passes, and the second pass sends the last 10000
            ' and clears pendiente.
            If pendiente.Length <= 10000 Then
                AppArgs.Datos(1) = pendiente
                pendiente = String.Empty
            Else
                AppArgs.Datos(1) = pendiente.Substring(0, 10000)
                ' Substring(10000) keeps everything after the chunk just taken, so no character is
                ' sent twice or skipped.
                pendiente = pendiente.Substring(10000)
            End If

            ' Each chunk is awaited before the next one is cut, so the service receives chunks
            ' strictly in order and each call can reference the previous result.
            Dim Res As AppResult = Await CallFunction(AppArgs, _EnumAppFunctions.F055_Viajes_SendFile, False)
            ' A failed chunk raises an error, and no further chunks are sent.
            If Res.IsError Then Throw New WebserviceException(Res.ResultString, NameOf(Viajes_sendFile), Res)
            Result = Res.ResultString
        Loop
        ' The value returned is the result string of the final chunk call. Earlier results are
        ' only passed forward in Datos(0).
        Return Result
    End Function

#Region "Solicitudes"


    ''' <summary>
    ''' Every method in this region follows the same pattern. A NotLoggedException is rethrown as it
    ''' is, and any other failure, including a WebserviceException raised inside the Try, is wrapped
    ''' in a new WebserviceException that carries the inner message. True is returned only after the
    ''' service reports no error.
    ''' </summary>
    Public Async Function Propuestas_Cancelar(idSolicitud As Long, Motivo As String) As Task(Of Boolean)
        Try
            Dim AppArgs As New AppArguments
            ' Empresa carries the request id and Trabajador carries the reason; these fields are
            ' reused, not literal.
            AppArgs.Empresa = idSolicitud
            AppArgs.Trabajador = Motivo

            Dim Res As AppResult = Await CallFunction(AppArgs, _EnumAppFunctions.F100_SOL_Cancelar, False)
            If Res.IsError Then Throw New WebserviceException(Res.ResultString, NameOf(Propuestas_Cancelar), Res)
        Catch ex As NotLoggedException
            Throw ex
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, NameOf(Propuestas_Cancelar), Nothing)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Only the request id is sent, in Empresa, and Trabajador, FechaIni and Datos keep their
    ''' defaults.
    ''' </summary>
    Public Async Function Propuestas_ChangeLeidos(idSolicitud As Long) As Task(Of Boolean)
        Try
            Dim AppArgs As New AppArguments
            AppArgs.Empresa = idSolicitud

            Dim Res As AppResult = Await CallFunction(AppArgs, _EnumAppFunctions.F101_SOL_ChangeLeido, False)
            If Res.IsError Then Throw New WebserviceException(Res.ResultString, NameOf(Propuestas_ChangeLeidos), Res)
        Catch ex As NotLoggedException
            Throw ex
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, NameOf(Propuestas_ChangeLeidos), Nothing)
        End Try
        Return True
    End Function


    Public Async Function Propuestas_ChangeEstado(Id As Long, Estado As Structures.Solicitud.Estado_Solicitud, Mensaje As String, NextSupervisor As String, RespuestaBySupervisor As Long, SupervisorDirecto As Boolean) As Task(Of Boolean)
        Try
            ' Mensaje travels in Trabajador, and Datos holds a single pipe-joined string: the
            ' state as an integer, the next supervisor, the responding supervisor id, and the
            ' direct flag as "1" or "0". For example, a state with value 2, supervisor "S1", id 7
            ' and direct True give "2|S1|7|1".
            Dim AppArgs As New AppArguments With {
                .Empresa = Id,
                .Trabajador = Mensaje,
                .Datos = {String.Format("{0}|{1}|{2}|{3}", CInt(Estado), NextSupervisor, RespuestaBySupervisor, If(SupervisorDirecto, "1", "0"))}
            }

            Dim Res As AppResult = Await CallFunction(AppArgs, _EnumAppFunctions.F102_SOL_ChangeEstado, False)
            If Res.IsError Then Throw New WebserviceException(Res.ResultString, NameOf(Propuestas_ChangeEstado), Res)
        Catch ex As NotLoggedException
            Throw ex
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, NameOf(Propuestas_ChangeEstado), Nothing)
        End Try
        Return True
    End Function

    Public Async Function Propuestas_GetFromTrabajador(Empresa As Integer, Trabajador As String, FechaIni As Date, Estado As String) As Task(Of List(Of Structures.Solicitud))
        Try
            ' LastFecha starts empty and is passed to ResultStringToListSolicitudes. Its value is
            ' not read again here.
            Dim LastFecha As String = String.Empty
            Dim AppArgs As New AppArguments With {
                .Empresa = Empresa,
                .Trabajador = Trabajador,
                .FechaIni = FechaIni,
                .Datos = {Estado}
            }

            Dim Res As AppResult = Await CallFunction(AppArgs, _EnumAppFunctions.F103_SOL_GetFromTrabajador, False)
            If Res.IsError Then Throw New WebserviceException(Res.ResultString, NameOf(Propuestas_GetFromTrabajador), Res)
            ' Parsing runs inside the Try, so a failure in ResultStringToListSolicitudes is also
            ' wrapped as a WebserviceException.
            Return ResultStringToListSolicitudes(Res.ResultString, LastFecha)
        Catch ex As NotLoggedException
            Throw ex
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, NameOf(Propuestas_GetFromTrabajador), Nothing)
        End Try
    End Function

    Public Async Function Propuestas_GetFromSupervisor(UserId As Integer, Empresa As Integer, FechaIni As Date, FechaFin As Date, Estado As String) As Task(Of List(Of Structures.Solicitud))
        Try
            Dim LastFecha As String = String.Empty
            ' Unlike the worker query, the state filter goes in Trabajador, the user id is sent as
            ' text in Datos, and both dates bound the range.
            Dim AppArgs As New AppArguments With {
                .Empresa = Empresa,
                .Trabajador = Estado,
                .FechaIni = FechaIni,
                .FechaFin = FechaFin,
                .Datos = {CStr(UserId)}
            }

            Dim Res As AppResult = Await CallFunction(AppArgs, _EnumAppFunctions.F104_SOL_GetFromSupervisor, False)
            If Res.IsError Then Throw New WebserviceException(Res.ResultString, NameOf(Propuestas_GetFromSupervisor), Res)
            Return ResultStringToListSolicitudes(Res.ResultString, LastFecha)
        Catch ex As NotLoggedException
            Throw ex
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, NameOf(Propuestas_GetFromSupervisor), Nothing)
        End Try
    End Function


    Public Async Function Propuestas_GetFromId(idSolicitud As Object) As Task(Of Structures.Solicitud)
        Dim Solicitud As Structures.Solicitud = Nothing
        Try
            Dim LastFecha As String = String.Empty
            ' idSolicitud is an Object converted with CInt. A value that cannot convert to
            ' Integer, or that falls outside the Integer range, throws here and is wrapped by the
            ' handler below.
            Dim AppArgs As New AppArguments With {
                .Empresa = CInt(idSolicitud)
            }

            Dim Res As AppResult = Await CallFunction(AppArgs, _EnumAppFunctions.F105_SOL_GetFromId, False)
            If Res.IsError Then Throw New WebserviceException(Res.ResultString, NameOf(Propuestas_GetFromId), Res)
            ' The single-request lookup reuses the same list parser as the worker and supervisor
            ' queries.
            Dim lst As List(Of Structures.Solicitud) = ResultStringToListSolicitudes(Res.ResultString, LastFecha)
            ' Only the first request is kept; an empty list makes the method return Nothing.
            If lst IsNot Nothing AndAlso lst.Count > 0 Then Solicitud = lst(0)
        Catch ex As NotLoggedException
            Throw ex
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, NameOf(Propuestas_GetFromId), Nothing)
        End Try
        Return Solicitud
    End Function

#End Region

End Class
End Namespace
