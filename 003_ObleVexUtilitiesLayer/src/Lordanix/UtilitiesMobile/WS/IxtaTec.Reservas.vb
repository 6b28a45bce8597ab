' Four of the methods load reservation catalog data from the server through CallFunction, and
' AddReserva submits a new reservation. The four loaders share one pattern: build AppArguments,
' call a numbered remote function, throw WebserviceException when the result reports an error,
' then decompress ResultString with ZipDeCompress_NoBase64. They then split the text on "#" and
' turn each row that contains "|" and the expected type tag into an object via FromSerialized.
' AddReserva works the other way, compressing the serialized reservation. On success it stores the
' returned server time in the shared AppBase.ServerDateTime.
Imports System.Collections.ObjectModel
Imports System.Text

Imports ObleVex.UtilitiesLayer.Code
Imports ObleVex.UtilitiesLayer.Structures

Namespace Lordanix.UtilitiesMobile.WS
    Partial Public Class IxtaTec
        Implements IDisposable

        ''' <summary>
        ''' Returns the resource types of one reservation group. The collection comes back empty,
        ''' not Nothing, when the server sends blank text, text without "#", or text that fails to
        ''' decompress.
        ''' </summary>
        Public Async Function Reservas_GetRecursoTipo(ReservasGroupId As Integer) As Task(Of ObservableCollection(Of Reservas.Recurso_Tipo))

            Dim oRecord As New ObservableCollection(Of Reservas.Recurso_Tipo)
            Dim serverMsg As String = String.Empty

            Try


                Dim NewArgument As New AppArguments()
                ' Only the group id is sent here; Empresa and Trabajador are left at their
                ' defaults.
                NewArgument.Datos = {ReservasGroupId}

                Dim oResult As AppResult = Await Me.CallFunction(NewArgument, _EnumAppFunctions.F031_ReservasZonas, False)

                ' This throw sits inside the outer Try, so it reaches the general Catch below and
                ' is wrapped again in a WebserviceException with the same message, unless
                ' WebserviceException is itself a NotLoggedException.
                If oResult.IsError Then Throw New WebserviceException(oResult.ResultString, "Reservas_GetRecursoTipo", oResult)

                Dim result = oResult.ResultString
                If Not String.IsNullOrWhiteSpace(result) Then

                    Try

                        ' A decompression failure is caught by the "Err 02" handler, and the
                        ' method then returns the empty collection instead of throwing.
                        result = CompressionUtilities.ZipDeCompress_NoBase64(result)

                        If Not String.IsNullOrWhiteSpace(result) Then

                            ' A payload holding a single record with no "#" anywhere yields no
                            ' items. For example, "<Recurso_Tipo>|a|b" alone returns an empty
                            ' collection.
                            If result.Contains("#") Then

                                Dim rows = result.Split("#")
                                For Each row In rows

                                    ' Empty segments, such as the one after a trailing "#",
                                    ' contain no "|" and are skipped here.
                                    If row.Contains("|") Then

                                        Try

                                            ' The tag filter drops rows of other record types that
                                            ' may appear in the same payload.
                                            If row.Contains("<Recurso_Tipo>") Then

                                                Dim Recurso_Tipo As Reservas.Recurso_Tipo = New Reservas.Recurso_Tipo
                                                ' If FromSerialized throws, only this row is lost.
                                                ' The "Err 03" handler swallows the error and the
                                                ' loop moves to the next row.
                                                Recurso_Tipo.FromSerialized(row)
                                                oRecord.Add(Recurso_Tipo)

                                            End If

                                        Catch ex As Exception
                                            ' The message is built into a local that is never
                                            ' used, so the failure leaves no trace in the result.
                                            Dim t = "Err 03: " & ex.Message
                                        End Try

                                    End If

                                Next

                            End If
                        End If

                    Catch ex As Exception
                        Dim t = "Err 02: " & ex.Message
                    End Try

                End If
            Catch ex As NotLoggedException
                ' NotLoggedException is caught before the general handler so that it leaves the
                ' method as itself rather than wrapped in a WebserviceException.
                Throw ex
            Catch ex As Exception
                Throw New WebserviceException(ex.Message, ex, "Reservas_GetRecursoTipo")
            End Try

            Return oRecord

        End Function

        ''' <summary>
        ''' Returns the resources of a group filtered by zone and type, as a List rather than an
        ''' ObservableCollection.
        ''' </summary>
        Public Async Function Reservas_GetRecursos(Empresa As Integer, ReservasGroupId As Integer,
                                                   Zona As Integer, Tipo As Integer) As Task(Of List(Of Reservas.Recurso))

            Dim oRecord As New List(Of Reservas.Recurso)
            Dim serverMsg As String = String.Empty

            Try

                Dim NewArgument As New AppArguments()
                NewArgument.Empresa = Empresa
                ' The three filters travel packed in one Datos string. For example, group 5, zone
                ' 2 and type 7 become "5|2|7".
                NewArgument.Datos = {String.Format("{0}|{1}|{2}", ReservasGroupId, Zona, Tipo)}

                Dim oResult As AppResult = Await Me.CallFunction(NewArgument, _EnumAppFunctions.F036_GetRecursos, False)

                ' Exceptions from this method carry the label "Reservas_GetReservasInfoAll", which
                ' is the name to search for in error output.
                If oResult.IsError Then Throw New WebserviceException(oResult.ResultString, "Reservas_GetReservasInfoAll", oResult)

                Dim result = oResult.ResultString
                If Not String.IsNullOrWhiteSpace(result) Then

                    Try
                        result = CompressionUtilities.ZipDeCompress_NoBase64(result)
                        ' This single condition does the same job as the nested blank and "#"
                        ' checks in the other loaders.
                        If Not String.IsNullOrWhiteSpace(result) AndAlso result.Contains("#") Then

                            For Each row In result.Split("#")

                                If row.Contains("|") Then

                                    Try
                                        ' Rows tagged "<Recurso_Tipo>" do not match, because
                                        ' "<Recurso" is followed by "_" there, not ">".
                                        If row.Contains("<Recurso>") Then

                                            Dim RE = New Reservas.Recurso
                                            RE.FromSerialized(row)

                                            oRecord.Add(RE)

                                        End If
                                    Catch ex As Exception
                                        Dim t = "Err 03: " & ex.Message
                                    End Try

                                End If

                            Next

                        End If
                    Catch ex As Exception
                        Dim t = "Err 02: " & ex.Message
                    End Try

                End If

            Catch ex As NotLoggedException
                Throw ex
            Catch ex As Exception
                Throw New WebserviceException(ex.Message, ex, "Reservas_GetReservasInfoAll")
            End Try

            Return oRecord

        End Function

        ''' <summary>
        ''' Returns capacity records for a reservation group, using the same parsing path as
        ''' Reservas_GetRecursoTipo but with function F035 and the "&lt;Recurso_TipoPlazaAforo&gt;"
        ''' tag.
        ''' </summary>
        Public Async Function Reservas_GetRecursoAforos(ReservasGroupId As Integer) As Task(Of ObservableCollection(Of Reservas.Recurso_TipoPlazaAforo))

            Dim oRecord As New ObservableCollection(Of Reservas.Recurso_TipoPlazaAforo)
            Dim serverMsg As String = String.Empty

            Try

                Dim NewArgument As New AppArguments()
                NewArgument.Datos = {ReservasGroupId}

                Dim oResult As AppResult = Await Me.CallFunction(NewArgument, _EnumAppFunctions.F035_ReservasAforos, False)

                ' Error results are labelled "Reservas_GetRecursoTipo" here, while the outer
                ' wrapper below uses "Reservas_GetRecursoAforos".
                If oResult.IsError Then Throw New WebserviceException(oResult.ResultString, "Reservas_GetRecursoTipo", oResult)

                Dim result = oResult.ResultString
                If Not String.IsNullOrWhiteSpace(result) Then

                    Try

                        result = CompressionUtilities.ZipDeCompress_NoBase64(result)

                        If Not String.IsNullOrWhiteSpace(result) Then

                            If result.Contains("#") Then

                                Dim rows = result.Split("#")
                                For Each row In rows

                                    If row.Contains("|") Then

                                        Try

                                            If row.Contains("<Recurso_TipoPlazaAforo>") Then

                                                Dim Recurso_TipoPlazaAforo As Reservas.Recurso_TipoPlazaAforo = New Reservas.Recurso_TipoPlazaAforo
                                                Recurso_TipoPlazaAforo.FromSerialized(row)
                                                oRecord.Add(Recurso_TipoPlazaAforo)

                                            End If

                                        Catch ex As Exception
                                            Dim t = "Err 03: " & ex.Message
                                        End Try

                                    End If

                                Next

                            End If
                        End If

                    Catch ex As Exception
                        Dim t = "Err 02: " & ex.Message
                    End Try

                End If
            Catch ex As NotLoggedException
                Throw ex
            Catch ex As Exception
                Throw New WebserviceException(ex.Message, ex, "Reservas_GetRecursoAforos")
            End Try

            Return oRecord

        End Function

        ''' <summary>
        ''' There is no Try around the call, so any exception from CallFunction, including
        ''' NotLoggedException, reaches the caller unwrapped.
        ''' </summary>
        Public Async Function AddReserva(oReser As Reservas.Reserva) As Task(Of KeyValuePair(Of Boolean, Date))

            Dim sb As New Text.StringBuilder()
            sb.Append(oReser.ToSerialized)

            Dim NewArgument As New AppArguments() With {.Empresa = oReser.EmpresaId, .Trabajador = oReser.TrabajadorId}
            ' The reservation is compressed with ZipCompress_NoBase64, the counterpart of the
            ' decompression the loaders apply to server replies.
            NewArgument.Datos = {CompressionUtilities.ZipCompress_NoBase64(sb.ToString)}

            Dim oResult As AppResult = Await Me.CallFunction(NewArgument, _EnumAppFunctions.F033_AddReserva, False)

            If oResult.IsError Then Throw New WebserviceException(oResult.ResultString, "AddReserva", oResult)

            ' The server must return its current time as a DateTime in ResultObject. Without it,
            ' the call fails even though the message states that the reservation was saved.
            If oResult.ResultObject Is Nothing OrElse Not (TypeOf oResult.ResultObject Is DateTime) Then
                Throw New WebserviceException("Reserva guardada correctamente. Error al obtener la fecha del servidor.", "AddReserva", oResult)
            Else
                Try
                    ' Other code that reads AppBase.ServerDateTime sees this value, and the return
                    ' value below reads it back from there.
                    AppBase.ServerDateTime = CType(oResult.ResultObject, DateTime)
                    ' The Boolean is always True at this point, because an error result has
                    ' already thrown above.
                    Return New KeyValuePair(Of Boolean, DateTime)(Not oResult.IsError, AppBase.ServerDateTime)
                Catch ex As Exception
                    Throw New WebserviceException("Error al obtener la FH del servidor: " & ex.Message, "AddReserva", oResult)
                End Try
            End If

        End Function

        ''' <summary>
        ''' Returns the resource groups for a company and worker. No Datos are sent; the filter goes
        ''' in Empresa and Trabajador.
        ''' </summary>
        Public Async Function Reservas_GetRecursoGrupos(Empresa As Integer, Trabajador As String) As Task(Of ObservableCollection(Of Reservas.RecursoGrupo))

            Dim oRecord As New ObservableCollection(Of Reservas.RecursoGrupo)
            Dim serverMsg As String = String.Empty

            Try

                Dim NewArgument As New AppArguments()
                NewArgument.Empresa = Empresa
                NewArgument.Trabajador = Trabajador

                Dim oResult As AppResult = Await Me.CallFunction(NewArgument, _EnumAppFunctions.F034_GetGruposRecurso, False)

                ' Like the other loaders, this exception is caught and rewrapped by the outer
                ' general handler.
                If oResult.IsError Then Throw New WebserviceException(oResult.ResultString, "Reservas_GetRecursoGrupos", oResult)

                Dim result = oResult.ResultString
                If Not String.IsNullOrWhiteSpace(result) Then

                    Try

                        result = CompressionUtilities.ZipDeCompress_NoBase64(result)

                        If Not String.IsNullOrWhiteSpace(result) Then

                            If result.Contains("#") Then

                                Dim rows = result.Split("#")
                                For Each row In rows

                                    If row.Contains("|") Then

                                        Try

                                            ' Only rows tagged "<RecursoGrupo>" are parsed; rows
                                            ' for any other type are ignored.
                                            If row.Contains("<RecursoGrupo>") Then

                                                Dim RecursoGrupo As Reservas.RecursoGrupo = New Reservas.RecursoGrupo
                                                RecursoGrupo.FromSerialized(row)
                                                oRecord.Add(RecursoGrupo)

                                            End If

                                        Catch ex As Exception
                                            Dim t = "Err 03: " & ex.Message
                                        End Try

                                    End If

                                Next

                            End If
                        End If

                    Catch ex As Exception
                        Dim t = "Err 02: " & ex.Message
                    End Try

                End If
            Catch ex As NotLoggedException
                Throw ex
            Catch ex As Exception
                Throw New WebserviceException(ex.Message, ex, "Reservas_GetRecursoGrupos")
            End Try

            ' The collection holds only the rows that parsed without error, in the order the
            ' server sent them.
            Return oRecord

        End Function

    End Class
End Namespace
