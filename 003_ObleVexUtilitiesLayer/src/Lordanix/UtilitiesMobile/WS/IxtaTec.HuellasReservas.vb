' Wraps the web-service calls for fingerprint capture and for bookings of resources, in the
' class's calling style. Each method fills an AppArguments, awaits CallFunction with one function
' code, and reads the AppResult. The fingerprint pair sends a compressed pipe-joined request, then
' reads back a compressed pipe-joined status. The booking methods decompress a '#'-separated list
' of serialized records, pick each record's type by a tag marker, fill it through FromSerialized,
' and turn failures into WebserviceException while letting NotLoggedException pass through
' unwrapped.
Imports ObleVex.UtilitiesLayer.Structures
Imports System.Runtime.InteropServices
Imports System.Text
Imports ObleVex.UtilitiesLayer.Structures.Reservas

Namespace Lordanix.UtilitiesMobile.WS
Partial Public Class IxtaTec
    Implements IDisposable

#Region "HUELLA LECTOR"
    ''' <summary>
    ''' Asks the server to start a fingerprint capture and reports only whether the call succeeded;
    ''' the server's reply content is not read.
    ''' </summary>
    Public Async Function HuellaCapturar(Empresa As Integer, Trabajador As String, TerminalId As Integer, TipoLector As Integer, UserTerminal As Long, NumHuella As Integer) As Task(Of Boolean)
        'DES: Manda una huella al srv

        Dim mString As String = String.Empty
        Dim sB As New StringBuilder

        '1. Cargar los argumentos
        Dim args As New AppArguments With {.Empresa = Empresa, .Trabajador = Trabajador}
        ReDim args.Datos(0)

        ' The four values travel as one pipe-joined string, e.g. TerminalId 5, TipoLector 2,
        ' UserTerminal 1001, NumHuella 3 gives "5|2|1001|3", which is then compressed into the
        ' only data item.
        sB.Append($"{TerminalId}|{TipoLector}|{UserTerminal}|{NumHuella}")
        args.Datos(0) = CompressionUtilities.ZipCompress_NoBase64(sB.ToString)

        Dim oResultApp As AppResult = Await CallFunction(args, _EnumAppFunctions.F026_HuellaCapturar, False)
        ' Any transport or server error shows up only as False here; no exception is raised by
        ' this method for an error result.
        Return Not oResultApp.IsError
    End Function

    ''' <summary>
    ''' Reads the progress of a capture started by HuellaCapturar and always returns a status
    ''' object, even when the call failed, so callers inspect isError rather than catch.
    ''' </summary>
    Public Async Function HuellaStatus(UserTerminal As Long) As Task(Of wsCaptureHuellaStatus)
        'DES: Recibir las huellas
        Dim mString As String = String.Empty
        Dim sB As New StringBuilder

        '1. Cargar los argumentos
        Dim args As New AppArguments With {.Empresa = UserTerminal}

        ' The terminal user id is sent in the Empresa field, since no other argument is filled for
        ' this call.
        Dim oResultApp As AppResult = Await CallFunction(args, _EnumAppFunctions.F027_HuellaStatus, False)
        Dim oReturn As New wsCaptureHuellaStatus
        oReturn.isError = oResultApp.IsError

        ' An empty reply forces isError to True even if the call itself reported success, so a
        ' missing status is never read as a valid one.
        If String.IsNullOrWhiteSpace(oResultApp.ResultString) Then
            oReturn.isError = True
            oReturn.Mensaje = "Respuesta nula del servidor"
        Else
            ' The reply is expected to hold at least four pipe-separated fields (step, info flag,
            ' message, finished flag); a shorter reply raises an index error that is not caught
            ' here.
            Dim sD() As String = CompressionUtilities.ZipDeCompress_NoBase64(oResultApp.ResultString).Split("|")

            oReturn.UserId = UserTerminal
            oReturn.iPaso = sD(0)
            ' Only the exact text "1" counts as true for the info flag and, below, for the
            ' finished flag; any other value reads as false.
            oReturn.isInfo = sD(1) = "1"
            oReturn.Mensaje = sD(2)
            oReturn.Finalizado = sD(3) = "1"
        End If

        ' 3. Devolver
        Return oReturn
    End Function

