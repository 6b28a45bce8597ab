' Holds one booking of a resource by a worker, with read-only display values derived from the
' linked Recurso and its RecursoTipo. Each derived value falls back to a fixed default when that
' link is missing. Two shared builders return sample bookings, future and past, timed relative to
' the current clock and matched against Recurso.TEST by id. ToSerialized and FromSerialized
' round-trip ten scalar fields as a pipe-delimited string wrapped in a Reserva tag. The Recurso
' object itself is not serialized, so a freshly deserialized instance shows the fallback display
' values until Recurso is set.
Imports Xamarin.Forms
Imports ObleVex.UtilitiesLayer.Code

Namespace Structures.Reservas
    Public Class Reserva
        Public Property EmpresaId As Integer
        Public Property TrabajadorId As String
        Public Property TrabajadorName As String
        Public Property ReservaId As Integer
        Public Property Descripcion As String
        Public Property FechaHoraIni As Date
        Public Property FechaHoraFin As Date
        Public Property RecursoId As Integer
        Public Property EstadoId As Integer
        ''' <summary>
        ''' Linked resource whose data feeds RecursoName and the Tipo and color properties; it is
        ''' set separately from RecursoId and is not kept in step with it.
        ''' </summary>
        Public Property Recurso As Recurso
        Public Property Extra As String

        Public ReadOnly Property RecursoName As String
            Get
                If (Me.Recurso Is Nothing) Then Return String.Empty
                Return Me.Recurso.Descripcion
            End Get
        End Property

        Public ReadOnly Property TipoName As String
            Get
                ' Both levels are checked because a resource may exist without a type.
                If (Me.Recurso Is Nothing) OrElse (Me.Recurso.RecursoTipo Is Nothing) Then Return String.Empty
                Return Me.Recurso.RecursoTipo.Descripcion
            End Get
        End Property

        Public ReadOnly Property TipoAbrev As String
            Get
                If (Me.Recurso Is Nothing) OrElse (Me.Recurso.RecursoTipo Is Nothing) Then Return String.Empty
                Return Me.Recurso.RecursoTipo.Abrev
            End Get
        End Property

        Public ReadOnly Property TipoColor As Color
            Get
                If (Me.Recurso Is Nothing) OrElse (Me.Recurso.RecursoTipo Is Nothing) Then Return Color.White
                Return Me.Recurso.RecursoTipo.ColorFondo
            End Get
        End Property

        Public ReadOnly Property EstadoName As String
            Get
                ' Casts the raw id to the enum; an id with no matching member gives its number as
                ' text rather than failing.
                Return CType(Me.EstadoId, EnumReservaSalas_Estados).ToString
            End Get
        End Property

        Public ReadOnly Property EstadoColor As Color
            Get
                ' The state color only falls back when there is no resource type, regardless of
                ' EstadoId; otherwise only Aceptada gets a distinct color.
                If (Me.Recurso Is Nothing) OrElse (Me.Recurso.RecursoTipo Is Nothing) Then Return Color.FromHex("#9E9E9E")
                If (Me.EstadoId = EnumReservaSalas_Estados.Aceptada) Then Return Color.FromHex("#4CAF50")
                Return Color.FromHex("#CBCBCB")
            End Get
        End Property

        ''' <summary>
        ''' Builds sample upcoming bookings with times relative to Date.Now, so each call gives
        ''' different values. For example, the first starts one day ahead minus 31 minutes and ends
        ''' one day ahead plus 215 minutes, a 246 minute span. FirstOrDefault leaves Recurso as
        ''' Nothing if Recurso.TEST has no matching id.
        ''' </summary>
        Public Shared Function TEST_Prox() As ObjectModel.ObservableCollection(Of Reserva)
            'Datos de prueba
            Dim colRecursos As ObjectModel.ObservableCollection(Of Recurso) = Recurso.TEST
            Dim Lista As New ObjectModel.ObservableCollection(Of Reserva)
            With Lista
                .Add(New Reserva With {.TrabajadorId = "2", .TrabajadorName = "Carlos Ruiz", .ReservaId = 2234, .Descripcion = "Plaza Parking", .EstadoId = EnumReservaSalas_Estados.Pendiente, .RecursoId = 1, .Recurso = (From x In colRecursos Where x.RecursoId = 1).FirstOrDefault, .FechaHoraIni = Date.Now.AddDays(1).AddMinutes(-31), .FechaHoraFin = Date.Now.AddDays(1).AddMinutes(215), .Extra = "7844JLL"})
                .Add(New Reserva With {.TrabajadorId = "4", .TrabajadorName = "Lucía Gómez", .ReservaId = 2256, .Descripcion = "Plaza Parking", .EstadoId = EnumReservaSalas_Estados.Aceptada, .RecursoId = 2, .Recurso = (From x In colRecursos Where x.RecursoId = 2).FirstOrDefault, .FechaHoraIni = Date.Now.AddDays(3).AddMinutes(-31), .FechaHoraFin = Date.Now.AddDays(3).AddMinutes(215), .Extra = "898LKT"})
                .Add(New Reserva With {.TrabajadorId = "6", .TrabajadorName = "Pablo Herrera", .ReservaId = 2258, .Descripcion = "Plaza Parking", .EstadoId = EnumReservaSalas_Estados.Aceptada, .RecursoId = 3, .Recurso = (From x In colRecursos Where x.RecursoId = 3).FirstOrDefault, .FechaHoraIni = Date.Now.AddDays(4).AddMinutes(-44), .FechaHoraFin = Date.Now.AddDays(4).AddMinutes(114), .Extra = "187POS"})
            End With
            Return Lista
        End Function

        ''' <summary>
        ''' Same as TEST_Prox but for past bookings, using negative day offsets. For example, -15
        ''' days -14 minutes to -15 days +120 minutes gives a 134 minute span.
        ''' </summary>
        Public Shared Function TEST_Historico() As ObjectModel.ObservableCollection(Of Reserva)
            'Datos de prueba
            Dim colRecursos As ObjectModel.ObservableCollection(Of Recurso) = Recurso.TEST
            Dim Lista As New ObjectModel.ObservableCollection(Of Reserva)
            With Lista
                .Add(New Reserva With {.TrabajadorId = "6", .TrabajadorName = "Pablo Herrera", .ReservaId = 1234, .Descripcion = "Plaza Parking", .EstadoId = EnumReservaSalas_Estados.Pasada, .RecursoId = 12, .Recurso = (From x In colRecursos Where x.RecursoId = 12).FirstOrDefault, .FechaHoraIni = Date.Now.AddDays(-15).AddMinutes(-14), .FechaHoraFin = Date.Now.AddDays(-15).AddMinutes(120), .Extra = "7844JLL"})
                .Add(New Reserva With {.TrabajadorId = "6", .TrabajadorName = "Pablo Herrera", .ReservaId = 1256, .Descripcion = "Plaza Parking", .EstadoId = EnumReservaSalas_Estados.Pasada, .RecursoId = 14, .Recurso = (From x In colRecursos Where x.RecursoId = 14).FirstOrDefault, .FechaHoraIni = Date.Now.AddDays(-32).AddMinutes(-41), .FechaHoraFin = Date.Now.AddDays(-32).AddMinutes(114), .Extra = "7844JLL"})
                .Add(New Reserva With {.TrabajadorId = "2", .TrabajadorName = "Carlos Ruiz", .ReservaId = 1266, .Descripcion = "Plaza Parking", .EstadoId = EnumReservaSalas_Estados.Pasada, .RecursoId = 11, .Recurso = (From x In colRecursos Where x.RecursoId = 11).FirstOrDefault, .FechaHoraIni = Date.Now.AddDays(-36).AddMinutes(-21), .FechaHoraFin = Date.Now.AddDays(-36).AddMinutes(158), .Extra = "898LKT"})
            End With
            Return Lista
        End Function

        Public Function ToSerialized() As String
            ' Field order here defines the indexes 0 to 9 read by FromSerialized, so both must
            ' change together; dates go through the shared date formatter with its True flag, and
            ' StringToFecha reads them back.
            Return $"<Reserva>{Me.EmpresaId}|{Me.TrabajadorId}|{Me.TrabajadorName}|{Me.ReservaId}|{Me.Descripcion}|{Lordanix.UtilitiesMobile.MyUtilities.FechaToString(Me.FechaHoraIni, True)}|{Lordanix.UtilitiesMobile.MyUtilities.FechaToString(Me.FechaHoraFin, True)}|{Me.RecursoId}|{Me.EstadoId}|{Me.Extra}</Reserva>"
        End Function

        Public Sub FromSerialized(ByVal strSerialized As String)
            ' Blank input returns at once and leaves every property unchanged.
            If String.IsNullOrWhiteSpace(strSerialized) Then Return
            ' Keeps only the content of the Reserva element, so the pipe check and split below see
            ' just the fields.
            strSerialized = AppBase.zGetXmlItem(strSerialized, "Reserva")
            ' Input without any pipe is ignored instead of raising an index error.
            If Not strSerialized.Contains("|") Then Return
            Dim Items As String() = strSerialized.Split("|"c)
            Try
                ' String to Integer conversions here are implicit; non-numeric text throws and
                ' lands in the Catch.
                Me.EmpresaId = Items(0)
                Me.TrabajadorId = Items(1)
                Me.TrabajadorName = Items(2)
                Me.ReservaId = Items(3)
                Me.Descripcion = Items(4)
                Me.FechaHoraIni = Lordanix.UtilitiesMobile.MyUtilities.StringToFecha(Items(5))
                Me.FechaHoraFin = Lordanix.UtilitiesMobile.MyUtilities.StringToFecha(Items(6))
                Me.RecursoId = Items(7)
                Me.EstadoId = Items(8)
                Me.Extra = Items(9)
            Catch ex As Exception
                ' Fewer than ten items or a bad value stops the assignments partway and logs the
                ' extracted string. Properties set before the failure keep their new values.
                Lordanix.UtilitiesMobile.MyUtilities.AddError(strSerialized, ex)
            End Try

        End Sub

    End Class

End Namespace
