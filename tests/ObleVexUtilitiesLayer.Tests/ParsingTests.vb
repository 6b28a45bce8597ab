Imports System.Net
Imports System.Net.Sockets
Imports ObleVex.UtilitiesLayer.Code
Imports ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile
Imports ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS
Imports ObleVex.UtilitiesLayer.Structures
Imports Xunit

Public Class ParsingTests
    <Fact>
    Public Sub ZGetXmlItemTakesFirstTagContentOrEmpty()
        ' The content of the first matching tag is returned with its pipes intact. A missing or
        ' misplaced closing tag, or different letter case, gives an empty string.
        Assert.Equal("5|a", AppBase.zGetXmlItem("x<a>5|a</a><a>6</a>", "a"))
        Assert.Equal("", AppBase.zGetXmlItem("<a>5|a", "a"))
        Assert.Equal("", AppBase.zGetXmlItem("</a>5<a>", "a"))
        Assert.Equal("", AppBase.zGetXmlItem("<A>5</A>", "a"))
    End Sub

    Private Shared Function Muestra() As Solicitud
        ' Fills nearly every field so a serialized round trip exercises them all, with
        ' ApplyDateEnd left Nothing to cover a missing date.
        Return New Solicitud With {.IdParent = "", .NextSupervisor = ",7,", .PorRevisar = True, .RespuestaBySupervisor = 3,
            .Count = 2, .Vista = 1, .Estado = Solicitud.Estado_Solicitud.PendienteDoc, .SupervisorName = "Sup", .LastRevisionBySupervisor = 4,
            .ByHours = True, .GetApplyDate = "04/12/2024 - 05/12/2024", .Pendientes = 1, .Mensaje = "Vacaciones",
            .ApplyDateStart = New Date(2024, 12, 4, 8, 30, 0), .EmpresaName = "Demo", .TipoDesc = "Vacaciones", .Tipo = 1,
            .Fecha = New Date(2024, 11, 2, 17, 2, 0), .Nombre = "ANA", .Productor = "12", .Empresa = 1, .Id = 32,
            .ApplyDateEnd = Nothing, .ExisteDocumento = True, .RequiereDoc = True}
    End Function

    <Fact>
    Public Sub SolicitudSerializedParsesBackToSameValues()
        Dim origen = Muestra()
        Dim leida As New Solicitud
        Dim err As String = ""
        Assert.True(leida.FromSerialized(origen.ToSerializedString(), err), err)
        ' Re-serializing to the identical string shows every field survived parsing; err serves
        ' only as the assertion message.
        Assert.Equal(origen.ToSerializedString(), leida.ToSerializedString())
        Assert.Equal(Solicitud.Estado_Solicitud.PendienteDoc, leida.Estado)
        Assert.Equal(New Date(2024, 12, 4, 8, 30, 0), leida.ApplyDateStart.Value)
        Assert.Null(leida.ApplyDateEnd)
        Assert.True(leida.RequiereDoc)
        ' A three-field record is rejected with False.
        Assert.False(New Solicitud().FromSerialized("<Solicitud>1|2|x</Solicitud>", err))
    End Sub

    ''' <summary>
    ''' Answers the next request on a local port with an AppResult holding the compressed payload,
    ''' and points the library's REST connection at it.
    ''' </summary>
    Private Shared Function ServidorQueResponde(payload As String) As IxtaTec
        ' Port 0 lets the system pick a free port, which is read and released so HttpListener can
        ' bind to it.
        Dim tcp As New TcpListener(IPAddress.Loopback, 0)
        tcp.Start()
        Dim puerto = CType(tcp.LocalEndpoint, IPEndPoint).Port
        tcp.Stop()
        Dim http As New HttpListener()
        http.Prefixes.Add($"http://127.0.0.1:{puerto}/")
        http.Start()
        ' Serves exactly one request and then stops, so each helper call answers a single web
        ' service call.
        Task.Run(Sub()
                     Dim ctx = http.GetContext()
                     ' Builds the AppResult JSON by hand with the compressed payload in
                     ' ResultString; braces and quotes are doubled for the interpolated string.
                     Dim cuerpo = Text.Encoding.UTF8.GetBytes($"{{""IsError"":false,""ErrNotLoggedIn"":false,""ErrId"":0,""ResultString"":""{CompressionUtilities.ZipCompress_NoBase64(payload)}""}}")
                     ctx.Response.ContentType = "application/json"
                     ctx.Response.OutputStream.Write(cuerpo, 0, cuerpo.Length)
                     ctx.Response.Close()
                     http.Stop()
                 End Sub)
        AppBase.TipoCnn = 1
        Dim ws As New IxtaTec()
        ws.ConectarAPI($"http://127.0.0.1:{puerto}")
        Return ws
    End Function

    <Fact>
    Public Async Function ListReplyReadsRecordsAndConfig() As Task
        ' Reset first so the assertion proves that the Config record set it.
        AppBase.SOL_WEB_SOLICITUD_EDITEXPIRED = False
        ' Records are split on '#': one Solicitud, a chunk that fails to parse and is skipped, and
        ' a Config record whose leading 1 turns on SOL_WEB_SOLICITUD_EDITEXPIRED.
        Dim ws = ServidorQueResponde(Muestra().ToSerializedString() & "#sin separador#<Config>1|</Config>#")
        Dim lista = Await ws.Notes_GetFromTrabajador(1, "12", Date.Today)
        Assert.Single(lista)
        Assert.Equal(32, lista(0).Id)
        Assert.True(AppBase.SOL_WEB_SOLICITUD_EDITEXPIRED)
    End Function

    <Fact>
    Public Async Function ListReplyWithoutHashIsEmpty() As Task
        ' With no '#' in the reply, the list stays empty even though the record itself is valid.
        Dim ws = ServidorQueResponde(Muestra().ToSerializedString())
        Assert.Empty(Await ws.Notes_GetFromTrabajador(1, "12", Date.Today))
    End Function
End Class