#End Region

#Region "RESERVAS VACACIONES"
    ''' <summary>
    ''' Fetches groups, types, zones, resources, capacities and bookings in one call and sorts each
    ''' record into its own list by tag, splitting bookings into upcoming and past.
    ''' </summary>
    Public Async Function Reservas_GetReservasInfoAll(Empresa As Integer, TrabajadorId As String, ReservasGroupId As Integer) As Task(Of Reservas_GetReservasResul)

        'DES: Devuelve la lista de reservas del usuario
        '     Solo se incluirán los datos de reservas y las reservasrecurso de los trabajadores de reservasgroup llamado vacaciones, y
        '     las recursosgrupos de las zonas a las que pertenezco.

        '1. Iniciamos las variables
        Dim mReturn As New Reservas_GetReservasResul With {
            .oLista_RecursoGruposs = New ObjectModel.ObservableCollection(Of RecursoGrupo),
            .oLista_RecursosTipos = New ObjectModel.ObservableCollection(Of Recurso_Tipo),
            .oLista_RecursosZonas = New ObjectModel.ObservableCollection(Of Recurso_Zona),
            .oLista_Recursos = New ObjectModel.ObservableCollection(Of Recurso),
            .oLista_Aforos = New ObjectModel.ObservableCollection(Of Recurso_TipoPlazaAforo),
            .oLista_ReservasProx = New ObjectModel.ObservableCollection(Of Reserva),
            .oLista_ReservasHistorico = New ObjectModel.ObservableCollection(Of Reserva)
        }
        Dim strDatos As String = String.Empty
        Dim oElement As String()

        Try

            '2.-Llamar a la funcion web
            '3. Cargar los argumentos
            Dim args As New AppArguments With {.Empresa = Empresa, .Trabajador = TrabajadorId}
            ' The query window spans 60 days before and after the current moment, e.g. a call at
            ' noon on day 100 asks for day 40 to day 160, both at noon.
            args.FechaIni = Date.Now.AddDays(-60)
            args.FechaFin = Date.Now.AddDays(+60)


            '3.1-rellenar el data: grupo
            ReDim args.Datos(0)
            args.Datos(0) = ReservasGroupId

            '2. LLamar a la funcion de la API
            Dim oResultApp As AppResult = Await CallFunction(args, _EnumAppFunctions.F030_ReservasGetAll, False)
            ' This throw sits inside the Try, so the generic Catch at the end catches it and wraps
            ' it again, so callers receive a WebserviceException whose inner exception is this one
            ' carrying the AppResult.
            If oResultApp.IsError Then
                'Error string already decoded by API 
                Throw New WebserviceException(oResultApp.ResultString, NameOf(Reservas_GetReservasInfoAll), oResultApp)
            Else

                ' 3. Devolver
                strDatos = oResultApp.ResultString

                If Not String.IsNullOrWhiteSpace(strDatos) Then
                    ' If decompression fails, the error is passed on to the caller.
                    Try
                        strDatos = CompressionUtilities.ZipDeCompress_NoBase64(strDatos)

                        ' Records are only parsed when the text contains '#'; a reply with a
                        ' single record and no separator yields empty lists.
                        If Not String.IsNullOrWhiteSpace(strDatos) AndAlso strDatos.Contains("#") Then
                            oElement = strDatos.Split("#")
                            For Each sEleme As String In oElement
                                ' Pieces without a '|' (such as an empty piece after a trailing
                                ' '#') are skipped before any tag test.
                                If sEleme.Contains("|") Then
                                    Try
                                        ' The first tag that matches decides the type; the closing
                                        ' '>' keeps "<Recurso>" from matching "<Recurso_Tipo>",
                                        ' "<Recurso_Zona>" or "<RecursoGrupo>", so the branch
                                        ' order does not hide any type.
                                        If sEleme.Contains("<RecursoGrupo>") Then
                                            Dim aux As New RecursoGrupo
                                            aux.FromSerialized(sEleme)
                                            mReturn.oLista_RecursoGruposs.Add(aux)
                                        ElseIf sEleme.Contains("<Recurso_Tipo>") Then
                                            Dim aux As New Recurso_Tipo
                                            aux.FromSerialized(sEleme)
                                            mReturn.oLista_RecursosTipos.Add(aux)
                                        ElseIf sEleme.Contains("<Recurso_Zona>") Then
                                            Dim aux As New Recurso_Zona
                                            aux.FromSerialized(sEleme)
                                            mReturn.oLista_RecursosZonas.Add(aux)
                                        ElseIf sEleme.Contains("<Recurso>") Then
                                            Dim aux As New Recurso
                                            aux.FromSerialized(sEleme)
                                            mReturn.oLista_Recursos.Add(aux)
                                        ElseIf sEleme.Contains("<Recurso_TipoPlazaAforo>") Then
                                            Dim aux As New Recurso_TipoPlazaAforo
                                            aux.FromSerialized(sEleme)
                                            mReturn.oLista_Aforos.Add(aux)
                                        ElseIf sEleme.Contains("<Reserva>") Then
                                            Dim aux As New Reserva
                                            aux.FromSerialized(sEleme)
                                            ' Only the date part is compared, so a booking
                                            ' starting earlier today still counts as upcoming,
                                            ' while one from yesterday goes to the history list.
                                            If aux.FechaHoraIni.Date >= Date.Now.Date Then
                                                mReturn.oLista_ReservasProx.Add(aux)
                                            Else
                                                mReturn.oLista_ReservasHistorico.Add(aux)
                                            End If
                                        End If
                                    Catch ex As Exception
                                        ' A record that fails to parse is dropped and the loop
                                        ' goes on, so one bad record does not lose the rest of the
                                        ' reply.
                                        Dim mErr As String = "Err 03: " & ex.Message
                                    End Try
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        Dim mErr As String = "Err 02: " & ex.Message
                        ' Decompression or split failures are rethrown to the outer handler, which
                        ' wraps them in a WebserviceException.
                        Throw
                    End Try
                End If
            End If
        Catch ex1 As NotLoggedException
            Throw ex1
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, NameOf(Reservas_GetReservasInfoAll), Nothing)
        End Try
        ' On success with an empty reply every list is returned empty, never Nothing.
        Return mReturn
    End Function

    ''' <summary>
    ''' Returns only the resource groups; no group id or other data item is sent, and records of any
    ''' other tag in the reply are ignored.
    ''' </summary>
    Public Async Function Reservas_GetRecursoGrupos() As Task(Of ObjectModel.ObservableCollection(Of RecursoGrupo))

        'DES: Devuelve la lista de recursos grupos a las que se tiene acceso

        '1. Iniciamos las variables
        Dim mReturn As New ObjectModel.ObservableCollection(Of RecursoGrupo)
        Dim strDatos As String = String.Empty
        Dim oElement As String()

        Try

            '2.-Llamar a la funcion web
            '3. Cargar los argumentos
            Dim args As New AppArguments

            '5. LLamar a la funcion de la API
            Dim oResultApp As AppResult = Await CallFunction(args, _EnumAppFunctions.F031_ReservasZonas, False)
            ' As in Reservas_GetReservasInfoAll, this error is caught by the generic Catch below
            ' and wrapped once more before it reaches the caller.
            If oResultApp.IsError Then
                'Error string already decoded by API 
                Throw New WebserviceException(oResultApp.ResultString, NameOf(Reservas_GetRecursoGrupos), oResultApp)
            Else

                ' 6. Devolver
                strDatos = oResultApp.ResultString

                If Not String.IsNullOrWhiteSpace(strDatos) Then
                    Try
                        strDatos = CompressionUtilities.ZipDeCompress_NoBase64(strDatos)

                        ' A reply without '#' produces an empty collection rather than an error.
                        If Not String.IsNullOrWhiteSpace(strDatos) AndAlso strDatos.Contains("#") Then
                            oElement = strDatos.Split("#")
                            For Each sEleme As String In oElement
                                If sEleme.Contains("|") Then
                                    Try
                                        If sEleme.Contains("<RecursoGrupo>") Then
                                            Dim aux As New RecursoGrupo
                                            aux.FromSerialized(sEleme)
                                            mReturn.Add(aux)
                                        End If
                                    Catch ex As Exception
                                        ' A group record that fails to parse is skipped so the
                                        ' remaining groups are still returned.
                                        Dim mErr As String = "Err 03: " & ex.Message
                                    End Try
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        Dim mErr As String = "Err 02: " & ex.Message
                        Throw
                    End Try
                End If
            End If
        Catch ex1 As NotLoggedException
            ' Kept apart from the generic Catch so a lost session is not hidden inside a
            ' WebserviceException.
            Throw ex1
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, NameOf(Reservas_GetRecursoGrupos), Nothing)
        End Try
        Return mReturn
    End Function
