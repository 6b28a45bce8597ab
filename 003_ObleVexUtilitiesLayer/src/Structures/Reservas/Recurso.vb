' Defines the reservable resource model: a Recurso plus its type, zone and per-zone capacity
' records. Each record can write itself as one tag wrapping pipe-separated fields and read such a
' string back. Only ids and scalar fields are serialized, so the linked RecursoTipo, RecursoZona,
' Tipo and Zona objects have to be attached separately after FromSerialized. The TEST methods
' chain into sample data: Recurso.TEST calls Recurso_TipoPlazaAforo.TEST, which pairs every zone
' from Recurso_Zona.TEST with every type from Recurso_Tipo.TEST, and each resulting row yields one
' Recurso. Parse failures are passed to MyUtilities.AddError instead of being thrown.
Option Strict On
Option Explicit On

Imports ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile
Imports ObleVex.UtilitiesLayer.Code
Imports Xamarin.Forms

Namespace Structures.Reservas

Public Class Recurso

    Public Property RecursoId As Integer
    Public Property Descripcion As String
    Public Property RecursoGrupoId As Integer
    Public Property Orden As Integer
    Public Property Observaciones As String
    Public Property ZonaId As Integer
    Public Property RecursoTipoId As Integer

    Public Property ImagenBase64 As String

    'LECTURA
    Public ReadOnly Property ColorFondoTipo As Color
        Get
            ' Falls back to white when no type object is attached. That is the state after
            ' FromSerialized, which reads only RecursoTipoId.
            If RecursoTipo Is Nothing Then Return Color.White
            Return RecursoTipo.ColorFondo
        End Get
    End Property
    Public ReadOnly Property AbrevTipo As String
        Get
            ' A missing type shows as "-", and DescripcionZona does the same for a missing zone.
            If RecursoTipo Is Nothing Then Return "-"
            Return RecursoTipo.Abrev
        End Get
    End Property
    Public ReadOnly Property DescripcionZona As String
        Get
            If RecursoZona Is Nothing Then Return "-"
            Return RecursoZona.Descripcion
        End Get
    End Property

    ''' <summary>
    ''' Not part of the serialized text: TEST or the caller sets it, and FromSerialized leaves it as
    ''' it was.
    ''' </summary>
    Public Property RecursoTipo As Recurso_Tipo
    Public Property RecursoZona As Recurso_Zona

    'XML
    Public Function ToSerialized() As String
        ' FromSerialized reads the fields back purely by position (0 id, 1 description, 2 order, 3
        ' observations, 4 zone, 5 type, 6 group), so the order here and there must change
        ' together.
        Return $"<Recurso>{RecursoId}|{Descripcion}|{Orden}|{Observaciones}|{ZonaId}|{RecursoTipoId}|{RecursoGrupoId}</Recurso>"
    End Function
    Public Sub FromSerialized(strSerialized As String)
        If String.IsNullOrWhiteSpace(strSerialized) = False Then
            ' Works on whatever AppBase.zGetXmlItem returns for the Recurso tag. If that result
            ' holds no "|", every property stays unchanged.
            strSerialized = AppBase.zGetXmlItem(strSerialized, "Recurso")
            If strSerialized.Contains("|") = True Then
                Dim PartesString() As String = strSerialized.Split(New Char() {"|"c})
                ' CInt throws on a non-numeric part, and fewer than seven parts makes the indexing
                ' throw. Either way the error is logged, and properties assigned before the
                ' failing one keep their new values.
                Try
                    RecursoId = CInt(PartesString(0))
                    Descripcion = PartesString(1)
                    Orden = CInt(PartesString(2))
                    Observaciones = PartesString(3)
                    ZonaId = CInt(PartesString(4))
                    RecursoTipoId = CInt(PartesString(5))
                    RecursoGrupoId = CInt(PartesString(6))
                Catch ex As Exception
                    MyUtilities.AddError(ex)
                End Try
            End If
        End If
    End Sub


    'TEST
    Public Shared Function TEST() As ObjectModel.ObservableCollection(Of Recurso)
        Dim lst As New ObjectModel.ObservableCollection(Of Recurso)
        Dim oLstPlazasAforo As ObjectModel.ObservableCollection(Of Recurso_TipoPlazaAforo) = Recurso_TipoPlazaAforo.TEST
        ' x serves as both id and order, running 0 to 11 over the 12 capacity rows (3 zones × 4
        ' types). For zone 2 and x = 5 the description is Z02P005.
        Dim x As Integer = 0
        For Each oAfo As Recurso_TipoPlazaAforo In oLstPlazasAforo
            Dim o As New Recurso() With {
                    .RecursoId = x,
                    .Descripcion = $"Z{oAfo.ZonaId:00}P{x:000}",
                    .Orden = x,
                    .RecursoTipoId = oAfo.Tipo.TipoId,
                    .ZonaId = oAfo.ZonaId,
                    .RecursoTipo = oAfo.Tipo,
                    .RecursoZona = oAfo.Zona
                    }
            lst.Add(o)
            x += 1
        Next
        Return lst
    End Function

