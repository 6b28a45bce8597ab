' Fetches a company's list of incident types from the web service and turns the compressed reply
' into Incidencia objects. GetIncidencias calls CallFunction, decompresses the result string,
' splits it into rows on "#", extracts each row's "incidencia" XML item and splits that on "|"
' into a code and a name. An optional filter on codes applies only when AppBase.FiltroIncidencias
' has entries. If no row carries code 0, a "Sin Incidencia" entry with code 0 is placed first.
Imports ObleVex.UtilitiesLayer.Code
Imports System.ServiceModel
Imports System.Threading.Tasks
Imports ObleVex.UtilitiesLayer.Structures

Namespace Lordanix.UtilitiesMobile.WS
Partial Public Class IxtaTec
    Implements IDisposable

#Region "Incidencias Functions"
    Public Async Function GetIncidencias(Empresa As Integer, Optional filtrar As Boolean = False) As Task(Of List(Of Incidencia))

        Dim Result As New List(Of Incidencia)
        Dim zInsertarNull As Boolean = False
        Try

            ' An empty or missing filter set turns filtering off, so every row is kept rather than
            ' none.
            If AppBase.FiltroIncidencias Is Nothing OrElse AppBase.FiltroIncidencias.Count = 0 Then
                filtrar = False
            End If

            Dim Param As New AppArguments
            Param.Empresa = Empresa

            Dim FunctionResult = Await CallFunction(Param, _EnumAppFunctions.F003_GetIncidencias, False)
            ' Unless this exception is a NotLoggedException, the general handler below catches it
            ' and the caller gets only the default entry.
            If FunctionResult.IsError Then Throw New WebserviceException(FunctionResult.ResultString, NameOf(GetIncidencias), FunctionResult)

            Dim Str As String = FunctionResult.ResultString
            If Not String.IsNullOrWhiteSpace(Str) Then
                Try

                    Str = CompressionUtilities.ZipDeCompress_NoBase64(Str)
                    If Not String.IsNullOrWhiteSpace(Str) Then
                        If Str.Contains("#") Then
                            Dim zRows = Str.Split("#"c)

                            For Each zR In zRows
                                If zR.Contains("|") Then
                                    Try

                                        zR = AppBase.zGetXmlItem(zR, "incidencia")
                                        If Not String.IsNullOrWhiteSpace(zR) Then
                                            ' If the extracted item is "5|Name", the row becomes
                                            ' code 5 with the name "Name". Any fields after the
                                            ' second are ignored.
                                            Dim vItems = zR.Split("|"c)

                                            If vItems.Length >= 2 Then
                                                ' CInt on a non-numeric code throws, and the inner
                                                ' catch drops just that row.
                                                If Not filtrar OrElse AppBase.FiltroIncidencias.Contains(CInt(vItems(0))) Then
                                                    Dim Item = New Incidencia() With {.Incidencia = CInt(vItems(0)), .Nombre = vItems(1)}

                                                    ' Once a row with code 0 is seen, the flag stays
                                                    ' True.
                                                    If Not zInsertarNull Then
                                                        zInsertarNull = (Item.Incidencia = 0)
                                                    End If

                                                    Result.Add(Item)
                                                End If
                                            End If
                                        End If
                                    Catch x As Exception
                                        Dim xx = "Err 03: " & x.Message
                                    End Try
                                End If
                            Next
                        End If
                    End If
                Catch x As Exception
                    Dim xx = "Err 02: " & x.Message

                End Try

            End If

        Catch ex As NotLoggedException
            ' Only NotLoggedException reaches the caller. Any other failure returns whatever rows
            ' were parsed before it.
            Throw ex

        Catch ex As Exception
            Dim x = "Err 01: " & ex.Message
        End Try

        If Not zInsertarNull Then
            Result.Insert(0, New Incidencia() With {.Incidencia = 0, .Nombre = "Sin Incidencia"})
        End If

        Return Result
    End Function
#End Region

End Class
End Namespace
