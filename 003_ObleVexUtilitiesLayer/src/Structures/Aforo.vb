' Describes how full one zone is, as a current count against a maximum, and derives display values
' from that pair: a percentage, a percent label, a progress fraction from 0 to 1, a count label, a
' status word, a ring image name and a colour. Every derived property recomputes from Actual and
' Max through GetActualPorcent. Because of this, the bands in DougnutInfoText, DougnutImagen and
' DougnutColor all compare against the same 0 to 100 scale. GetAforo returns a fixed list of
' zones, and FromSerialized loads one zone from a pipe-delimited string.
Namespace Structures
Public Class Aforo

    Public Property ZonaId As Integer

    Public Property ZonaNombre As String

    Public Property Actual As Integer

    Public Property Max As Integer

    ''' <summary>
    ''' No code here reads or sets IsAdmin, so the entries built by GetAforo keep False.
    ''' </summary>
    Public Property IsAdmin As Boolean

    ''' <summary>
    ''' Builds a new list on each call, so changing one result does not affect later calls.
    ''' </summary>
    Public Shared Function GetAforo() As List(Of Aforo)
        Dim result As New List(Of Aforo)

        ' Faked
        result.Add(New Aforo With {.ZonaId = 1, .ZonaNombre = "Cantina", .Max = 60, .Actual = 58})
        result.Add(New Aforo With {.ZonaId = 2, .ZonaNombre = "Recepción", .Max = 20, .Actual = 10})
        result.Add(New Aforo With {.ZonaId = 3, .ZonaNombre = "Baño Planta 1", .Max = 3, .Actual = 2})
        result.Add(New Aforo With {.ZonaId = 4, .ZonaNombre = "Sala de Reunión", .Max = 7, .Actual = 1})

        Return result
    End Function

    Public ReadOnly Property GetActualPorcent As Double
        Get
            Try
                ' Actual and Max are Integers, but / does Double division, so 10 of 20 gives 50.0.
                ' When Max is zero, the result is Infinity, or NaN when Actual is also zero.
                Return (Actual / Max) * 100.0
            Catch ex As Exception
                Return -1
            End Try

        End Get
    End Property

    Public ReadOnly Property GetActualPorcentInt As String
        Get
            Try
                ' CInt rounds to the nearest whole number with ties going to even, so 58 of 60
                ' (96.67) gives "97%". The fallback -1 comes back as the string "-1".
                Return CInt(GetActualPorcent) & "%"
            Catch ex As Exception
                Return -1
            End Try

        End Get
    End Property

    Public ReadOnly Property GetProgressBar As String
        Get
            Try
                ' Caps the value at "1" so a zone at or over capacity shows a full bar. Below
                ' that, 10 of 20 gives "0.5", always with a dot as the decimal separator.
                If GetActualPorcent >= 100.0 Then
                    Return "1"
                Else
                    Return (GetActualPorcent / 100.0).ToString(Globalization.CultureInfo.InvariantCulture)
                End If
            Catch ex As Exception
                Return "error"
            End Try
        End Get
    End Property

    Public ReadOnly Property GetActualAforo As String
        Get
            Try
                Return Actual & "/" & Max
            Catch ex As Exception
                Return "error"
            End Try
        End Get
    End Property

    Public ReadOnly Property DougnutInfoText As String
        Get
            ' The bands are inclusive upper bounds checked from top to bottom: up to 51 gives
            ' LIBRE, up to 86 gives MEDIO and up to 93 gives SEMI-COMPLETO. Anything higher,
            ' including Infinity and NaN, gives COMPLETO.
            Select Case GetActualPorcent
                Case Is <= 51.0
                    Return "LIBRE"
                Case Is <= 86.0
                    Return "MEDIO"
                Case Is <= 93.0
                    Return "SEMI-COMPLETO"
                Case Else
                    Return "COMPLETO"
            End Select
        End Get
    End Property

    Public ReadOnly Property DougnutImagen As String
        Get
            Select Case GetActualPorcent
                ' Only an exact 0 picks the empty image; every other value falls through the
                ' bands. For example, 2 of 3 (66.67) is above 66, so it lands on Dought_9.png,
                ' while 60 of 60 (100) gets Dought_13.png.
                Case 0.0
                    Return "Dought_0.png"
                Case Is <= 9.0
                    Return "Dought_1.png"
                Case Is <= 16.0
                    Return "Dought_2.png"
                Case Is <= 26.0
                    Return "Dought_3.png"
                Case Is <= 36.0
                    Return "Dought_4.png"
                Case Is <= 46.0
                    Return "Dought_5.png"
                Case Is <= 51.0
                    Return "Dought_6.png"
                Case Is <= 56.0
                    Return "Dought_7.png"
                Case Is <= 66.0
                    Return "Dought_8.png"
                Case Is <= 76.0
                    Return "Dought_9.png"
                Case Is <= 86.0
                    Return "Dought_10.png"
                Case Is <= 93.0
                    Return "Dought_11.png"
                Case Is <= 99.0
                    Return "Dought_12.png"
                Case Else
                    Return "Dought_13.png"
            End Select
        End Get
    End Property

    Public ReadOnly Property DougnutColor As Drawing.Color
        Get
            Select Case GetActualPorcent
                ' Uses the same 51 and 86 breakpoints as DougnutInfoText, so SEMI-COMPLETO and
                ' COMPLETO share the third colour.
                Case Is <= 51.0
                    Return Drawing.Color.FromArgb(50, 168, 82)

                Case Is <= 86.0
                    Return Drawing.Color.FromArgb(235, 155, 26)
                Case Else
                    Return Drawing.Color.FromArgb(229, 0, 0)
            End Select
        End Get
    End Property

    Public Sub FromSerialized(strSerialized As String)
        If Not String.IsNullOrWhiteSpace(strSerialized) Then
            ' No error is reported here. A null or blank string, or one without a pipe, leaves
            ' every property unchanged.
            strSerialized = strSerialized.Replace("<Aforo>", "").Replace("</Aforo>", "")
            If strSerialized.Contains("|") Then
                Dim parts = strSerialized.Split("|")
                ' ZonaId is parsed in its own Try, so a bad id does not stop the remaining fields.
                ' In the second block, a failure stops at that field and leaves it and the later
                ' ones as they were. For example, "1|Cantina|x|60" sets ZonaNombre but not Actual
                ' or Max.
                Try
                    ZonaId = CInt(parts(0))
                Catch ex As Exception
                End Try
                Try
                    ZonaNombre = parts(1)
                    Actual = CInt(parts(2))
                    Max = CInt(parts(3))
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub
End Class
End Namespace
