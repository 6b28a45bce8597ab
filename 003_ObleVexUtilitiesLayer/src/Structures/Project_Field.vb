Imports ObleVex.UtilitiesLayer.Code

Namespace Structures
    ''' <summary>
    ''' One value a project field may take (record "Campo"); Campo is the field number 1 to 10, as
    ''' Project_Ini.Numero.
    ''' </summary>
    Public Class Project_Field
        Public Property Campo As Integer
        Public Property Id As String
        Public Property Descripcion As String

        ''' <summary>
        ''' Reads the inner text of the Campo element and assigns fields by position: 0 is Campo, 1
        ''' is Id and 2 is Descripcion. A blank input, or one without "|", changes nothing. Fewer
        ''' than three fields throws IndexOutOfRangeException, and a non-numeric field 0 throws from
        ''' CInt.
        ''' </summary>
        Public Sub FromSerialized(ByVal strSerialized As String)
            If Not String.IsNullOrWhiteSpace(strSerialized) Then
                strSerialized = AppBase.zGetXmlItem(strSerialized, "Campo")
                If strSerialized.Contains("|") Then
                    Dim aux As String() = strSerialized.Split("|"c)
                    Me.Campo = CInt(aux(0))
                    ' Id stays as text, so leading zeros survive and "01" stays distinct from
                    ' "0001".
                    Me.Id = aux(1)
                    Me.Descripcion = aux(2)
                End If
            End If
        End Sub

        ''' <summary>
        ''' List controls show Descripcion, which is Nothing until it is loaded.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Descripcion
        End Function

        ''' <summary>
        ''' Sample values for the levels of Project_Ini.TEST.
        ''' </summary>
        Public Shared Function TEST() As List(Of Project_Field)
            ' Ids repeat across fields, with "01" used by Campo 1, 3 and 4 here. A lookup must
            ' therefore match Campo and Id together, as Project_Marcaje.SetTareaString does.
            Return New List(Of Project_Field) From {
            New Project_Field() With {.Campo = 1, .Id = "01", .Descripcion = "Proyecto Norte"},
            New Project_Field() With {.Campo = 1, .Id = "02", .Descripcion = "Proyecto Sur"},
            New Project_Field() With {.Campo = 2, .Id = "0001", .Descripcion = "Montaje"},
            New Project_Field() With {.Campo = 2, .Id = "0002", .Descripcion = "Revisión"},
            New Project_Field() With {.Campo = 3, .Id = "01", .Descripcion = "Preparación"},
            New Project_Field() With {.Campo = 3, .Id = "02", .Descripcion = "Ejecución"},
            New Project_Field() With {.Campo = 4, .Id = "01", .Descripcion = "Horas"}
        }
        End Function
    End Class
End Namespace
