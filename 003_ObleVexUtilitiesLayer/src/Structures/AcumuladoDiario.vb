' Holds one worker's daily accumulated time record as text fields and moves it to and from a
' single pipe-delimited string wrapped in AcumuladoDiario tags. ToSerialized writes twelve fields
' in a fixed order, and FromSerialized reads them back by position, so both must keep the same
' order. Parse problems are not thrown to the caller; FromSerialized reports them by putting an
' <<Err: ...>> marker in Marcajes.
Namespace Structures
Public Class AcumuladoDiario

    '<XmlNode id="2555" Fecha="10/10/2020">XXX XXX</XmlNode>
    Public Property Empresa As Integer

    Public Property Trabajador As String

    Public Property Nombre As String

    Public Property Fecha As String

    Public Property Marcajes As String

    Public Property HorasTeo As String

    Public Property HorasPresencia As String

    Public Property HorasTrabajo As String

    Public Property HorasExtras As String

    Public Property HorasAusencia As String

    Public Property Absentismo As Boolean

    Public Property Acumulado As Boolean

    ''' <summary>
    ''' Affects only the display text from ToFechaTrabajadorString; it is not written by
    ''' ToSerialized.
    ''' </summary>
    Public Property ShowTrabajadorName As Boolean

    Public ReadOnly Property ToFechaTrabajadorString
        Get
            ' Gives Fecha & " - " & Nombre only when the flag is set and Nombre has non-blank
            ' text; otherwise it gives Fecha alone.
            If ShowTrabajadorName AndAlso Not String.IsNullOrWhiteSpace(Nombre)
                Return Fecha & " - " & Nombre
            Else
                Return Fecha
            End If
        End Get
    End Property

    Public Function ToSerialized() As String
        Dim strResult As String = ""

        ' "<AcumuladoDiario>"Empresa|Trabajador|Nombre|Fecha|Marcajes|HorasTeo|HorasPresencia|HorasTrabajo|HorasExtras|HorasAusencia|Absentismo|Acumulado"</AcumuladoDiario>"
        strResult = "<AcumuladoDiario>" & "{0}|{1}|{2}|{3}|{4}|{5}|{6}|{7}|{8}|{9}|{10}|{11}" & "</AcumuladoDiario>"
        ' Booleans are written as "1" or "0" and ShowTrabajadorName is left out. A round trip
        ' keeps every value only while no text field contains a pipe, because FromSerialized
        ' splits on every pipe.
        strResult = String.Format(strResult, Empresa, Trabajador, Nombre, Fecha, Marcajes, HorasTeo, HorasPresencia, HorasTrabajo, HorasExtras, HorasAusencia,
                                  If(Absentismo, "1", "0"), If(Acumulado, "1", "0"))

        Return strResult
    End Function

    Public Sub FromSerialized(strSerialized As String)
        If Not String.IsNullOrWhiteSpace(strSerialized) Then
            strSerialized = strSerialized.Replace("<AcumuladoDiario>", "")
            strSerialized = strSerialized.Replace("</AcumuladoDiario>", "")
            If Not String.IsNullOrWhiteSpace(strSerialized) Then
                If strSerialized.Contains("|") Then
                    ' Fields are taken by position, and twelve parts are expected; any extra parts
                    ' are ignored.
                    Dim parts() As String = strSerialized.Split("|")
                    Try
                        ' The trimmed text is converted implicitly to Integer. Non-numeric text
                        ' throws here, and fewer than twelve parts throws at the first missing
                        ' index. Fields assigned before the failure keep their new values.
                        Empresa = parts(0).Trim
                        Trabajador = parts(1)
                        Nombre = parts(2)
                        Fecha = parts(3)
                        Marcajes = parts(4)
                        HorasTeo = parts(5)
                        HorasPresencia = parts(6)
                        HorasTrabajo = parts(7)
                        HorasExtras = parts(8)
                        HorasAusencia = parts(9)
                        Absentismo = parts(10) = "1"
                        Acumulado = parts(11) = "1"
                    Catch ex As Exception
                        ' The exception message replaces whatever Marcajes held, so the caller
                        ' finds the failure only by checking Marcajes.
                        Marcajes = "<<Err: " & ex.Message & ">>"
                    End Try
                Else
                    Marcajes = "<<Err: Pipe no encontrada>>"
                    Exit Sub
                End If
            Else
                Marcajes = "<<Err: XmlNode>>"
                Exit Sub
            End If
        Else
            Marcajes = "<<Err: Cadena nula>>"
        End If
    End Sub
End Class
End Namespace
