' Describes one numbered entry with a caption, a digit count and four flags, and converts it to
' and from pipe-delimited text inside an Ini tag. Booleans are written as "1" or "0", and
' FromSerialized reads fields back in the index order that ToSerialized writes them. ToString
' gives a short label, and TEST builds a fixed sample list.
Imports ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile
Imports ObleVex.UtilitiesLayer.Code

Namespace Structures
    Public Class Project_Ini

#Region "Properties"
        Public Property Numero As Integer
        Public Property Descripcion As String
        Public Property Usar As Boolean
        Public Property NumDigitos As Integer
        Public Property Mantenimiento As Boolean
        Public Property TiempoMaximo As Boolean
        Public Property CerrarTareas As Boolean
        Public Property LimitToList As Boolean

#End Region

#Region "Functions"

        Public Function ToSerialized() As String
            Return $"<Ini>{Numero}|{Descripcion}|{If(Usar, "1", "0")}|{NumDigitos}|{If(Mantenimiento, "1", "0")}|{If(TiempoMaximo, "1", "0")}|{If(CerrarTareas, "1", "0")}|{If(LimitToList, "1", "0")}</Ini>"
        End Function

        ''' <summary>
        ''' Text without a pipe leaves every property unchanged.
        ''' </summary>
        Public Sub FromSerialized(ByVal strSerialized As String)
            If Not String.IsNullOrWhiteSpace(strSerialized) Then
                strSerialized = AppBase.zGetXmlItem(strSerialized, "Ini")
                If strSerialized.Contains("|") Then
                    Dim aux As String() = strSerialized.Split("|"c)

                    ' All eight fields share one Try. The first failure stops the rest, keeps the
                    ' earlier assignments and is passed to MyUtilities.AddError.
                    Try
                        Me.Numero = aux(0)
                        Me.Descripcion = aux(1)
                        ' Only the exact text "1" gives True. "0", "true" or an empty field give
                        ' False without raising an error.
                        Me.Usar = aux(2) = "1"
                        Me.NumDigitos = aux(3)
                        Me.Mantenimiento = aux(4) = "1"
                        Me.TiempoMaximo = aux(5) = "1"
                        Me.CerrarTareas = aux(6) = "1"
                        Me.LimitToList = aux(7) = "1"
                    Catch ex As Exception
                        MyUtilities.AddError(ex)
                    End Try
                End If
            End If
        End Sub

        Public Overrides Function ToString() As String
            ' For example, Numero 2 and Descripcion "Tarea" give "2 - Tarea".
            Return $"{Numero} - {Descripcion}"
        End Function


#End Region


        ''' <summary>
        ''' Returns a new list of four fixed entries numbered 1 to 4. Only entry 4 has Mantenimiento
        ''' and LimitToList set to False.
        ''' </summary>
        Public Shared Function TEST() As List(Of Project_Ini)
            Return New List(Of Project_Ini) From {
            New Project_Ini() With {.Numero = 1, .Descripcion = "Proyecto", .Usar = True, .NumDigitos = 2, .Mantenimiento = True, .TiempoMaximo = False, .CerrarTareas = False, .LimitToList = True},
            New Project_Ini() With {.Numero = 2, .Descripcion = "Tarea", .Usar = True, .NumDigitos = 4, .Mantenimiento = True, .TiempoMaximo = False, .CerrarTareas = False, .LimitToList = True},
            New Project_Ini() With {.Numero = 3, .Descripcion = "Fase", .Usar = True, .NumDigitos = 2, .Mantenimiento = True, .TiempoMaximo = False, .CerrarTareas = False, .LimitToList = True},
            New Project_Ini() With {.Numero = 4, .Descripcion = "Indicador", .Usar = True, .NumDigitos = 2, .Mantenimiento = False, .TiempoMaximo = False, .CerrarTareas = False, .LimitToList = False}
        }
        End Function


    End Class
End Namespace
