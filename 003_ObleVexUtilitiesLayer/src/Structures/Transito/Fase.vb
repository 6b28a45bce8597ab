' Defines a phase as an integer id plus a text label, with a shared method that builds a fixed
' five-item list numbered 0 to 4. ToString returns the label, so anything rendering the object as
' text shows it.
Namespace Structures.Transito
    Public Class Fase
        Public Property FaseId As Integer
        Public Property Descripcion As String

        Public Shared Function TEST() As ObjectModel.ObservableCollection(Of Fase)
            Dim toRet As New ObjectModel.ObservableCollection(Of Fase)
            toRet.Add(New Fase With {.FaseId = 0, .Descripcion = "Fase 0"})
            toRet.Add(New Fase With {.FaseId = 1, .Descripcion = "Entrada"})
            toRet.Add(New Fase With {.FaseId = 2, .Descripcion = "Carga"})
            toRet.Add(New Fase With {.FaseId = 3, .Descripcion = "Peso"})
            toRet.Add(New Fase With {.FaseId = 4, .Descripcion = "Salida"})
            Return toRet
        End Function

        ''' <summary>
        ''' Returns Nothing when Descripcion was never set.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Descripcion
        End Function
    End Class
End Namespace
