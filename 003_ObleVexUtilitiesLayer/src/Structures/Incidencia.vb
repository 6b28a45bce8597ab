' Describes an incident type with a numeric code and a name. afx reads and writes the same value
' as Incidencia, and ToString shows "code - name".
Namespace Structures
    Public Class Incidencia
        Property Incidencia As Integer
        Property afx As Integer
            Get
                Return Incidencia
            End Get
            Set(value As Integer)
                Incidencia = value
            End Set
        End Property
        Property Nombre As String
        Overrides Function ToString() As String
            Return String.Format("{0} - {1}", afx, Nombre)
        End Function
        ''' <summary>
        ''' Returns a fixed sample list of five entries, where code 0 means no incident. Codes are
        ''' not unique, because two entries use 3.
        ''' </summary>
        Public Shared Function TEST_Project() As List(Of Incidencia)
            Return New List(Of Incidencia) From {
             New Incidencia With {.afx = 0, .Nombre = "<< Sin Incidencia>>"},
        New Incidencia With {.afx = 1, .Nombre = "Fallo en la maquinária"},
            New Incidencia With {.afx = 2, .Nombre = "Revisión técnica"},
            New Incidencia With {.afx = 3, .Nombre = "Cambio de piezas"},
            New Incidencia With {.afx = 3, .Nombre = "Sustitución"}
        }
        End Function
    End Class

End Namespace
