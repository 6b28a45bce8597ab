' Holds one trip and converts it to and from a pipe-delimited record wrapped in <Viaje> tags,
' using MyUtilities for the date text. Only ViajeId, Descripcion, Destino, Observaciones, FechaIni
' and FechaFin are written and read. EmpresaId, TrabajadorId and Nombre are not part of the record
' and keep their defaults after parsing. ListToString and StringToList join and split records on
' '#' and drop items that fail to parse, and GetTest builds sample data in memory.
Namespace Structures.Viajes
Public Class Viaje

    Public Property EmpresaId As Integer
    Public Property TrabajadorId As String
    Public Property Nombre As String

    Public Property ViajeId As Integer
    Public Property Descripcion As String
    Public Property Destino As String
    Public Property Observaciones As String
    Public Property FechaIni As DateTime
    ''' <summary>
    ''' Nullable: a trip with no end date is written with an empty sixth field.
    ''' </summary>
    Public Property FechaFin As DateTime?

    Public Sub New()
        'Default empty constructor
    End Sub
    Public Sub New(strSerialized As String)
        MyClass.New
        ' The parse result is discarded, so a bad string leaves default or partly filled fields.
        MyClass.FromSerialized(strSerialized)
    End Sub
    ''' <summary>
    ''' Returns True only when all six fields convert, and ErrMessages is set only on failure. Text
    ''' fields must not contain '|' or '#'.
    ''' </summary>
    Public Function FromSerialized(strSerialized As String, Optional ByRef ErrMessages As String = "") As Boolean

        Dim rVal As Boolean = False

        If Not String.IsNullOrWhiteSpace(strSerialized) Then
            strSerialized = strSerialized.Replace("<Viaje>", "")
            strSerialized = strSerialized.Replace("</Viaje>", "")
            If Not String.IsNullOrWhiteSpace(strSerialized) Then
                If strSerialized.Contains("|"c) Then
                    ' At least six parts are needed even when FechaFin is empty, because params(5)
                    ' is read. ToSerializedString always writes all six.
                    Dim params As String() = strSerialized.Split({"|"c})
                    'Busco las propiedades
                    Try
                        ' The implicit conversion throws on non-numeric text, and the Catch turns
                        ' that into the error message.
                        Me.ViajeId = params(0)
                        Me.Descripcion = params(1)
                        Me.Destino = params(2)
                        Me.Observaciones = params(3)
                        Me.FechaIni = Lordanix.UtilitiesMobile.MyUtilities.StringToFecha(params(4))


                        ' A record ending in "…|<date>|</Viaje>" leaves params(5) empty after the
                        ' tags are removed, and that maps back to Nothing here.
                        If (String.IsNullOrWhiteSpace(params(5))) Then
                            Me.FechaFin = Nothing
                        Else
                            Me.FechaFin = Lordanix.UtilitiesMobile.MyUtilities.StringToFecha(params(5))
                        End If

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

        ' Stays empty when FechaFin has no value, so the record still has six fields.
        Dim fFin As String = String.Empty

        If Me.FechaFin.HasValue Then
            fFin = Lordanix.UtilitiesMobile.MyUtilities.FechaToString(Me.FechaFin.Value, False)
        End If
        Return $"<Viaje>{Me.ViajeId}|{Me.Descripcion}|{Me.Destino}|{Me.Observaciones}|{Lordanix.UtilitiesMobile.MyUtilities.FechaToString(Me.FechaIni, False)}|{fFin}</Viaje>"
    End Function

    Public Shared Function ListToString(oList As List(Of Viaje)) As String

        Dim oSB As New Text.StringBuilder

        If (oList IsNot Nothing) Then
            For Each item In oList
                ' Every record is followed by '#', including the last one.
                oSB.AppendFormat("{0}#", item.ToSerializedString)
            Next
        End If

        Return oSB.ToString

    End Function

    Public Shared Function StringToList(strList As String) As List(Of Viaje)

        Dim rVal As New List(Of Viaje)
        If Not String.IsNullOrWhiteSpace(strList) Then
            Dim oViaje As Structures.Viajes.Viaje
            ' The empty piece after the trailing '#' and any malformed record fail FromSerialized
            ' and are skipped.
            For Each Item In strList.Split("#"c)
                oViaje = New Structures.Viajes.Viaje
                If oViaje.FromSerialized(Item) Then
                    rVal.Add(oViaje)
                End If
            Next

        End If

        Return rVal

    End Function

    Public Shared Function GetTest() As List(Of Viaje)
        ' Two entries that differ only in ViajeId, with FechaIni five days before and FechaFin
        ' five days after the moment of the call, so the trips are in progress when built.
        Return New List(Of Viaje) From {
            New Viaje With {
                .ViajeId = 1,
                .Descripcion = "Formación SQL Server 2024",
                .Destino = "Madrid",
                .FechaIni = DateTime.Now.AddDays(-5), .FechaFin = DateTime.Now.AddDays(+5),
                .Observaciones = "Aprender las últimas novedades de la versión 2024 de SQL"
                },
            New Viaje With {
                .ViajeId = 2,
                .Descripcion = "Formación SQL Server 2024",
                .Destino = "Madrid",
                .FechaIni = DateTime.Now.AddDays(-5), .FechaFin = DateTime.Now.AddDays(+5),
                .Observaciones = "Aprender las últimas novedades de la versión 2024 de SQL"
                }
            }
    End Function
End Class
End Namespace
