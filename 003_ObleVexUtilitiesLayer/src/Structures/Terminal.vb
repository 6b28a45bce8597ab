Namespace Structures
    Public Class Terminal
        Public Property TerminalId As Integer
        Public Property Descripcion As String
        Public Property TipoLector As Integer

        ''' <summary>
        ''' A null Descripcion formats as empty, so id 3 with no description gives "3 - ".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0} - {1}", TerminalId, Descripcion)
        End Function

    End Class
End Namespace
