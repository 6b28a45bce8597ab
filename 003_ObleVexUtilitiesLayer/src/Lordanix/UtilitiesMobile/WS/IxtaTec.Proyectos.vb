' Reads project data from a remote service and sends task markings back to it. The three
' list-reading methods work the same way: they fill an AppArguments, await CallFunction with a
' function code and throw WebserviceException on an error result. They then decompress the result
' string with ZipDeCompress_NoBase64, split it on "#" into records and pick each record's type by
' a tag it contains. Failures in single records or in the whole payload are swallowed, so callers
' get partial or empty data instead of exceptions. UpdateMarcaje also writes the shared
' AppBase.ServerDateTime.
Imports System.Net.Http
Imports System.Text
Imports ObleVex.UtilitiesLayer.Code
Imports ObleVex.UtilitiesLayer.Code.CommonBase
Imports ObleVex.UtilitiesLayer.Structures
Imports SkiaSharp
Imports System.Threading.Tasks

Namespace Lordanix.UtilitiesMobile.WS
Partial Public Class IxtaTec
    Implements IDisposable


#Region "Documentos"

    ''' <summary>
    ''' Builds all three lists up front, so callers always get non-Nothing lists. An empty response,
    ''' one without "#", or one whose parsing fails leaves them empty or partly filled.
    ''' </summary>
    Async Function Project_GetIniInfoAll() As Task(Of Project_GetIniInfoResul)

        Dim oRet As New Project_GetIniInfoResul()
        oRet.oLista_PrjectIni = New List(Of Project_Ini)
        oRet.oLista_PrjectField = New List(Of Project_Field)
        oRet.oLista_PrjectIncid = New List(Of Incidencia)

        Dim sLog = String.Empty
        Try
            Dim oArgs As New AppArguments

            ' No arguments are set, so the function code alone selects what the service returns.
            Dim oCallResult = Await CallFunction(oArgs, _EnumAppFunctions.F090_GetProject_InfoAll, False)
            If oCallResult.IsError Then Throw New WebserviceException(oCallResult.ResultString, "Project_GetIniInfoAll", oCallResult)

            Dim sSerDatos = oCallResult.ResultString
            If Not String.IsNullOrWhiteSpace(sSerDatos) Then
                Try

                    sSerDatos = CompressionUtilities.ZipDeCompress_NoBase64(sSerDatos)
                    ' A payload with no "#" separator is ignored entirely, even if it holds one
                    ' valid record.
                    If Not String.IsNullOrWhiteSpace(sSerDatos) AndAlso sSerDatos.Contains("#") Then

                        For Each Item In sSerDatos.Split("#"c)
                            ' Pieces without a "|" are skipped, such as empty pieces left by a
                            ' leading, doubled or trailing "#".
                            If Item.Contains("|") Then
                                Try
                                    ' The tags are tested in this order. A piece containing more
                                    ' than one tag goes only to the first branch that matches.
                                    If Item.Contains("<Ini>") Then
                                        Dim oLine = New Project_Ini
                                        oLine.FromSerialized(Item)
                                        oRet.oLista_PrjectIni.Add(oLine)
                                    ElseIf Item.Contains("<Campo>") Then
                                        Dim oLine = New Project_Field
                                        oLine.FromSerialized(Item)
                                        oRet.oLista_PrjectField.Add(oLine)


                                    ElseIf Item.Contains("<Incidencia>") Then

                                        Dim olI = New Incidencia
                                        ' Incidences are parsed by hand from the element's inner
                                        ' text. For example, "7|Name" gives Incidencia 7 and
                                        ' Nombre "Name", and any fields after the second are
                                        ' ignored.
                                        Item = AppBase.zGetXmlItem(Item, "Incidencia")
                                        Dim oS = Item.Split("|"c)
                                        If oS.Length >= 2 Then
                                            ' CInt throws on a non-numeric first field. The
                                            ' per-item catch then drops only this incidence.
                                            olI.Incidencia = CInt(oS(0))
                                            olI.Nombre = oS(1)
                                            oRet.oLista_PrjectIncid.Add(olI)
                                        End If
                                    End If


                                Catch ex As Exception
                                    ' The message is built and discarded, and the loop continues
                                    ' with the next piece.
                                    Dim s = "Err 03: " & ex.Message
                                End Try
                            End If
                        Next
                    End If

                Catch ex As Exception
                    ' A decompression failure lands here and is dropped. The method still returns
                    ' whatever lists were filled before the failure.
                    Dim sTemp = "Err 02: " & ex.Message
                End Try
            End If
        Catch ex As NotLoggedException
            Throw ex
        Catch ex As Exception
            ' Wraps every other exception, including the WebserviceException thrown above for an
            ' error result.
            Throw New WebserviceException(ex.Message, ex, "Notes_GetPropuestas", Nothing)
        End Try

        Return oRet
    End Function

    ''' <summary>
    ''' Sends the worker, company and the integer value of Tipo in Datos(0). Returns Nothing rather
    ''' than an empty list when the response is blank, lacks "#" or fails to decompress.
    ''' </summary>
    Async Function Project_LastTareaInfo(Empresa As Integer, Trabajador As String, Tipo As GetLastTareaInfoTipoEnum) As Task(Of List(Of Project_Marcaje))
        Dim sLog = String.Empty
        Dim oRet As List(Of Project_Marcaje) = Nothing
        Try
            Dim oArgs As New AppArguments
            oArgs.Empresa = Empresa
            oArgs.Trabajador = Trabajador
            oArgs.Datos = New String(0) {}
            oArgs.Datos(0) = CInt(Tipo).ToString()

            Dim oCallResult = Await CallFunction(oArgs, _EnumAppFunctions.F093_GetProject_LastTareaInfo, False)
            If oCallResult.IsError Then Throw New WebserviceException(oCallResult.ResultString, "Project_LastTareaInfo", oCallResult)

            Dim sSerDatos = oCallResult.ResultString
            If Not String.IsNullOrWhiteSpace(sSerDatos) Then
                Try

                    sSerDatos = CompressionUtilities.ZipDeCompress_NoBase64(sSerDatos)
                    If Not String.IsNullOrWhiteSpace(sSerDatos) AndAlso sSerDatos.Contains("#") Then
                        ' The list exists only once a "#"-bearing payload has decompressed. An
                        ' empty list therefore means data arrived but held no MarcajeTarea
                        ' records, while Nothing means no usable data.
                        oRet = New List(Of Project_Marcaje)

                        For Each Item In sSerDatos.Split("#"c)
                            If Item.Contains("|") Then
                                Try
                                    Dim oMarcs As Project_Marcaje

                                    ' Pieces with any other tag are skipped without notice.
                                    If Item.Contains("<MarcajeTarea>") Then
                                        oMarcs = New Project_Marcaje
                                        oMarcs.FromSerialized(Item)

                                        oRet.Add(oMarcs)
                                    End If
                                Catch ex As Exception
                                    ' A piece that fails FromSerialized is dropped, and the
                                    ' remaining pieces are still read.
                                    Dim s = "Err 03: " & ex.Message
                                End Try
                            End If
                        Next
                    End If

                Catch ex As Exception
                    Dim sTemp = "Err 02: " & ex.Message
                End Try
            End If
        Catch ex As NotLoggedException
            Throw ex
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, "Notes_GetPropuestas", Nothing)
        End Try

        Return oRet
    End Function

    ''' <summary>
    ''' Parses the response exactly like Project_LastTareaInfo, but asks for markings between fIni
    ''' and fFin. When Tipo is omitted, Datos(0) is sent as an empty string instead of a number.
    ''' </summary>
    Async Function Project_GetTareas(Empresa As Integer, Trabajador As String, fIni As Date, fFin As Date, Optional Tipo As GetLastTareaInfoTipoEnum? = Nothing) As Task(Of List(Of Project_Marcaje))
        Dim sLog = String.Empty
        Dim oRet As List(Of Project_Marcaje) = Nothing
        Try
            Dim oArgs As New AppArguments
            oArgs.Empresa = Empresa
            oArgs.Trabajador = Trabajador
            oArgs.FechaIni = fIni
            oArgs.FechaFin = fFin
            oArgs.Datos = New String(0) {}
            ' If anything fails while filling Datos(0), it falls back to an empty string, so the
            ' call is still made.
            Try
                If Tipo.HasValue Then
                    oArgs.Datos(0) = CInt(Tipo.Value).ToString()
                Else
                    oArgs.Datos(0) = String.Empty
                End If
            Catch ex As Exception
                oArgs.Datos(0) = String.Empty
            End Try

            Dim oCallResult = Await CallFunction(oArgs, _EnumAppFunctions.F091_GetProject_Tareas, False)

            ' An error result is retried once with the same arguments. Only a second error raises
            ' an exception, and a successful first call skips the retry.
            If oCallResult.IsError Then
                oCallResult = Await CallFunction(oArgs, _EnumAppFunctions.F091_GetProject_Tareas, False)
                If oCallResult.IsError Then Throw New WebserviceException(oCallResult.ResultString, "Project_LastTareaInfo", oCallResult)
            End If

            Dim sSerDatos = oCallResult.ResultString
            If Not String.IsNullOrWhiteSpace(sSerDatos) Then
                Try

                    sSerDatos = CompressionUtilities.ZipDeCompress_NoBase64(sSerDatos)
                    If Not String.IsNullOrWhiteSpace(sSerDatos) AndAlso sSerDatos.Contains("#") Then
                        oRet = New List(Of Project_Marcaje)

                        For Each Item In sSerDatos.Split("#"c)
                            If Item.Contains("|") Then
                                Try
                                    Dim oMarcs As Project_Marcaje

                                    ' Only MarcajeTarea pieces become results, the same filter
                                    ' used for the last-task query.
                                    If Item.Contains("<MarcajeTarea>") Then
                                        oMarcs = New Project_Marcaje
                                        oMarcs.FromSerialized(Item)

                                        oRet.Add(oMarcs)
                                    End If
                                Catch ex As Exception
                                    Dim s = "Err 03: " & ex.Message
                                End Try
                            End If
                        Next
                    End If

                Catch ex As Exception
                    Dim sTemp = "Err 02: " & ex.Message
                End Try
            End If
        Catch ex As NotLoggedException
            Throw ex
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, "Notes_GetPropuestas", Nothing)
        End Try

        Return oRet
    End Function

    ''' <summary>
    ''' Sends Datos(0) as "0" when Tipo is UltimatareaCerrada and as "1" for any other value, with
    ''' Ids passed through unchanged in Datos(1). Returns True whenever no exception escapes,
    ''' because the response content is never checked.
    ''' </summary>
    Async Function Project_OpenCloseTarea(Empresa As Integer, Trabajador As String, Tipo As GetLastTareaInfoTipoEnum, Ids As String) As Task(Of Boolean)
        Dim sLog = String.Empty
        Try
            Dim oArgs As New AppArguments
            oArgs.Empresa = Empresa
            oArgs.Trabajador = Trabajador


            oArgs.Datos = New String(1) {}
            If Tipo = GetLastTareaInfoTipoEnum.UltimatareaCerrada Then
                oArgs.Datos(0) = "0"
            Else
                oArgs.Datos(0) = "1"
            End If

            oArgs.Datos(1) = Ids


            Dim oCallResult = Await CallFunction(oArgs, _EnumAppFunctions.F092_Project_OpenClose_project, False)
            If oCallResult.IsError Then Throw New WebserviceException(oCallResult.ResultString, "Project_LastTareaInfo", oCallResult)

            Dim sSerDatos = oCallResult.ResultString
            If Not String.IsNullOrWhiteSpace(sSerDatos) Then
                Try

                    ' The decompressed text is not used. A failure here is swallowed, so it cannot
                    ' make the method fail.
                    sSerDatos = CompressionUtilities.ZipDeCompress_NoBase64(sSerDatos)


                Catch ex As Exception
                    Dim sTemp = "Err 02: " & ex.Message
                End Try
            End If
        Catch ex As NotLoggedException
            Throw ex
        Catch ex As Exception
            ' A NotLoggedException is rethrown above unchanged, and every other failure is wrapped
            ' here.
            Throw New WebserviceException(ex.Message, ex, "Project_LastTareaInfo", Nothing)
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Serializes one marking, compresses it into Datos(0) and uploads it. The service must return
    ''' a Date. Otherwise this throws even though the error flag was clear. The pair's key is always
    ''' True, because error results have already thrown.
    ''' </summary>
    Async Function UpdateMarcaje(oMarc As Project_Marcaje) As Task(Of KeyValuePair(Of Boolean, DateTime))
        'Convertimos a texto el listado y lo comprimimos
        Dim sSerDatos As New StringBuilder
        sSerDatos.Append(oMarc.ToSerialized)

        'Hacemos la llamada al WS
        Dim oArgs As New AppArguments
        oArgs.Datos = New String(0) {}
        oArgs.Datos(0) = CompressionUtilities.ZipCompress_NoBase64(sSerDatos.ToString)

        Dim oCallResult = Await CallFunction(oArgs, _EnumAppFunctions.F005_UpdateMarcaje, False)
        If oCallResult.IsError Then Throw New WebserviceException(oCallResult.ResultString, "UpdateMarcaje", oCallResult)
        ' This check also covers a Nothing result, so the DirectCast below cannot fail.
        If oCallResult.ResultObject Is Nothing OrElse Not TypeOf (oCallResult.ResultObject) Is Date Then Throw New WebserviceException("Marcaje guardado correctamente. Error al obtener la fecha del servidor.", "UpdateMarcaje", oCallResult)
        ' Stores the server time in shared state before returning, so other code that reads
        ' AppBase.ServerDateTime sees the time of this save.
        AppBase.ServerDateTime = DirectCast(oCallResult.ResultObject, Date)

        Return New KeyValuePair(Of Boolean, Date)(Not oCallResult.IsError, AppBase.ServerDateTime)
    End Function
#End Region


End Class
End Namespace
