' Exception that can carry an AppResult along with its message. Both constructors pass the
' message, and the inner exception if given, to Exception. They store the result only when one is
' supplied, so Resultado is Nothing otherwise.
Imports ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS

Namespace Lordanix.UtilitiesMobile.WS


    ''' <summary>
    ''' Exception to not logged Errors
    ''' </summary>
    Public Class NotLoggedException
        Inherits Exception

        Public Sub New(ByVal Mensaje As String, Optional oRes As AppResult = Nothing)
            MyBase.New(Mensaje)
            If oRes IsNot Nothing Then
                Me.Resultado = oRes
            End If

        End Sub

        Public Sub New(ByVal Mensaje As String, ByVal InnerException As Exception, Optional oRes As AppResult = Nothing)
            MyBase.New(Mensaje, InnerException)
            If oRes IsNot Nothing Then
                Me.Resultado = oRes
            End If
        End Sub

        Private _Resultado As AppResult

        ''' <summary>
        ''' The setter is public, so a handler can attach or replace the result after the exception
        ''' is created.
        ''' </summary>
        Property Resultado As AppResult
            Get
                Return _Resultado
            End Get
            Set(value As AppResult)
                _Resultado = value
            End Set
        End Property
    End Class
End Namespace
