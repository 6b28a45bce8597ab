' Shared helpers that convert dates and times to and from compact digit strings, turn hex colour
' text into a Color, format an amount as hours and minutes, and turn a tag reader string into a
' UID. FechaToString writes the yyyyMMdd and yyyyMMddHHmmss layouts that StringToFecha reads back.
' The methods keep no state and do not call one another.
Imports System.Text

Namespace Lordanix.UtilitiesMobile

Public NotInheritable Class MyUtilities
    Public Shared Function FechaToString(ByVal fecha As DateTime, ByVal IncluirHora As Boolean) As String
        If IncluirHora Then
            Return fecha.ToString("yyyyMMddHHmmss")
        Else
            Return fecha.ToString("yyyyMMdd")
        End If
    End Function

    Public Shared Function HoraToString(ByVal fecha As DateTime) As String
        Return fecha.ToString("HHmmss")
    End Function

    ''' <summary>
    ''' Cambia un string, que contiene una fecha AAAAMMDD o HHMM o AAAAMMDDHHMM en un objeto de tipo DateTime
    ''' </summary>
    Public Shared Function StringToFecha(ByVal fecha As String) As DateTime
        ' The input length picks the layout; 4 (HHmm) and 6 (HHmmss) take today's date, so "0930"
        ' gives today at 09:30:00. Any failure, including an unknown length, non-digit text or
        ' Nothing, is rethrown as a plain Exception that carries the input and the inner message.
        Try
            Select Case fecha.Length
                Case 4
                    Return New Date(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, CInt(fecha.Substring(0, 2)), CInt(fecha.Substring(2, 2)), 0)
                Case 6
                    Return New Date(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, CInt(fecha.Substring(0, 2)), CInt(fecha.Substring(2, 2)), CInt(fecha.Substring(4, 2)))
                Case 8 'Sólo fecha
                    Return New Date(CInt(fecha.Substring(0, 4)), CInt(fecha.Substring(4, 2)), CInt(fecha.Substring(6, 2)))
                Case 12
                    Return New Date(CInt(fecha.Substring(0, 4)), CInt(fecha.Substring(4, 2)), CInt(fecha.Substring(6, 2)), CInt(fecha.Substring(8, 2)), CInt(fecha.Substring(10, 2)), 0)
                Case 14 'Fecha y hora
                    Return New Date(CInt(fecha.Substring(0, 4)), CInt(fecha.Substring(4, 2)), CInt(fecha.Substring(6, 2)), CInt(fecha.Substring(8, 2)), CInt(fecha.Substring(10, 2)), CInt(fecha.Substring(12, 2)))
                Case Else
                    Throw New Exception("Formato de F/H incorrecto: " & fecha)
            End Select
        Catch ex As Exception
            Throw New Exception(String.Format("Error al dar formato a F/H: {0}. Error: {1} ", fecha, ex.Message))
        End Try
    End Function

    Public Shared Function ColorFromHex(ByVal hex As String) As System.Drawing.Color
        If hex Is Nothing Then hex = String.Empty
        ' Every accepted form is brought to RRGGBBAA, with alpha last, before parsing.
        hex = hex.Replace("#", "")

        Select Case hex.Length
            Case 6 'Sin alfa
                hex = hex + "FF" 'Poner alfa a FF
            Case 3 'Sin alfa y abreviado
                ' Each digit is doubled: "abc" becomes "aabbccFF", which gives A=255, R=170,
                ' G=187, B=204.
                hex = hex(0) & hex(0) & hex(1) & hex(1) & hex(2) & hex(2) & "FF"
            Case 4 'Completo y abreviado
                hex = hex(0) & hex(0) & hex(1) & hex(1) & hex(2) & hex(2) & hex(3) & hex(3)
            Case 8
                'Ok
            Case Else
                ' Any other length, including empty or Nothing, yields opaque white; a string of
                ' the right length with non-hex characters still throws from Int32.Parse.
                hex = "FFFFFFFF" 'No reconocido, blanco
        End Select

        Dim a As Byte =
            Int32.Parse(hex.Substring(6, 2), Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture)
        Dim r As Byte =
            Int32.Parse(hex.Substring(0, 2), Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture)
        Dim g As Byte =
            Int32.Parse(hex.Substring(2, 2), Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture)
        Dim b As Byte =
            Int32.Parse(hex.Substring(4, 2), Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture)
        Return System.Drawing.Color.FromArgb(a, r, g, b)
    End Function

    Public Shared Sub AddError(ByVal ex As Exception)
    End Sub

    Public Shared Sub AddError(ByVal Mensaje As String, ByVal ex As Exception)
    End Sub

    Public Shared Sub AddError(ByVal Mensaje As String)
    End Sub

    Public Shared Sub AddWarn(ByVal ex As Exception)
    End Sub

    Public Shared Sub AddWarn(ByVal Mensaje As String, ByVal ex As Exception)
    End Sub

    Public Shared Sub AddWarn(ByVal Mensaje As String)
    End Sub

    Public Shared Sub AddInfo(ByVal ex As Exception)
    End Sub

    Public Shared Sub AddInfo(ByVal Mensaje As String, ByVal ex As Exception)
    End Sub

    Public Shared Sub AddInfo(ByVal Mensaje As String)
    End Sub

    ''' <summary>
    ''' Dado un tiempo en minutos, se devuelve un HH:MM
    ''' </summary>
    ''' <param name="tiempo">tiempo en minutos</param>
    Public Shared Function MinutosToHMS(ByVal tiempo As Double, Optional ByVal MostrarSegundos As Boolean = False, Optional ByVal IsZeroShowEmpty As Boolean = False) As String
        If IsZeroShowEmpty AndAlso tiempo = 0 Then Return String.Empty
        Dim Signo As String = String.Empty
        If tiempo < 0 Then Signo = "-"

        ' In this branch tiempo is taken as seconds, not minutes: 3725 gives "01:02:05". Without
        ' seconds it is minutes: 125 gives "02:05". Hours come from TotalHours, so they go past 24
        ' instead of wrapping. The sign is taken off first and added once, so -90 gives "-01:30".
        ' CInt rounds halves to even.
        If MostrarSegundos Then
            Dim ts As TimeSpan = New TimeSpan(0, 0, CInt(Math.Abs(tiempo)))
            Return (String.Format("{0}{1:00}:{2:00}:{3:00}", Signo, Math.Truncate(ts.TotalHours), ts.Minutes, ts.Seconds))
        Else
            Dim ts As TimeSpan = New TimeSpan(0, CInt(Math.Abs(tiempo)), 0)
            Return (String.Format("{0}{1:00}:{2:00}", Signo, Math.Truncate(ts.TotalHours), ts.Minutes))
        End If
    End Function

    Public Shared Function MiFareTAGToUID(ByVal TAGID As String) As String
        Dim UIDFromMF As String = ""
        Dim uid As New StringBuilder()
        Dim count As Integer

        If String.IsNullOrWhiteSpace(TAGID) Then Throw New FormatException("Formato no correcto(" & TAGID & ").001")

        ' Without "-" the input is hex, read two characters at a time from the right, which
        ' reverses the byte order: "A1B2C3" becomes "C3B2A1", and the result is returned as a
        ' decimal string.
        If Not TAGID.Contains("-") Then
            'Soporte compatible con el formato sin datos exterior "ERR-" / "OK-..."
            count = TAGID.Length - 2
            While (count >= 0)
                uid.Append(TAGID.Substring(count, 2).PadLeft(2, "0"c).ToUpper)
                ' With an odd length, the leftover leading character becomes one zero-padded byte:
                ' "1B2C3" gives "C3B201".
                If count = 1 Then 'Caso especial
                    uid.Append(TAGID.Substring(0, 1).PadLeft(2, "0"c).ToUpper)
                    count = -1
                Else
                    count = count - 2
                End If
            End While
            ' More than 16 hex digits overflow Int64 and throw.
            UIDFromMF = CStr(Convert.ToInt64(uid.ToString(), 16))
        Else
            'Soporte nuevo con datos de error
            Dim TAGIdParts As String() = TAGID.Trim().Split("-"c)
            If TAGIdParts.Length < 2 Then Throw New FormatException("Formato no correcto(" & TAGID & ").002")
            If TAGIdParts(0).Equals("ERR") Then 'Si la respuesta del TAG implica algún error
                Throw New Exception("Error al leer el TAG: " & TAGIdParts(1))
            ElseIf TAGIdParts(0).Equals("OK") Then
                Try
                    ' Parts are taken in reverse, each converted to hex and blank parts skipped:
                    ' "OK-1-2-255" gives "FF0201". A non-integer part becomes error .003, and a
                    ' value above 255 adds more than two digits.
                    For count = TAGIdParts.Length - 1 To 1 Step -1
                        If Not String.IsNullOrWhiteSpace(TAGIdParts(count)) Then
                            uid.Append(Convert.ToString(CLng(CInt(TAGIdParts(count))), 16).PadLeft(2, "0"c).ToUpper)
                        End If
                    Next
                Catch ex As Exception
                    Throw New FormatException("Formato no correcto(" & TAGID & ").003")
                End Try

                ' With more than six parts the hex string is returned as it is; otherwise it is
                ' converted to decimal, so "FF0201" becomes "16712193".
                If TAGIdParts.Length > 6 Then
                    UIDFromMF = uid.ToString()
                Else
                    'Es el caso donde se devuelve una cadena con el número en hexadecimal invertido
                    UIDFromMF = CStr(Convert.ToInt64(uid.ToString(), 16))
                End If

                Return (UIDFromMF)
            Else
                Throw New FormatException("Formato no correcto(" & TAGID & ").004")
            End If
        End If

        Return (UIDFromMF)
    End Function
End Class

End Namespace
