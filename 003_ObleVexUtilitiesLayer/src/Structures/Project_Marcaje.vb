Imports System.ComponentModel
Imports System.Globalization
Imports ObleVex.UtilitiesLayer.Code
Imports ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile

Namespace Structures
    ''' <summary>
    ''' A clock-in on a project task (record "MarcajeTarea"). Campo1 to Campo10 hold the Id of the
    ''' Project_Field chosen for each field, or the typed text.
    ''' </summary>
    Public Class Project_Marcaje
        Inherits Marcaje
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Only NotifyElapsedChanged raises this event, so the auto-implemented properties change
        ''' without notice.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Property FHInicial As Date?
        Public Property FHFinal As Date?
        Public Property Campo1 As String
        Public Property Campo2 As String
        Public Property Campo3 As String
        Public Property Campo4 As String
        Public Property Campo5 As String
        Public Property Campo6 As String
        Public Property Campo7 As String
        Public Property Campo8 As String
        Public Property Campo9 As String
        Public Property Campo10 As String
        Public Property TareaString As String

        ''' <summary>
        ''' This is True as soon as FHFinal holds a value, whether or not FHInicial does.
        ''' </summary>
        Public ReadOnly Property Finalizada As Boolean
            Get
                Return FHFinal.HasValue
            End Get
        End Property

        ''' <summary>
        ''' Time spent on the task as hh:mm:ss; an open task counts up to the server time now.
        ''' </summary>
        Public ReadOnly Property Elapsed_Time As String
            Get
                If Not FHInicial.HasValue Then Return String.Empty
                ' An open task is measured up to AppBase.ServerDateTime, which UpdateMarcaje
                ' refreshes, so the value moves only as that time is updated.
                Dim fin As Date = If(FHFinal.HasValue, FHFinal.Value, AppBase.ServerDateTime)
                Dim t As TimeSpan = fin - FHInicial.Value
                ' A start later than the end shows 00:00:00 rather than a negative time.
                If t < TimeSpan.Zero Then t = TimeSpan.Zero
                ' Hours come from TotalHours and do not wrap at a day: from 08:00:00 to 09:05:30
                ' the next day gives "25:05:30".
                Return String.Format("{0:00}:{1:00}:{2:00}", Math.Floor(t.TotalHours), t.Minutes, t.Seconds)
            End Get
        End Property

        ''' <summary>
        ''' Elapsed_Time has no setter, so a bound view refreshes it only when this is called.
        ''' </summary>
        Public Sub NotifyElapsedChanged()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Elapsed_Time"))
        End Sub

        ''' <summary>
        ''' The fixed order Campo1 to Campo10 sets the field number i + 1 in SetTareaString and the
        ''' record positions 9 to 18 in ToSerialized and FromSerialized.
        ''' </summary>
        Private Function Campos() As String()
            Return {Campo1, Campo2, Campo3, Campo4, Campo5, Campo6, Campo7, Campo8, Campo9, Campo10}
        End Function

        ''' <summary>
        ''' Joins with "-" the description of each filled field, or its text when no field value
        ''' matches it.
        ''' </summary>
        Public Sub SetTareaString(fields As List(Of Project_Field))
            Dim partes As New List(Of String)
            Dim valores = Campos()
            For i As Integer = 0 To 9
                Dim v As String = valores(i)
                Dim nCampo As Integer = i + 1
                If Not String.IsNullOrWhiteSpace(v) Then
                    Dim f As Project_Field = Nothing
                    ' A value matches only a Project_Field with the same field number and Id, and
                    ' when fields is Nothing every value is kept as typed. With the sample list,
                    ' Campo1 "01", a blank Campo2 and Campo4 "xyz" give "Proyecto Norte-xyz".
                    If fields IsNot Nothing Then f = fields.FirstOrDefault(Function(x) x.Campo = nCampo AndAlso x.Id = v)
                    partes.Add(If(f Is Nothing, v, f.Descripcion))
                End If
            Next
            TareaString = String.Join("-", partes)
        End Sub

        ''' <summary>
        ''' Fields in order: Id, Empresa, Trabajador, TipoMov, FHInicial, FHFinal (yyyyMMddHHmmss, empty
        ''' for none), IncidenciaId, Latitud, Longitud (invariant culture, 9999 for none), Campo1 to
        ''' Campo10.
        ''' </summary>
        Public Shadows Function ToSerialized() As String
            ' An absent date becomes an empty field, which FromSerialized reads back as Nothing.
            Dim fIni As String = If(FHInicial.HasValue, MyUtilities.FechaToString(FHInicial.Value, True), "")
            Dim fFin As String = If(FHFinal.HasValue, MyUtilities.FechaToString(FHFinal.Value, True), "")
            ' Coordinates use the invariant culture on both ends, so the decimal separator is "."
            ' whatever the device culture. String.Join writes a Campo of Nothing as empty. A Campo
            ' holding "|" would add fields and shift every later position.
            Return $"<MarcajeTarea>{Id}|{Empresa}|{Trabajador}|{TipoMov}|{fIni}|{fFin}|{IncidenciaId}|{Latitud.ToString(CultureInfo.InvariantCulture)}|{Longitud.ToString(CultureInfo.InvariantCulture)}|{String.Join("|", Campos())}</MarcajeTarea>"
        End Function

        ''' <summary>
        ''' Shadows is used, not Overrides, so through a variable typed as Marcaje the base versions
        ''' of FromSerialized and ToSerialized run instead.
        ''' </summary>
        Public Shadows Sub FromSerialized(ByVal strSerialized As String)
            If Not String.IsNullOrWhiteSpace(strSerialized) Then
                strSerialized = AppBase.zGetXmlItem(strSerialized, "MarcajeTarea")
                If strSerialized.Contains("|") Then
                    Dim aux As String() = strSerialized.Split("|"c)
                    ' This needs at least 19 fields. A short record or a non-numeric field throws
                    ' after the earlier properties are already set.
                    Me.Id = CInt(aux(0))
                    Me.Empresa = CInt(aux(1))
                    Me.Trabajador = aux(2)
                    Me.TipoMov = aux(3)
                    ' The cast to Date? keeps Nothing. Without it, If would type to Date, and an
                    ' empty field would become the minimum date, making HasValue True.
                    Me.FHInicial = If(String.IsNullOrWhiteSpace(aux(4)), CType(Nothing, Date?), MyUtilities.StringToFecha(aux(4)))
                    Me.FHFinal = If(String.IsNullOrWhiteSpace(aux(5)), CType(Nothing, Date?), MyUtilities.StringToFecha(aux(5)))
                    Me.IncidenciaId = CInt(aux(6))
                    Me.Latitud = Double.Parse(aux(7), CultureInfo.InvariantCulture)
                    Me.Longitud = Double.Parse(aux(8), CultureInfo.InvariantCulture)
                    Me.Campo1 = aux(9)
                    Me.Campo2 = aux(10)
                    Me.Campo3 = aux(11)
                    Me.Campo4 = aux(12)
                    Me.Campo5 = aux(13)
                    Me.Campo6 = aux(14)
                    Me.Campo7 = aux(15)
                    Me.Campo8 = aux(16)
                    Me.Campo9 = aux(17)
                    Me.Campo10 = aux(18)
                End If
            End If
        End Sub
    End Class
End Namespace
