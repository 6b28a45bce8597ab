Namespace Structures.Doorlock
    ''' <summary>
    ''' A lock the user may open, as listed by GetLockList (record "lock").
    ''' </summary>
    Public Class Cerradura
        Public Property Id As Integer
        Public Property Descripcion As String
        Public Property Ubicacion As String
        Public Property FHIni As Date
        Public Property FHFin As Date
        Public Property nVeces As Integer
    End Class
End Namespace
