Imports System.ServiceModel

''' <summary>
''' Request of IServiceSalas.SubirFichero: the file travels as a stream in the body, its name and
''' length in the headers.
''' </summary>
<MessageContract(WrapperName:="RemoteFileInfo", WrapperNamespace:="http://tempuri.org/", IsWrapped:=True)>
Partial Public Class RemoteFileInfo
    <MessageHeader(Namespace:="http://tempuri.org/")>
    Public FileName As String

    <MessageHeader(Namespace:="http://tempuri.org/")>
    Public Lenght As Integer

    <MessageBodyMember(Namespace:="http://tempuri.org/", Order:=0)>
    Public FileByteStream As System.IO.Stream
End Class

''' <summary>
''' Empty reply of IServiceSalas.SubirFichero.
''' </summary>
<MessageContract(IsWrapped:=False)>
Partial Public Class SubirFicheroResponse
End Class
