Namespace Structures.Transito
    ''' <summary>
    ''' A tracking entry that holds both the ids (FaseId, MarcajeId) and the matching objects as
    ''' independent auto-properties. Nothing keeps them in step, so changing an id does not reload
    ''' its object.
    ''' </summary>
    Public Class FaseSeguimiento
        Public Property FaseSegId As Integer
        Public Property Fecha As DateTime
        Public Property FaseId As Integer
        Public Property Fase As Fase
        ''' <summary>
        ''' Nullable, unlike FaseId and MarcajeId. TEST never sets FaseRepeticion, so it stays
        ''' Nothing in the sample data.
        ''' </summary>
        Public Property FaseRepeticion As Integer?
        Public Property TransitoId As Integer?
        Public Property MarcajeId As Integer
        Public Property Marcaje As Marcaje

        ''' <summary>
        ''' Sample data for screens, rebuilt on every call; the Fase and Marcaje lists are fresh
        ''' copies, so edits to them don't persist.
        ''' </summary>
        Public Shared Function TEST() As ObjectModel.ObservableCollection(Of FaseSeguimiento)
            ' ObservableCollection raises change notifications, so screens bound to the result see
            ' later Add or Remove calls.
            Dim toRet As New ObjectModel.ObservableCollection(Of FaseSeguimiento)
            ' Both lookup lists are built once per call and reused by all five initializers, so
            ' each lookup scans the same list rather than rebuilding it.
            Dim listFases As ObjectModel.ObservableCollection(Of Fase) = ObleVex.UtilitiesLayer.Structures.Transito.Fase.TEST
            Dim listMarcajes As ObjectModel.ObservableCollection(Of Marcaje) = ObleVex.UtilitiesLayer.Structures.Transito.Marcaje.TEST
            ' FaseId and MarcajeId must come before Fase and Marcaje in each initializer, since
            ' the lookups read them through the leading dot. An id missing from the sample lists
            ' leaves Fase or Marcaje as Nothing.
            toRet.Add(New FaseSeguimiento With {.FaseSegId = 1, .Fecha = DateTime.Now.AddMinutes(238),
                                                .FaseId = 0, .Fase = listFases.Where(Function(x) x.FaseId = .FaseId).FirstOrDefault,
                                                .TransitoId = 1,
                                                .MarcajeId = 1, .Marcaje = listMarcajes.Where(Function(x) x.MarcajeId = .MarcajeId).FirstOrDefault})
            ' Fecha offsets rise 238, 248, 274, 283 and 296 minutes, so entries are in time order
            ' with gaps of 10, 26, 9 and 13 minutes. Each entry reads DateTime.Now separately, so
            ' the gaps can be off by the time between reads.
            toRet.Add(New FaseSeguimiento With {.FaseSegId = 2, .Fecha = DateTime.Now.AddMinutes(248),
                                                .FaseId = 1, .Fase = listFases.Where(Function(x) x.FaseId = .FaseId).FirstOrDefault,
                                                .TransitoId = 1,
                                                .MarcajeId = 2, .Marcaje = listMarcajes.Where(Function(x) x.MarcajeId = .MarcajeId).FirstOrDefault})
            toRet.Add(New FaseSeguimiento With {.FaseSegId = 3, .Fecha = DateTime.Now.AddMinutes(274),
                                                .FaseId = 2, .Fase = listFases.Where(Function(x) x.FaseId = .FaseId).FirstOrDefault,
                                                .TransitoId = 1,
                                                .MarcajeId = 3, .Marcaje = listMarcajes.Where(Function(x) x.MarcajeId = .MarcajeId).FirstOrDefault})
            toRet.Add(New FaseSeguimiento With {.FaseSegId = 4, .Fecha = DateTime.Now.AddMinutes(283),
                                                .FaseId = 3, .Fase = listFases.Where(Function(x) x.FaseId = .FaseId).FirstOrDefault,
                                                .TransitoId = 1,
                                                .MarcajeId = 4, .Marcaje = listMarcajes.Where(Function(x) x.MarcajeId = .MarcajeId).FirstOrDefault})
            ' Across the five entries FaseId runs 0 to 4 and MarcajeId runs 1 to 5, always one
            ' apart. All five share TransitoId 1, so filtering on that id returns every entry.
            toRet.Add(New FaseSeguimiento With {.FaseSegId = 5, .Fecha = DateTime.Now.AddMinutes(296),
                                                .FaseId = 4, .Fase = listFases.Where(Function(x) x.FaseId = .FaseId).FirstOrDefault,
                                                .TransitoId = 1,
                                                .MarcajeId = 5, .Marcaje = listMarcajes.Where(Function(x) x.MarcajeId = .MarcajeId).FirstOrDefault})

            ' Callers get a new collection each time, so changes to it never affect a later TEST
            ' call.
            Return toRet
        End Function

    End Class
End Namespace
