' Holds one clock-in or clock-out record and converts it to and from pipe-delimited text inside a
' Marcaje tag. FromSerialized reads fields back by the positions that ToSerialized writes, so the
' two methods must change together. The read-only properties derive display values from stored
' fields, and the proposal state comes from the optional attached edit request. Nombre,
' Teletrabajo and the two object properties are not serialized.
Imports ObleVex.UtilitiesLayer.Code

Namespace Structures
    Public Class Marcaje


#Region " Properties "

        Public Property Id As Integer
        Public Property Empresa As Integer
        Public Property Trabajador As String
        Public Property Nombre As String
        Public Property TipoMov As String
        Public Property TerminalId As String
        Public Property FHLocal As Date   'Fecha hora local con la que se crea el marcaje
        Public Property IncidenciaId As Integer
        Public Property Latitud As Double
        Public Property Longitud As Double
        Public Property MarcajeEdicion As MarcajeEdit
        Public Property Teletrabajo As Boolean
        ''' <summary>
        ''' Returns -1 when no edit request is attached, otherwise that request's EstadoId.
        ''' </summary>
        Public ReadOnly Property EstadoPropuesta As Integer
            Get
                If MarcajeEdicion Is Nothing Then
                    Return -1
                Else
                    Return MarcajeEdicion.EstadoId
                End If
            End Get
        End Property
        ''' <summary>
        ''' Indica si el marcaje tiene Id interno
        ''' </summary>
        Public ReadOnly Property HasId As Boolean
            Get
                ' Zero counts as an internal Id. FromSerialized sets -1 when the ninth field is
                ' missing or unreadable, and that makes this False.
                Return Id >= 0
            End Get
        End Property
        ''' <summary>
        ''' Compares the movement type with "S" ignoring case, so "s" or "S" gives exit.png and any
        ''' other value gives enter.png.
        ''' </summary>
        Public ReadOnly Property imgSource As String
            Get
                'La sortida d'un treballador
                If TipoMov.ToUpper.Equals("S") Then
                    Return "exit.png"
                Else
                    Return "enter.png"
                End If
            End Get
        End Property

        Public Property Incidencia As Incidencia
        Public ReadOnly Property IncidenciaName As String
            Get
                If Me.Incidencia Is Nothing Then
                    Return "<< No definido >>"
                Else
                    Return Me.Incidencia.Nombre
                End If
            End Get
        End Property

        ''' <summary>
        ''' For example, IncidenciaId 3 with no Incidencia object gives "3 - &lt;&lt; No definido
        ''' &gt;&gt;".
        ''' </summary>
        Public ReadOnly Property IncidenciaTostring As Object
            Get
                Return $"{IncidenciaId} - {IncidenciaName}"
            End Get
        End Property
        Public ReadOnly Property FHLocalFormatted As String
            Get
                Return FHLocal.ToString("dd/MM/yyyy HH:mm")
            End Get
        End Property
        Public ReadOnly Property HasIncidencia As Boolean
            Get
                ' Depends only on the numeric Id, not on whether the Incidencia object is loaded.
                Return IncidenciaId > 0
            End Get
        End Property

#End Region

#Region " Functions "
        Public Function ToSerialized() As String
            ' FromSerialized reads these by index: 0 is Empresa through 7 is Longitud, and 8 is
            ' Id.
            Return $"<Marcaje>{Empresa}|{Trabajador}|{TipoMov}|{TerminalId}|{FHLocal}|{IncidenciaId}|{Latitud}|{Longitud}|{Id}</Marcaje>"
        End Function
        Public Sub FromSerialized(ByVal strSerialized As String)
            If Not String.IsNullOrWhiteSpace(strSerialized) Then
                strSerialized = AppBase.zGetXmlItem(strSerialized, "Marcaje")
                ' Text without any pipe is ignored and leaves every property unchanged.
                If strSerialized.Contains("|") Then
                    Dim aux As String() = strSerialized.Split("|"c)

                    ' Each group has its own Try so that a bad field does not stop later groups. A
                    ' failure inside a group keeps the values already assigned in that group.
                    Try
                        Me.Empresa = aux(0)
                        Me.Trabajador = aux(1)
                        Me.TipoMov = aux(2)
                        ' Round-trips through an integer, so "007" becomes "7". Non-numeric text
                        ' throws here and leaves TerminalId as it was.
                        Me.TerminalId = CStr(CInt(aux(3)))
                    Catch ex As Exception

                    End Try

                    Try
                        Me.FHLocal = aux(4)
                    Catch ex As Exception

                    End Try

                    Try
                        Me.IncidenciaId = aux(5)
                    Catch ex As Exception

                    End Try

                    Try
                        Me.Latitud = aux(6)
                        Me.Longitud = aux(7)
                    Catch ex As Exception

                    End Try

                    Try
                        Me.Id = aux(8)
                    Catch ex As Exception
                        Me.Id = -1
                    End Try


                End If
            End If
        End Sub
#End Region

#Region " SubClasses "
        Public Class MarcajeEdit
            Public Property SolicitudId As Integer
            Public Property EstadoId As Integer
            Public Property FechaHora As DateTime
            Public Property TipoMov As String
            Public Property Incidencia As String
            Public Property Valores As String

            Public ReadOnly Property TipoSolMarcaje As TipoMarcajeEnum
                Get
                    ' ADD; is tested before DELETE;, so text holding both counts as Add, and text
                    ' holding neither counts as Edit.
                    If Valores.Contains("ADD;") Then
                        Return TipoMarcajeEnum.Add
                    ElseIf Valores.Contains("DELETE;") Then
                        Return TipoMarcajeEnum.Delete
                    Else
                        Return TipoMarcajeEnum.Edit
                    End If
                End Get
            End Property
        End Class
#End Region

#Region "Enums"
        Enum TipoMarcajeEnum
            Add = 0
            Edit = 1
            Delete = 2
        End Enum
#End Region
    End Class
End Namespace
