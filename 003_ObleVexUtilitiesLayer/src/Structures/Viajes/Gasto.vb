' Holds one expense line of a trip and converts it to and from a pipe-delimited record wrapped in
' <Gasto> tags. ToSerializedString writes the eleven fields in a fixed order and FromSerialized
' reads them back by position, so the two must change together. ListToString puts a '#' after each
' record, and StringToList splits on '#' and keeps only the records that parse. The read-only
' String properties format values for display only.
Namespace Structures.Viajes
Public Class Gasto

    Public Property Empresa As Integer
    Public Property TrabajadorId As String
    Public Property TrabajadorName As String
    Public Property ViajeId As Integer
    Public Property GastoId As Integer
    Public Property FH As DateTime
    Public Property Concepto As String
    Public Property Importe As Double
    Public Property Estado As Integer
    Public Property Tipo As Integer
    Public Property Observaciones As Integer

    Public ReadOnly Property ImporteString As String
        Get
            ' "N2" uses the current culture, giving two decimals and group separators, e.g. 1234.5
            ' shows as 1,234.50 under an English culture.
            Return Me.Importe.ToString("N2")
        End Get
    End Property

    Public ReadOnly Property EstadoString As String
        Get
            ' Any value outside 0 to 2 falls to the placeholder text instead of throwing.
            Select Case Me.Estado
                Case 0 : Return "Pendiente"
                Case 1 : Return "Aceptado"
                Case 2 : Return "Rechazado"
                Case Else : Return "<<Desconocido>>"
            End Select
        End Get
    End Property

    Public ReadOnly Property FHString As String
        Get
            Return Me.FH.ToString("dd/MM/yyyy HH:mm")
        End Get
    End Property
    Public Sub New()
        'Default empty constructor
    End Sub
    ''' <summary>
    ''' The parse result is discarded, so on bad input the object keeps its defaults or whatever
    ''' fields were set before the failure.
    ''' </summary>
    Public Sub New(strSerialized As String)
        MyClass.New
        MyClass.FromSerialized(strSerialized)
    End Sub
    ''' <summary>
    ''' Returns True only when every field converts, and ErrMessages is written only on failure.
    ''' Text fields must not contain '|' or '#', or the later fields shift position.
    ''' </summary>
    Public Function FromSerialized(strSerialized As String, Optional ByRef ErrMessages As String = "") As Boolean

        Dim rVal As Boolean = False

        If Not String.IsNullOrWhiteSpace(strSerialized) Then
            ' Tags are removed wherever they appear, so an input holding only tags becomes empty
            ' and is reported by the second whitespace check.
            strSerialized = strSerialized.Replace("<Gasto>", "")
            strSerialized = strSerialized.Replace("</Gasto>", "")
            If Not String.IsNullOrWhiteSpace(strSerialized) Then
                If strSerialized.Contains("|"c) Then
                    ' Fewer than eleven parts throws IndexOutOfRangeException, which the Catch
                    ' reports, and extra parts are ignored.
                    Dim params As String() = strSerialized.Split({"|"c})
                    'Busco las propiedades
                    Try
                        ' String-to-number conversions are implicit and throw on non-numeric text,
                        ' and fields assigned before the failing one keep their new values.
                        Me.Empresa = params(0)
                        Me.TrabajadorId = params(1)
                        Me.TrabajadorName = params(2)
                        Me.ViajeId = params(3)
                        Me.GastoId = params(4)
                        ' Expects the 14-digit yyyyMMddHHmmss text that ToSerializedString writes:
                        ' substrings at offsets 0, 4, 6, 8, 10 and 12 give year, month, day, hour,
                        ' minute and second.
                        Me.FH = New DateTime(params(5).Substring(0, 4), params(5).Substring(4, 2), params(5).Substring(6, 2), params(5).Substring(8, 2), params(5).Substring(10, 2), params(5).Substring(12, 2))
                        Me.Concepto = params(6)
                        ' Parsed with the current culture, matching the CStr on the writing side,
                        ' so both ends need the same decimal separator.
                        Me.Importe = params(7)
                        Me.Estado = params(8)
                        Me.Tipo = params(9)
                        Me.Observaciones = params(10)
                        rVal = True
                    Catch ex As Exception
                        ErrMessages = $"<<Err: {ex.Message}>>"
                    End Try
                Else
                    ErrMessages = $"<<Err: Pipe no encontrada>>"
                End If
            Else
                ErrMessages = $"<<Err: XmlNode>>"
            End If
        Else
            ErrMessages = $"<<Err: Cadena nula>>"
        End If
        Return rVal
    End Function

    Public Function ToSerializedString() As String
        Return $"<Gasto>{Me.Empresa}|{Me.TrabajadorId}|{Me.TrabajadorName}|{Me.ViajeId}|{Me.GastoId}|{Me.FH.ToString("yyyyMMddHHmmss")}|{Me.Concepto}|{CStr(Me.Importe)}|{Me.Estado}|{Me.Tipo}|{Me.Observaciones}</Gasto>"
    End Function

    Public Shared Function ListToString(oList As List(Of Gasto)) As String

        Dim oSB As New Text.StringBuilder

        If (oList IsNot Nothing) Then
            For Each item In oList
                ' Each record gets a trailing '#', so two items give
                ' "<Gasto>…</Gasto>#<Gasto>…</Gasto>#". A Nothing or empty list gives an empty
                ' string.
                oSB.AppendFormat("{0}#", item.ToSerializedString)
            Next
        End If

        Return oSB.ToString

    End Function

    Public Shared Function StringToList(strList As String) As List(Of Gasto)

        Dim rVal As New List(Of Gasto)
        If Not String.IsNullOrWhiteSpace(strList) Then
            Dim oGasto As Structures.Viajes.Gasto
            ' The trailing '#' leaves an empty last piece, which FromSerialized rejects, and
            ' malformed items are dropped silently in the same way.
            For Each Item In strList.Split("#"c)
                oGasto = New Structures.Viajes.Gasto
                If oGasto.FromSerialized(Item) Then
                    rVal.Add(oGasto)
                End If
            Next
        End If
        Return rVal

    End Function

End Class
End Namespace
