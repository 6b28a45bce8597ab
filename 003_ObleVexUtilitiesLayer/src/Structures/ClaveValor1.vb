Namespace Structures
    ''' <summary>
    ''' A numeric key with its text, for pick lists such as the request states.
    ''' </summary>
    Public Class ClaveValor1
        Public Property Clave As Integer
        Public Property Valor As String

        Overrides Function ToString() As String
            Return Valor
        End Function
    End Class
End Namespace
