' Calls a remote service and converts its replies into typed results. Reservas_GetAforosBytipo and
' GetApiVersion build AppArguments and pass them to CallFunction. CallFunction chooses between a
' service client and a REST API based on AppBase.TipoCnn. Both transports set the function id and
' SN on the arguments. If a reply is flagged ErrNotLoggedIn, they log in again once with the
' stored _login and _pass and repeat the call. Replies arrive as compressed text that callers
' decompress and parse.
Imports System.Collections.ObjectModel
Imports System.Linq.Expressions
Imports System.ServiceModel
Imports ObleVex.UtilitiesLayer.Code
Imports ObleVex.UtilitiesLayer.Services
Imports ObleVex.UtilitiesLayer.Structures
Imports ObleVex.UtilitiesLayer.Structures.Incidencias
Imports SelnoviaSharedStructures
Imports Newtonsoft.Json

Namespace Lordanix.UtilitiesMobile.WS
    Partial Public Class IxtaTec
        Implements IDisposable

#Region "Reservas"

        ''' <summary>
        ''' Requests every capacity record for the group, then keeps only the records whose TipoId
        ''' matches. It returns an empty collection when the reply is blank or contains no '#'.
        ''' </summary>
        Public Async Function Reservas_GetAforosBytipo(Empresa As Integer, Trabajador As String, ReservasGroupId As Integer, TipoId As Integer) As Task(Of ObservableCollection(Of Reservas.Recurso_TipoPlazaAforo))
            Dim result As New ObservableCollection(Of Reservas.Recurso_TipoPlazaAforo)()
            Dim res As String = String.Empty
            Try
                Dim ga As New AppArguments
                ga.Empresa = Empresa
                ga.Trabajador = Trabajador
                ' Datos is a one-element string array, so the integer group id is stored as text.
                ga.Datos = New String(0) {}
                ga.Datos(0) = ReservasGroupId
                Dim result2 As AppResult = Await CallFunction(ga, _EnumAppFunctions.F035_ReservasAforos)
                If result2.IsError Then Throw New WebserviceException(result2.ResultString, "Reservas_GetRecursoGrupos", result2)
                res = result2.ResultString
                If Not String.IsNullOrWhiteSpace(res) Then
                    Try
                        res = CompressionUtilities.ZipDeCompress_NoBase64(res)
                        If Not String.IsNullOrWhiteSpace(res) Then
                            ' A payload without any '#' produces no items, even if it holds a
                            ' single record. For example, "x|<Recurso_TipoPlazaAforo>...#" splits
                            ' into the record and an empty tail, and the '|' check drops the empty
                            ' tail.
                            If res.Contains("#") Then
                                Dim arrData As String() = res.Split("#"c)
                                For Each itm As String In arrData
                                    If itm.Contains("|") Then
                                        ' A record that fails to parse is skipped so that the
                                        ' remaining records still load.
                                        Try
                                            If itm.Contains("<Recurso_TipoPlazaAforo>") Then
                                                Dim item As New Reservas.Recurso_TipoPlazaAforo
                                                item.FromSerialized(itm)
                                                ' With TipoId 3, only records deserialized with
                                                ' TipoId 3 are added and all others are discarded.
                                                If item.TipoId = TipoId Then
                                                    result.Add(item)
                                                End If
                                            End If
                                        Catch ex As Exception
                                            Dim msgError As String = "Err 03: " & ex.Message
                                        End Try
                                    End If
                                Next
                            End If
                        End If
                    Catch ex As Exception
                        Dim msgError As String = "Err 02: " & ex.Message
                        Throw
                    End Try
                End If
            Catch ex2 As NotLoggedException
                Throw ex2
            Catch ex3 As Exception
                Throw New WebserviceException(ex3.Message, ex3, "Reservas_GetAforos", Nothing)
            End Try
            Return result
        End Function

