' Holds one user's identity, company, worker and supervisor settings as plain settable properties,
' with no logic of its own.
Namespace Structures

Public Class UserAccount
    Public Property Username As String
    Public Property UserId As Integer
    Public Property Empresa As Integer
    Public Property Trabajador As String
    Public Property Nombre As String
    Public Property IsSupervisor As Boolean
    Public Property SupervisoresOf As String
    Public Property SupervisorDirecto As Boolean
    Public Property DirectAccept As Boolean
    Public Property EssentialsId As String
    Public Property Passw As String
    Public Property SupervisorIsNivelZero As Boolean
End Class

End Namespace
