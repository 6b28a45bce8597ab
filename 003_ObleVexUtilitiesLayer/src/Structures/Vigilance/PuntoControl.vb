' Defines the vigilance records for control points, scheduled passes and rounds, each parsed from
' a pipe-delimited string wrapped in its own tag. All three FromSerialized methods follow one
' pattern: strip the tags, require at least one '|', split, and assign fields by position inside a
' Try. They return True only if every assignment succeeds and set ErrMessages on failure.
' HorasPaso links a Punto to a Ronda by their keys and gives the order and time of each pass, and
' the ToString overrides give short labels for display.
Namespace Structures.Vigilance

Public Class PuntoControl
    Public Property Punto As String
    Public Property Descripcion As String
    Public Property Latitud As Double
    Public Property Longitud As Double
    Public Property TipoLectura As Integer
    Public Sub New()
        'Default empty constructor
    End Sub
    Public Sub New(strSerialized As String)
        ' The parse result is discarded, so a bad string leaves default or partly set properties.
        MyClass.FromSerialized(strSerialized)
    End Sub
    ''' <summary>
    ''' Needs five fields in the order Punto, Descripcion, Latitud, Longitud, TipoLectura. Fewer
    ''' throws IndexOutOfRangeException, which the Catch reports.
    ''' </summary>
    Public Function FromSerialized(strSerialized As String, Optional ByRef ErrMessages As String = "") As Boolean

        Dim rVal As Boolean = False

        If Not String.IsNullOrWhiteSpace(strSerialized) Then
            strSerialized = strSerialized.Replace("<PuntoControl>", "")
            strSerialized = strSerialized.Replace("</PuntoControl>", "")
            If Not String.IsNullOrWhiteSpace(strSerialized) Then
                If strSerialized.Contains("|"c) Then
                    ' The string argument is taken as the '|' character, so this splits the same
                    ' way as the other classes.
                    Dim params As String() = strSerialized.Split("|")
                    'Busco las propiedades
                    Try
                        Me.Punto = params(0)
                        Me.Descripcion = params(1)
                        ' Coordinates are converted with the current culture, so a comma decimal
                        ' separator is accepted only under a culture that uses one.
                        Me.Latitud = params(2)
                        Me.Longitud = params(3)
                        Me.TipoLectura = params(4)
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

    Public Overrides Function ToString() As String
        Return $"{Me.Punto} - {Me.Descripcion}"
    End Function
End Class

Public Class HorasPaso
    'Orden de paso de un punto
    Public Property Orden As Integer 'Controla el orden del paso dentro de una ronda
    'Punto de Control
    Public Property Punto As String
    'Ronda a la que pertenece este paso (Un punto de control solo puede estar en una ronda, una ronda por lo contrario, puede ter puntos de control -en muchos casos, varios puntos de control-
    Public Property Ronda As Integer
    'Hora en la que hay que pasar por este punto de control 
    Public Property HoraPaso As Date
    'Identificador Unico de la Ronda
    Public Property RondaUID As Integer
    Public Sub New()
        'Default empty constructor
    End Sub
    Public Sub New(strSerialized As String)
        MyClass.FromSerialized(strSerialized)
    End Sub
    ''' <summary>
    ''' The input tag is &lt;HoraPaso&gt;, not the class name. Five fields are read: Orden, Punto,
    ''' Ronda, a four-digit HHmm time and RondaUID.
    ''' </summary>
    Public Function FromSerialized(strSerialized As String, Optional ByRef ErrMessages As String = "") As Boolean

        Dim rVal As Boolean = False

        If Not String.IsNullOrWhiteSpace(strSerialized) Then
            strSerialized = strSerialized.Replace("<HoraPaso>", "")
            strSerialized = strSerialized.Replace("</HoraPaso>", "")
            If Not String.IsNullOrWhiteSpace(strSerialized) Then
                If strSerialized.Contains("|"c) Then
                    Dim params As String() = strSerialized.Split({"|"c})
                    'Busco las propiedades
                    Try
                        Me.Orden = params(0)
                        Me.Punto = params(1)
                        Me.Ronda = params(2)
                        ' Only hour and minute come from the record, placed on today's date with
                        ' zero seconds. For example, "0930" gives 09:30:00 on the day of parsing,
                        ' so the same record gives a different date on another day. Text shorter
                        ' than four characters throws and is caught.
                        Me.HoraPaso = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, params(3).Substring(0, 2), params(3).Substring(2, 2), 0)
                        Me.RondaUID = params(4)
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

    Public Overrides Function ToString() As String
        ' Uses hyphens without spaces, unlike the other two labels. For example, ronda 3, punto
        ' "P1" and orden 2 give "3-P1-2".
        Return $"{Me.Ronda}-{Me.Punto}-{Me.Orden}"
    End Function
End Class

Public Class Ronda
    Public Property Ronda As Integer
    Public Property Descripcion As String
    Public Sub New()
        'Default empty constructor
    End Sub
    Public Sub New(strSerialized As String)
        MyClass.FromSerialized(strSerialized)
    End Sub
    ''' <summary>
    ''' Reads two fields, the number and then the description. A description alone with no '|' is
    ''' rejected, even though only two values are read.
    ''' </summary>
    Public Function FromSerialized(strSerialized As String, Optional ByRef ErrMessages As String = "") As Boolean

        Dim rVal As Boolean = False

        If Not String.IsNullOrWhiteSpace(strSerialized) Then
            strSerialized = strSerialized.Replace("<Ronda>", "")
            strSerialized = strSerialized.Replace("</Ronda>", "")
            If Not String.IsNullOrWhiteSpace(strSerialized) Then
                If strSerialized.Contains("|"c) Then
                    Dim params As String() = strSerialized.Split({"|"c})
                    'Busco las propiedades
                    Try
                        ' Non-numeric text throws, so the call returns False.
                        Me.Ronda = params(0)
                        Me.Descripcion = params(1)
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

    Public Overrides Function ToString() As String
        Return $"{Me.Ronda} - {Me.Descripcion}"
    End Function

End Class
End Namespace
