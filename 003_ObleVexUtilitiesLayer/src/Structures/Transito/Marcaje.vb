' Holds one timed record with an id, an optional transit link, a camera number, a plate string, a
' movement code and an incidence code, and supplies a sample set. The shared TEST method builds
' five records that all belong to transit 1, camera 1 and the same plate, with timestamps relative
' to the moment of the call.
Namespace Structures.Transito
    Public Class Marcaje
        Public Property MarcajeId As Integer
        ''' <summary>
        ''' Nullable, so a record can exist without being tied to any transit.
        ''' </summary>
        Public Property TransitoId As Integer?
        Public Property Fecha As DateTime
        Public Property Camara As Integer
        Public Property Matricula As String
        Public Property TipoMov As String
        Public Property Incidencia As Integer

        ''' <summary>
        ''' DateTime.Now is read once per item, so every call gives fresh times, ascending at about
        ''' 238, 248, 274, 283 and 296 minutes ahead. TipoMov runs E, E, S, E, S, and only the
        ''' second record carries Incidencia 1.
        ''' </summary>
        Public Shared Function TEST() As ObjectModel.ObservableCollection(Of Marcaje)
            Dim toRet As New ObjectModel.ObservableCollection(Of Marcaje)
            toRet.Add(New Marcaje With {.MarcajeId = 1, .TransitoId = 1, .Fecha = DateTime.Now.AddMinutes(238),
                                        .Camara = 1, .Matricula = "8793KGP", .TipoMov = "E", .Incidencia = 0})
            toRet.Add(New Marcaje With {.MarcajeId = 2, .TransitoId = 1, .Fecha = DateTime.Now.AddMinutes(248),
                                        .Camara = 1, .Matricula = "8793KGP", .TipoMov = "E", .Incidencia = 1})
            toRet.Add(New Marcaje With {.MarcajeId = 3, .TransitoId = 1, .Fecha = DateTime.Now.AddMinutes(274),
                                        .Camara = 1, .Matricula = "8793KGP", .TipoMov = "S", .Incidencia = 0})
            toRet.Add(New Marcaje With {.MarcajeId = 4, .TransitoId = 1, .Fecha = DateTime.Now.AddMinutes(283),
                                        .Camara = 1, .Matricula = "8793KGP", .TipoMov = "E", .Incidencia = 0})
            toRet.Add(New Marcaje With {.MarcajeId = 5, .TransitoId = 1, .Fecha = DateTime.Now.AddMinutes(296),
                                        .Camara = 1, .Matricula = "8793KGP", .TipoMov = "S", .Incidencia = 0})


            Return toRet
        End Function

    End Class
End Namespace