#End Region

#Region "RESERVAS ZONAS"
    ''' <summary>
    ''' Returns the zones for one booking group; the group id is the only data item sent, and only
    ''' records tagged "&lt;Recurso_Zona&gt;" are kept.
    ''' </summary>
    Public Async Function Reservas_GetRecursoZonas(ReservasGroupId As Integer) As Task(Of ObjectModel.ObservableCollection(Of Recurso_Zona))

        'DES: Devuelve la lista de recurso_zona a las que se tiene acceso

        '1. Iniciamos las variables
        Dim mReturn As New ObjectModel.ObservableCollection(Of Recurso_Zona)
        Dim strDatos As String = String.Empty
        Dim oElement As String()

        Try

            '2.-Llamar a la funcion web
            '3. Cargar los argumentos
            Dim args As New AppArguments
            ReDim args.Datos(0)
            ' The group id is sent as the first and only data item, matching how
            ' Reservas_GetReservasInfoAll passes it.
            args.Datos(0) = ReservasGroupId

            '5. LLamar a la funcion de la API
            Dim oResultApp As AppResult = Await CallFunction(args, _EnumAppFunctions.F031_ReservasZonas, False)
            ' Being inside the Try, this exception is rewrapped by the generic Catch at the end,
            ' with the original kept as the inner exception.
            If oResultApp.IsError Then
                'Error string already decoded by API 
                Throw New WebserviceException(oResultApp.ResultString, NameOf(Reservas_GetRecursoZonas), oResultApp)
            Else

                ' 6. Devolver
                strDatos = oResultApp.ResultString

                If Not String.IsNullOrWhiteSpace(strDatos) Then
                    Try
                        strDatos = CompressionUtilities.ZipDeCompress_NoBase64(strDatos)

                        ' Without a '#' in the decompressed text nothing is parsed and an empty
                        ' collection comes back.
                        If Not String.IsNullOrWhiteSpace(strDatos) AndAlso strDatos.Contains("#") Then
                            oElement = strDatos.Split("#")
                            For Each sEleme As String In oElement
                                If sEleme.Contains("|") Then
                                    Try
                                        If sEleme.Contains("<Recurso_Zona>") Then
                                            Dim aux As New Recurso_Zona
                                            aux.FromSerialized(sEleme)
                                            mReturn.Add(aux)
                                        End If
                                    Catch ex As Exception
                                        ' Bad zone records are dropped one by one without stopping
                                        ' the loop.
                                        Dim mErr As String = "Err 03: " & ex.Message
                                    End Try
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        Dim mErr As String = "Err 02: " & ex.Message
                        ' Rethrown so the outer handler turns it into a WebserviceException naming
                        ' this method.
                        Throw
                    End Try
                End If
            End If
        Catch ex1 As NotLoggedException
            Throw ex1
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, NameOf(Reservas_GetRecursoZonas), Nothing)
        End Try
        ' An empty or record-free reply returns an empty collection, never Nothing.
        Return mReturn
    End Function
#End Region

End Class
End Namespace
