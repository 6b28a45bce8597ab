' Describes a group that resources point to through RecursoGrupoId. Its text form is one
' RecursoGrupo tag holding id, description and category separated by "|", and FromSerialized reads
' these back by position. TEST returns four fixed sample groups with ids 1 to 4.
Option Strict On
Option Explicit On

Imports ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile
Imports ObleVex.UtilitiesLayer.Code

Namespace Structures.Reservas

Public Class RecursoGrupo

    Public Property RecursoGrupoId As Integer
    Public Property Descripcion As String
    Public Property Categoria As Integer

    Public Shared Function TEST() As ObjectModel.ObservableCollection(Of RecursoGrupo)
        Return New ObjectModel.ObservableCollection(Of RecursoGrupo) From {
            New RecursoGrupo() With {.RecursoGrupoId = 1, .Descripcion = "Parking Barcelona", .Categoria = 5},
                New RecursoGrupo() With {.RecursoGrupoId = 2, .Descripcion = "Salas Coworking P1", .Categoria = 1},
            New RecursoGrupo() With {.RecursoGrupoId = 3, .Descripcion = "Vehículos empresa", .Categoria = 3},
                New RecursoGrupo() With {.RecursoGrupoId = 4, .Descripcion = "Taquillas Planta 3", .Categoria = 4}
        }
    End Function

    'XML
    Public Function ToSerialized() As String
        Return $"<RecursoGrupo>{Me.RecursoGrupoId}|{Descripcion}|{Me.Categoria}</RecursoGrupo>"
    End Function
    Public Sub FromSerialized(strSerialized As String)
        If String.IsNullOrWhiteSpace(strSerialized) = False Then
            ' Blank input, or a zGetXmlItem result with no "|", leaves the object unchanged.
            strSerialized = AppBase.zGetXmlItem(strSerialized, "RecursoGrupo")
            If strSerialized.Contains("|") = True Then
                Dim PartesString() As String = strSerialized.Split(New Char() {"|"c})
                Try
                    ' CInt throws on a non-numeric id or category, and missing parts throw on
                    ' indexing. The exception goes to MyUtilities.AddError, and fields set before
                    ' the failure keep their new values.
                    Me.RecursoGrupoId = CInt(PartesString(0))
                    Me.Descripcion = PartesString(1)
                    Me.Categoria = CInt(PartesString(2))
                Catch ex As Exception
                    MyUtilities.AddError(ex)
                End Try
            End If
        End If
    End Sub

End Class

End Namespace