End Class

Public Class Recurso_Tipo

    Public Property RecursoGrupoId As Integer
    Public Property TipoId As Integer
    Public Property Descripcion As String
    Public Property Abrev As String
    Public Property ColorFondo As Color

    Public Shared Function TEST() As ObjectModel.ObservableCollection(Of Recurso_Tipo)

        Return New ObjectModel.ObservableCollection(Of Recurso_Tipo) From {
            New Recurso_Tipo() With {.RecursoGrupoId = 1, .TipoId = 1, .Descripcion = "Coche Grande", .Abrev = "G", .ColorFondo = Color.FromHex("#FF9800")},
            New Recurso_Tipo() With {.RecursoGrupoId = 1, .TipoId = 2, .Descripcion = "Coche Pequeño", .Abrev = "P", .ColorFondo = Color.FromHex("#2196F3")},
            New Recurso_Tipo() With {.RecursoGrupoId = 1, .TipoId = 3, .Descripcion = "Coche Eléctrico", .Abrev = "E", .ColorFondo = Color.FromHex("#8BC34A")},
            New Recurso_Tipo() With {.RecursoGrupoId = 1, .TipoId = 4, .Descripcion = "Moto", .Abrev = "M", .ColorFondo = Color.FromHex("#F44336")}
        }

    End Function

    Public Overrides Function ToString() As String
        Return Descripcion
    End Function


    'XML
    Public Function ToSerialized() As String
        ' Colour is written as its R, G and B components, which are doubles from 0 to 1 in
        ' Xamarin.Forms. Alpha is not written.
        Dim strValue As String = $"<Recurso_Tipo>{RecursoGrupoId}|{TipoId}|{Descripcion}|{ColorFondo.R}|{ColorFondo.G}|{ColorFondo.B}|{Abrev}</Recurso_Tipo>"
        Return strValue
    End Function
    Public Sub FromSerialized(strSerialized As String)
        If String.IsNullOrWhiteSpace(strSerialized) = True Then Exit Sub
        strSerialized = AppBase.zGetXmlItem(strSerialized, "Recurso_Tipo")
        If strSerialized.Contains("|") = False Then Exit Sub
        Dim PartesString() As String = strSerialized.Split(New Char() {"|"c})
        Try
            ' Parts are read by position in the same order ToSerialized writes them, so Abrev
            ' comes from index 6, after the three colour parts.
            RecursoGrupoId = CInt(PartesString(0))
            TipoId = CInt(PartesString(1))
            Descripcion = PartesString(2)
            ' The three-argument Color constructor yields an opaque colour, so any alpha in the
            ' original is lost on a round trip.
            ColorFondo = New Color(CDbl(PartesString(3)), CDbl(PartesString(4)), CDbl(PartesString(5)))
            Abrev = PartesString(6)
        Catch ex As Exception
            MyUtilities.AddError(ex)
        End Try
    End Sub

End Class