#End Region

        ''' <summary>
        ''' Returns the integrator version. Any failure yields 0, including an error result or
        ''' decompressed text that does not convert to an integer. The string is converted
        ''' implicitly by the Return statement.
        ''' </summary>
        Public Async Function GetApiVersion() As Task(Of Integer)
            Try
                Dim ga As New AppArguments
                Dim result2 As AppResult = Await CallFunction(ga, _EnumAppFunctions.F998_IntegratorVersion)
                If result2.IsError Then Throw New Exception
                Return CompressionUtilities.ZipDeCompress_NoBase64(result2.ResultString)
            Catch ex As Exception
                Return 0
            End Try
        End Function


        ''' <summary>
        ''' Realiza el proceso de llamanda al WS
        ''' </summary>
        Private Async Function CallFunction(oArgs As AppArguments, Funcion As _EnumAppFunctions, Optional ByVal isReconnecting As Boolean = False) As Task(Of AppResult)
            ' A TipoCnn of 0 selects the service client, and any other value selects the REST API.
            If AppBase.TipoCnn = 0 Then
                Return Await CallFunctionWS(oArgs, Funcion, isReconnecting)
            Else
                Return Await CallFunctionAPI(oArgs, Funcion, isReconnecting)
            End If
        End Function

        ''' <summary>
        ''' Realiza el proceso de llamanda al WS API
        ''' </summary>
        Private Async Function CallFunctionAPI(oArgs As AppArguments, Funcion As _EnumAppFunctions, Optional ByVal isReconnecting As Boolean = False) As Task(Of AppResult)
            Dim Result As New AppResult With {.ErrId = -1, .IsError = True, .ResultString = "No se han podido obtener los datos."}
            ' The passed-in arguments object is modified here, so the retry below sends the same
            ' instance with these fields already set.
            oArgs.Funcion = Funcion
            oArgs.chk = SN
            Dim resultString As String = String.Empty
            ' Login posts only the Datos array to "/login?str=". Every other function posts the
            ' whole AppArguments object to "/dowork".
            If Funcion = _EnumAppFunctions.F001_Login Then
                resultString = JsonConvert.SerializeObject(oArgs.Datos)
            Else
                resultString = JsonConvert.SerializeObject(oArgs)
            End If
            Dim rs As String
            If Funcion = _EnumAppFunctions.F001_Login Then
                rs = Await RestConn.RestSend(urlAPI & "/login?str=", "P", resultString)
            Else
                rs = Await RestConn.RestSend(urlAPI & "/dowork", "P", resultString)
            End If
            If Funcion = _EnumAppFunctions.F001_Login Then
                ' The login reply is kept as raw text and is never marked as an error or as
                ' not-logged-in, so the re-login branch below cannot run for a login call.
                Result = New AppResult With {.ResultString = rs, .ErrNotLoggedIn = False, .IsError = False}
            Else
                Try
                    Result = JsonConvert.DeserializeObject(Of AppResult)(rs)
                Catch ex As Exception
                    ' A reply that cannot be deserialized becomes an error result that holds the
                    ' raw text and the exception, instead of raising an exception.
                    Result = New AppResult With {.ResultString = rs, .ErrNotLoggedIn = False, .ResultObject = ex, .IsError = True}
                End Try
            End If

            ' This allows at most one retry. The first not-logged-in reply triggers a login and a
            ' repeat call with isReconnecting set to True. A second not-logged-in reply throws
            ' NotLoggedException.
            If Result IsNot Nothing AndAlso Result.ErrNotLoggedIn Then
                If Not isReconnecting Then
                    Await Me.Login(_login, _pass)
                    Return Await CallFunctionAPI(oArgs, Funcion, True)
                Else
                    Throw New NotLoggedException("Usuario no validado.", Result)
                End If
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Realiza el proceso de llamanda al WS Core3
        ''' </summary>
        Private Async Function CallFunctionWS(oArgs As AppArguments, Funcion As _EnumAppFunctions, Optional ByVal isReconnecting As Boolean = False) As Task(Of AppResult)
            Dim Result As New AppResult With {.ErrId = -1, .IsError = True, .ResultString = "No se han podido obtener los datos."}

            oArgs.Funcion = Funcion
            oArgs.chk = SN

            ' Converts the client's Begin/End asynchronous pair into an awaitable Task.
            Result = Await New TaskFactory().FromAsync(Of AppArguments, AppResult)(AddressOf Client.BeginDoWorkApp, AddressOf Client.EndDoWorkApp, oArgs, Nothing)
            If Result.ErrNotLoggedIn Then
                If Not isReconnecting Then
                    Await Me.Login(_login, _pass)
                    ' Unlike the API path, the retry goes back through CallFunction, so the
                    ' transport is chosen again from TipoCnn after the login.
                    Return Await CallFunction(oArgs, Funcion, True)
                Else
                    Throw New NotLoggedException("Usuario no validado.", Result)
                End If
            End If

            Return Result
        End Function


    End Class
End Namespace
