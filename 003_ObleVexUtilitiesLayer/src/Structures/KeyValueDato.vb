' Pairs a string key with a string value. ToString returns only the value, for example for
' display.
Namespace Structures
    Public Class KeyValueDato
        Public Property key As String
        Public Property value As String
        Sub New()

        End Sub
        Sub New(Clave As String, Valor As String)
            key = Clave
            value = Valor
        End Sub
        Overrides Function ToString() As String
            Return value
        End Function
    End Class

End Namespace