Public Class Recurso_Zona

    Public Property RecursoGrupoId As Integer
    Public Property ZonaId As Integer
    Public Property Descripcion As String
    Public Property ExtraInfo As String

    Public Shared Function TEST() As ObjectModel.ObservableCollection(Of Recurso_Zona)

        Dim oTipos As ObjectModel.ObservableCollection(Of Recurso_Tipo) = Recurso_Tipo.TEST

        Return New ObjectModel.ObservableCollection(Of Recurso_Zona) From {
            New Recurso_Zona() With {.RecursoGrupoId = 1, .ZonaId = 1, .Descripcion = "Planta Principal", .ExtraInfo = "(0 / 0)"},
            New Recurso_Zona() With {.RecursoGrupoId = 1, .ZonaId = 2, .Descripcion = "Sótano -1", .ExtraInfo = "(0 / 0)"},
            New Recurso_Zona() With {.RecursoGrupoId = 1, .ZonaId = 3, .Descripcion = "Sótano -2", .ExtraInfo = "(0 / 0)"}
        }

    End Function

    Public Overrides Function ToString() As String
        ' For example "Sótano -1 (0 / 0)". ExtraInfo is not serialized, so after FromSerialized
        ' the result is the description followed by a trailing space.
        Return $"{Descripcion} {ExtraInfo}"
    End Function
    Public ReadOnly Property DescripcionLong As String
        Get
            Return ToString()
        End Get
    End Property

    'XML
    Public Function ToSerialized() As String
        ' Writes only group, zone and description, so ExtraInfo does not survive a round trip.
        Dim strValue As String = $"<Recurso_Zona>{RecursoGrupoId}|{ZonaId}|{Descripcion}</Recurso_Zona>"
        Return strValue
    End Function
    Public Sub FromSerialized(strSerialized As String)
        If String.IsNullOrWhiteSpace(strSerialized) = True Then Exit Sub
        strSerialized = AppBase.zGetXmlItem(strSerialized, "Recurso_Zona")
        If strSerialized.Contains("|") = False Then Exit Sub
        Dim PartesString() As String = strSerialized.Split(New Char() {"|"c})
        Try
            RecursoGrupoId = CInt(PartesString(0))
            ZonaId = CInt(PartesString(1))
            Descripcion = PartesString(2)
        Catch ex As Exception
            MyUtilities.AddError(ex)
        End Try
    End Sub

End Class

Public Class Recurso_TipoPlazaAforo

    Public Property RecursoGrupoId As Integer
        Public Property TipoId As Integer
        Public Property ZonaId As Integer
        Public Property NumPlazasMax As Integer
    Public Property NumPlazasOcupadas As Integer

    Public Property Tipo As Recurso_Tipo
    Public Property Zona As Recurso_Zona

    Public Shared Function TEST() As ObjectModel.ObservableCollection(Of Recurso_TipoPlazaAforo)
        Dim oLstZonas As ObjectModel.ObservableCollection(Of Recurso_Zona) = Recurso_Zona.TEST()
        Dim oLstTipos As ObjectModel.ObservableCollection(Of Recurso_Tipo) = Recurso_Tipo.TEST()

        Dim oLstValores As New ObjectModel.ObservableCollection(Of Recurso_TipoPlazaAforo)

        ' Seeded with the current millisecond (0–999), so two runs started at the same millisecond
        ' value produce the same figures.
        Dim oRandom As New Random(Date.Now.Millisecond)

        ' Zone-major cross product: all four types for zone 1, then for zone 2, and so on. Every
        ' row points at the same Recurso_Zona and Recurso_Tipo instances from the two lists.
        For Each oZona As Recurso_Zona In oLstZonas
            For Each oTipo As Recurso_Tipo In oLstTipos
                ' Next(25, 30) yields 25–29 and Next(30) yields 0–29, because the upper bounds are
                ' exclusive. The occupied count can therefore exceed the maximum.
                oLstValores.Add(New Recurso_TipoPlazaAforo() With {
                                .RecursoGrupoId = oZona.RecursoGrupoId,
                                .ZonaId = oZona.ZonaId,
                                .Zona = oZona,
                                .TipoId = oTipo.TipoId,
                                .Tipo = oTipo,
                                .NumPlazasMax = oRandom.Next(25, 30),
                                .NumPlazasOcupadas = oRandom.Next(30)
                            })
            Next
        Next

        Return oLstValores
    End Function

    'XML
    Public Function ToSerialized() As String
        ' The order is group, zone, type, maximum, occupied, matched by index in FromSerialized.
        ' The Tipo and Zona objects are not included.
        Return $"<Recurso_TipoPlazaAforo>{RecursoGrupoId}|{ZonaId}|{TipoId}|{NumPlazasMax}|{NumPlazasOcupadas}</Recurso_TipoPlazaAforo>"
    End Function
    Public Sub FromSerialized(strSerialized As String)
        If String.IsNullOrWhiteSpace(strSerialized) = True Then Exit Sub
        strSerialized = AppBase.zGetXmlItem(strSerialized, "Recurso_TipoPlazaAforo")
        If strSerialized.Contains("|") = False Then Exit Sub
        Dim PartesString() As String = strSerialized.Split(New Char() {"|"c})
        Try
            RecursoGrupoId = CInt(PartesString(0))
            ZonaId = CInt(PartesString(1))
            TipoId = CInt(PartesString(2))
            NumPlazasMax = CInt(PartesString(3))
            NumPlazasOcupadas = CInt(PartesString(4))
        Catch ex As Exception
            MyUtilities.AddError(ex)
        End Try
    End Sub

End Class

End Namespace
