Namespace Structures
    ''' <summary>
    ''' Plain data holder: an integer key, a name and three Boolean flags, all settable.
    ''' </summary>
    Public Class Propuestas_Motivos
        Public Property MotivoId As Integer
        Public Property Nombre As String
        ''' <summary>
        ''' The three Mostrar_ flags start as False, and nothing in this class reads them.
        ''' </summary>
        Public Property Mostrar_PorHoras As Boolean
        Public Property Mostrar_CantHoras As Boolean
        Public Property Mostrar_HorasManuales As Boolean

        Public Overrides Function ToString() As String
            ' Display text. MotivoId 3 with Nombre "X" shows "3 - X".
            Return $"{MotivoId} - {Nombre}"
        End Function
    End Class
End Namespace
