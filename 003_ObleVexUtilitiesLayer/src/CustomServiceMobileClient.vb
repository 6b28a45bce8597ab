' Gives a WCF client for the IServiceMobile contract whose channel is the nested ChannelBase
' subclass, not one the framework builds. Each channel operation packs its arguments into an
' object array and forwards them by operation name to BeginInvoke and EndInvoke. Synchronous
' operations go through the private Invoke helper.
Imports System.ServiceModel

Public Class CustomServiceMobileClient
    Inherits ServiceMobileClient
    ''' <summary>
    ''' The binding and endpoint address are passed unchanged to the base client, so callers must
    ''' build both.
    ''' </summary>
    Public Sub New(binding As Channels.Binding, address As EndpointAddress)
        MyBase.New(binding, address)
    End Sub
    ''' <summary>
    ''' Returning the nested class here routes every contract call through the name-based
    ''' BeginInvoke/EndInvoke forwarding below.
    ''' </summary>
    Protected Overrides Function CreateChannel() As IServiceMobile
        Return New CustomServiceMobileClientChannel(Me)
    End Function

    Protected Class CustomServiceMobileClientChannel
        Inherits ChannelBase(Of IServiceMobile)
        Implements IServiceMobile

        Public Sub New(client As CustomServiceMobileClient)
            MyBase.New(client)
        End Sub

        Public Function LoginApp(strUserPass As String) As String Implements IServiceMobile.LoginApp
            ' The name passed to Invoke must match the operation name in IServiceMobile, and a
            ' wrong name fails only at call time. CStr turns the deserialized reply object back
            ' into the contract's String.
            Return CStr(Invoke(New List(Of Object)(New Object() {strUserPass}).ToArray(), "LoginApp"))
        End Function

        Public Function BeginLoginApp(strUserPass As String, callback As AsyncCallback, asyncState As Object) As IAsyncResult Implements IServiceMobile.BeginLoginApp
            Return MyBase.BeginInvoke("LoginApp", New List(Of Object)(New Object() {strUserPass}).ToArray(), callback, asyncState)
        End Function

        Public Function EndLoginApp(result As IAsyncResult) As String Implements IServiceMobile.EndLoginApp
            ' EndInvoke gets an empty array because the operation has no ByRef parameters to fill.
            ' The name must equal the one passed to BeginLoginApp.
            Return CStr(MyBase.EndInvoke("LoginApp", New List(Of Object)().ToArray(), result))
        End Function

        Public Function GetFechaHoraApp() As String Implements IServiceMobile.GetFechaHoraApp
            Return CStr(Invoke(New List(Of Object)().ToArray(), "GetFechaHoraApp"))
        End Function

        Public Function BeginGetFechaHoraApp(callback As AsyncCallback, asyncState As Object) As IAsyncResult Implements IServiceMobile.BeginGetFechaHoraApp
            Return MyBase.BeginInvoke("GetFechaHoraApp", New List(Of Object)().ToArray(), callback, asyncState)
        End Function

        Public Function EndGetFechaHoraApp(result As IAsyncResult) As String Implements IServiceMobile.EndGetFechaHoraApp
            Return CStr(MyBase.EndInvoke("GetFechaHoraApp", New List(Of Object)().ToArray(), result))
        End Function

        Public Function AccionPuerta(oArgs As AppArguments) As AppResult Implements IServiceMobile.AccionPuerta
            ' DirectCast needs the reply to already be an AppResult instance, or an
            ' InvalidCastException is thrown.
            Return DirectCast(Invoke(New List(Of Object)(New Object() {oArgs}).ToArray(), "AccionPuerta"), AppResult)
        End Function

        Public Function BeginAccionPuerta(oArgs As AppArguments, callback As AsyncCallback, asyncState As Object) As IAsyncResult Implements IServiceMobile.BeginAccionPuerta
            Return MyBase.BeginInvoke("AccionPuerta", New List(Of Object)(New Object() {oArgs}).ToArray(), callback, asyncState)
        End Function

        Public Function EndAccionPuerta(result As IAsyncResult) As AppResult Implements IServiceMobile.EndAccionPuerta
            Return DirectCast(MyBase.EndInvoke("AccionPuerta", New List(Of Object)().ToArray(), result), AppResult)
        End Function

        Public Function DoWorkApp(oArgs As AppArguments) As AppResult Implements IServiceMobile.DoWorkApp
            Return DirectCast(Invoke(New List(Of Object)(New Object() {oArgs}).ToArray(), "DoWorkApp"), AppResult)
        End Function

        Public Function BeginDoWorkApp(oArgs As AppArguments, callback As AsyncCallback, asyncState As Object) As IAsyncResult Implements IServiceMobile.BeginDoWorkApp
            Return MyBase.BeginInvoke("DoWorkApp", New List(Of Object)(New Object() {oArgs}).ToArray(), callback, asyncState)
        End Function

        Public Function EndDoWorkApp(result As IAsyncResult) As AppResult Implements IServiceMobile.EndDoWorkApp
            Return DirectCast(MyBase.EndInvoke("DoWorkApp", New List(Of Object)().ToArray(), result), AppResult)
        End Function

        ''' <summary>
        ''' A synchronous call starts BeginInvoke with no callback or state, then calls EndInvoke on
        ''' the same result, which blocks until the reply arrives. Every caller passes the operation
        ''' name, so the CallerMemberName default is not used.
        ''' </summary>
        Private Function Invoke(args As Object(), <System.Runtime.CompilerServices.CallerMemberName> Optional methodName As String = Nothing) As Object
            Return Me.EndInvoke(methodName, args, Me.BeginInvoke(methodName, args, Nothing, Nothing))
        End Function
    End Class
End Class
