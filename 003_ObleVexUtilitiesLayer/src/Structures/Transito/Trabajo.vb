' Describes a job by its id plus description, load, location and vessel text, with every field but
' the id kept as a string, and provides eleven sample entries with ids 0 to 10. Because Carga is
' text, callers must parse it before doing any arithmetic on it.
Namespace Structures.Transito
    Public Class Trabajo
        Public Property TrabajoId As Integer
        Public Property Descripcion As String
        ''' <summary>
        ''' Kept as text such as "28000", so numeric sorting or sums need a conversion first.
        ''' </summary>
        Public Property Carga As String
        Public Property Lugar As String
        Public Property Buque As String

        ''' <summary>
        ''' Builds a new collection on every call, so one caller's edits never reach another.
        ''' Entries repeat: ids 4 to 7 copy ids 0 to 3 field for field except the id, and ids 8 to
        ''' 10 reuse the two Harina rows, so TrabajoId is the only field that always tells entries
        ''' apart.
        ''' </summary>
        Public Shared Function TEST() As ObjectModel.ObservableCollection(Of Trabajo)
            Dim toRet As New ObjectModel.ObservableCollection(Of Trabajo)
            toRet.Add(New Trabajo With {.TrabajoId = 0, .Descripcion = "Pulpa de Remolacha", .Carga = "28000",
                      .Lugar = "Aragon 2C", .Buque = "Kamilla 13753"})
            toRet.Add(New Trabajo With {.TrabajoId = 1, .Descripcion = "Naranjas", .Carga = "15000",
                      .Lugar = "Argentina 3D", .Buque = "Kamilla 1375"})
            toRet.Add(New Trabajo With {.TrabajoId = 2, .Descripcion = "Harina", .Carga = "25000",
                      .Lugar = "Argentina 1B", .Buque = "Kamilla 1552"})
            toRet.Add(New Trabajo With {.TrabajoId = 3, .Descripcion = "Harina", .Carga = "28000",
                      .Lugar = "Argentina 1B", .Buque = "Kamilla 1552"})

            toRet.Add(New Trabajo With {.TrabajoId = 4, .Descripcion = "Pulpa de Remolacha", .Carga = "28000",
                      .Lugar = "Aragon 2C", .Buque = "Kamilla 13753"})
            toRet.Add(New Trabajo With {.TrabajoId = 5, .Descripcion = "Naranjas", .Carga = "15000",
                      .Lugar = "Argentina 3D", .Buque = "Kamilla 1375"})
            toRet.Add(New Trabajo With {.TrabajoId = 6, .Descripcion = "Harina", .Carga = "25000",
                      .Lugar = "Argentina 1B", .Buque = "Kamilla 1552"})
            toRet.Add(New Trabajo With {.TrabajoId = 7, .Descripcion = "Harina", .Carga = "28000",
                      .Lugar = "Argentina 1B", .Buque = "Kamilla 1552"})

            toRet.Add(New Trabajo With {.TrabajoId = 8, .Descripcion = "Harina", .Carga = "25000",
                      .Lugar = "Argentina 1B", .Buque = "Kamilla 1552"})
            toRet.Add(New Trabajo With {.TrabajoId = 9, .Descripcion = "Harina", .Carga = "28000",
                      .Lugar = "Argentina 1B", .Buque = "Kamilla 1552"})
            toRet.Add(New Trabajo With {.TrabajoId = 10, .Descripcion = "Harina", .Carga = "28000",
                      .Lugar = "Argentina 1B", .Buque = "Kamilla 1552"})
            ' Holds eleven items, and each item's position in the collection equals its TrabajoId.
            Return toRet
        End Function

    End Class
End Namespace
