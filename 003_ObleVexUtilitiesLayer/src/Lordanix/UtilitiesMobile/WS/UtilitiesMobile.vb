' Wraps remote operations as async methods. Each method packs its inputs into an AppArguments,
' sends it through CallFunction with a numeric code from _EnumAppFunctions, and turns the returned
' AppResult into a typed value. Results the server flags with IsError, and any other exception,
' surface as WebserviceException, while NotLoggedException passes through unchanged. Several
' methods read gUsuario to append the current user's identifiers and supervisor flags to a
' pipe-delimited Trabajador string, so those methods depend on that user being set before the
' call.
Imports Lordanix.WebServiceConsumer
Imports System.ServiceModel
Imports System.IO
Imports ObleVex.UtilitiesLayer.Structures
Imports ObleVex.UtilitiesLayer.Code

Namespace Lordanix.UtilitiesMobile.WS

    Partial Public Class IxtaTec
        Implements IDisposable

#Region "Enumerados y constantes"

        Public Enum AforoValueTypes As Integer
            AforoMax = 1
            AforoActual = 2
        End Enum

        Public Delegate Sub DebugMessageEventHandler(msg As String)

        Public Enum FindTrabajadorTipoEnum As Integer
            NumUserTerminal = 1
            NIF = 2
            TarjetaOCode = 3
        End Enum

        Public Enum GetLastTareaInfoTipoEnum As Integer
            UltimatareaCerrada = 1
            UltimaTareaAbierta = 2
            TodasTareasAbiertas = 3
            TodasTareasAbiertasYCerradasUlt7dias = 4
        End Enum

        Public Delegate Sub GetSalasReturnedEventHandler(salas As String)

        Public Delegate Sub LoginCompleteEventHandler(res As IxtaTec.ResultadosLogin)

        Public Enum ResultadosLogin As Integer
            Correcto = 0
            UsuarioPassIncorrecto = 1
            Errores = 2
            FormatoNoReconocido = 3
            UsuarioPasswordNoDefinido = 4
            DispositivoIncorrecto = 5
            LicenciaIncorrecta = 6
        End Enum

        ''' <summary>
        ''' Every value after Sin_Validar is a distinct power of two, so each has its own bit and 0
        ''' means none is set; for example 1 + 4 = 5 still decodes to GPS and NFC.
        ''' </summary>
        Public Enum Ws_config_types As Integer
            Sin_Validar = 0
            GPS = 1
            CodigoQR_Barras = 2
            NFC = 4
        End Enum

        ''' <summary>
        ''' The integer value, not the position in the list, is what CallFunction receives as the
        ''' operation code; the numbering has gaps (for example 37 to 44), and changing a value
        ''' changes which operation a method invokes.
        ''' </summary>
        Private Enum _EnumAppFunctions
            F000_SetError = 0
            F001_Login = 1
            F002_GetMarcajes = 2
            F003_GetIncidencias = 3
            F004_GetTrabajadorInfo = 4
            F005_UpdateMarcaje = 5
            F006_GetMSEI = 6
            F007_CheckTicketApp = 7
            F008_GetAperturas = 8
            F009_AccionPuerta = 9
            F010_GetTrabajadoresOfSup = 10
            F011_GetRondaInfo = 11
            F012_AddVigMarcaje = 12
            F013_GetVigIncidencias = 13
            F014_GetVigConfig = 14
            F015_SOS = 15
            F016_GetAccesos = 16
            F017_ChangeUserPWD = 17
            F018_CheckClubTarjeta = 18
            F019_ListadoEmergencia = 19
            F020_GetTerminalesList = 20
            F021_GetMediosTrab = 21      'Los puestos tambien, son iguales
            F022_FindTrab = 22
            F023_GetAforoAllZones = 23
            F024_AforoSetValue = 24
            F025_GetGruposEvacuacion = 25
            F026_HuellaCapturar = 26
            F027_HuellaStatus = 27
            F028_EvacuationChangeEstado = 28
            F029_GetEvacuationChanges = 29
            F030_ReservasGetAll = 30
            F031_ReservasZonas = 31
            F032_ReservasTipos = 32
            F033_AddReserva = 33
            F034_GetGruposRecurso = 34
            F035_ReservasAforos = 35
            F036_GetRecursos = 36   'Esta funcion se hereda de la del canal de incidencias solo que buscando por miId a F36_GetRecursos
            F045_PWDRecoverySendToUser = 45
            F046_PWDRecoveryCheckCode = 46
            F050_Viajes_GetViajes = 50
            F051_Viajes_GetViajeInfo = 51
            F052_Viajes_GetGastos = 52
            F053_Viajes_SetGasto = 53
            F054_Viajes_SetGastoImg = 54
            F055_Viajes_SendFile = 55
            'Informaciones de SAEMobile
            F060_Info_MarcajesToday = 60    ' - Server
            F090_GetProject_InfoAll = 90 '-- Server
            F091_GetProject_Tareas = 91
            F092_Project_OpenClose_project = 92 'ENCARGADO DE ABRIR Y CERRAR PROYECTOS
            F093_GetProject_LastTareaInfo = 93

            '--- MODULO DE SOLICITUDES
            F100_SOL_Cancelar = 100
            F101_SOL_ChangeLeido = 101
            F102_SOL_ChangeEstado = 102
            F103_SOL_GetFromTrabajador = 103
            F104_SOL_GetFromSupervisor = 104
            F105_SOL_GetFromId = 105
            F106_SOL_GetMotivos = 106
            F107_SOL_GetPropuesta = 107
            F108_SOL_AddNew = 108
            F109_SOL_AddJustificante = 109
            F110_SOL_GetJustificante = 110
            F111_SOL_UploadFile = 111
            F112_SOL_DelMarcaje = 112
            F113_SOL_EditMarcaje = 113
            F114_SOL_AddMarcaje = 114
            '--- MODULO DE NOTAS
            F120_NOTAS_GetFromTrabajador = 120
            F121_NOTAS_GetFromSupervisor = 121
            F122_NOTAS_GetPropuestas = 122
            F123_NOTAS_AddNew = 123
            F124_NOTAS_AddReplica = 124
            F125_NOTAS_ChangeLeidosTrab = 125
            F126_NOTAS_ChangeLeidosSupervisor = 126
            '---
            F200_BLE_Login = 200
            F201_BLE_GetList = 201
            F998_IntegratorVersion = 998
            F999_LogMobile = 999
        End Enum



#End Region

#Region "Solicitudes"

        ''' <summary>
        ''' Sends Id in the Empresa slot with code F110 and rebuilds a FilePicked from two parts of
        ''' the reply: the file name and content type come from ResultString, and the content comes
        ''' from ResultObject.
        ''' </summary>
        Public Async Function PropuestasGetJustificante(Id As Long) As Task(Of FilePicked)
            Dim resfile As New FilePicked
            Try
                Dim oRes As AppResult
                Dim oArgs As New AppArguments
                oArgs.Empresa = Id
                oRes = Await CallFunction(oArgs, _EnumAppFunctions.F110_SOL_GetJustificante)
                If oRes.IsError Then
                    Throw New WebserviceException(oRes.ResultString, "Propuestas_UpdateJustificante", oRes)
                Else
                    Dim filename As String = String.Empty
                    Dim contentType As String = String.Empty
                    Dim file() As Byte = Nothing
                    ' ResultString is expected as "name|type", e.g. "a.pdf|application/pdf" gives
                    ' a.pdf and application/pdf; without a '|' the index 1 lookup throws, and the
                    ' general catch wraps that exception.
                    filename = oRes.ResultString.Split("|")(0)
                    contentType = oRes.ResultString.Split("|")(1)
                    ' Decoding and then re-encoding checks that ResultObject holds valid base64,
                    ' because a malformed value raises FormatException here instead of reaching
                    ' the caller as bad data.
                    file = System.Convert.FromBase64String(oRes.ResultObject.ToString)
                    resfile.ContentType = contentType
                    resfile.NombreFichero = filename
                    resfile.ImageBase64 = System.Convert.ToBase64String(file)
                End If
            Catch ex As NotLoggedException
                ' Passing NotLoggedException through unwrapped lets callers tell a lost session
                ' apart from other failures, which the next catch would otherwise absorb.
                Throw ex
            Catch ex As Exception
                ' The WebserviceException thrown for IsError above also lands in this catch, so
                ' the caller gets an outer exception whose Resultado is Nothing, with the
                ' AppResult only on its InnerException.
                Throw New WebserviceException(ex.Message, ex, "Propuestas_UpdateJustificante")
            End Try

            Return resfile
        End Function

        ''' <summary>
        ''' Sends the marking id in Empresa with code F112. The method returns True when no
        ''' exception occurs and otherwise throws, so it never returns False.
        ''' </summary>
        Public Async Function Propuestas_DelMarcaje(MarcajeId As Integer) As Task(Of Boolean)
            Try
                Dim oRes As AppResult
                Dim oArgs As New AppArguments
                oArgs.Empresa = MarcajeId
                Dim Id As String = "-2"
                If gUsuario IsNot Nothing Then
                    Id = gUsuario.UserId.ToString
                End If
                ' Builds seven pipe-separated fields: user id, SupervisoresOf, the nivel-zero
                ' flag, the DirectAccept flag, Empresa, Trabajador and Username. With no gUsuario,
                ' the id is "-2", both flags are "0" and the null-conditional fields are empty,
                ' giving "-2||0|0|||".
                oArgs.Trabajador = $"{Id}|{gUsuario?.SupervisoresOf}|{If(gUsuario IsNot Nothing AndAlso gUsuario.SupervisorIsNivelZero, "1", "0")}|{If(gUsuario IsNot Nothing AndAlso gUsuario.DirectAccept, "1", "0")}|{gUsuario?.Empresa}|{gUsuario?.Trabajador}|{gUsuario?.Username}"
                oRes = Await CallFunction(oArgs, _EnumAppFunctions.F112_SOL_DelMarcaje)
                If oRes.IsError Then
                    Throw New WebserviceException(oRes.ResultString, "Propuestas_DelMarcaje", oRes)
                End If
            Catch ex As NotLoggedException
                Throw ex
            Catch ex As Exception
                Throw New WebserviceException(ex.Message, ex, "Propuestas_DelMarcaje")
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Unlike the other methods, this one reports failure by returning False instead of
        ''' throwing, except that NotLoggedException still propagates.
        ''' </summary>
        Public Async Function Propuestas_EditMarcaje(MarcajeId As Integer, Fecha As Date, Hora As TimeSpan, TipoMov As String, Incidencia As Integer) As Task(Of Boolean)
            Try
                Dim oRes As AppResult
                Dim oArgs As New AppArguments
                oArgs.Empresa = MarcajeId
                Dim Id As String = "-2"
                If gUsuario IsNot Nothing Then
                    Id = gUsuario.UserId.ToString
                End If
                ' The timestamp is Fecha as yyyyMMdd plus two-digit hours and minutes and a
                ' literal "00"; a Hora of 9:05:40 gives "090500", so seconds are dropped, and
                ' Hours ignores any whole days in the span. The fields after the id dereference
                ' gUsuario directly, so with no current user this line throws and the method
                ' returns False.
                oArgs.Trabajador = $"{Id}|{Fecha:yyyyMMdd}{Hora.Hours:00}{Hora.Minutes:00}00|{TipoMov}|{Incidencia}|{gUsuario.SupervisoresOf}|{If(gUsuario.SupervisorIsNivelZero, "1", "0")}|{If(gUsuario.DirectAccept, "1", "0")}|{gUsuario.Empresa}|{gUsuario.Trabajador}|{gUsuario.Username}"
                oRes = Await CallFunction(oArgs, _EnumAppFunctions.F113_SOL_EditMarcaje)
                If oRes.IsError Then
                    Throw New WebserviceException(oRes.ResultString, "Propuestas_EditMarcaje", oRes)
                End If
            Catch ex As NotLoggedException
                Throw ex
            Catch ex As Exception
                ' This catch also receives the WebserviceException raised for IsError, so a
                ' server-reported error ends as False as well.
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Builds nine fields: target worker, current user id, timestamp (same format as in
        ''' Propuestas_EditMarcaje), TipoMov, Incidencia, SupervisoresOf, the two flags, and
        ''' Username. Because gUsuario is dereferenced without a null check, a missing user raises
        ''' an exception that the general catch wraps.
        ''' </summary>
        Public Async Function Propuestas_AddMarcaje(Empresa As Integer, trabajador As String, Fecha As Date, Hora As TimeSpan, TipoMov As String, Incidencia As Integer) As Task(Of Boolean)
            Try
                Dim oRes As AppResult
                Dim oArgs As New AppArguments
                oArgs.Empresa = Empresa
                oArgs.Trabajador = $"{trabajador}|{gUsuario.UserId.ToString}|{Fecha:yyyyMMdd}{Hora.Hours:00}{Hora.Minutes:00}00|{TipoMov}|{Incidencia}|{gUsuario.SupervisoresOf}|{If(gUsuario.SupervisorIsNivelZero, "1", "0")}|{If(gUsuario.DirectAccept, "1", "0")}|{gUsuario.Username}"
                oRes = Await CallFunction(oArgs, _EnumAppFunctions.F114_SOL_AddMarcaje)
                If oRes.IsError Then
                    Throw New WebserviceException(oRes.ResultString, "Propuestas_AddMarcaje", oRes)
                End If
            Catch ex As NotLoggedException
                Throw ex
            Catch ex As Exception
                Throw New WebserviceException(ex.Message, ex, "Propuestas_AddMarcaje")
            End Try
            Return True
        End Function
#End Region

#Region "Notas"

        ''' <summary>
        ''' Requests the worker's notes from fechaini with code F120 and parses ResultString into
        ''' Solicitud items; lst is assigned only on the success path, and every other path throws,
        ''' so the return sees the parsed list.
        ''' </summary>
        Public Async Function Notes_GetFromTrabajador(empresa As Double, trabajador As String, fechaini As Date) As Task(Of List(Of Solicitud))
            Dim lst As List(Of Solicitud)
            Dim NextIds As String = String.Empty
            Try
                Dim oRes As AppResult
                Dim oArgs As New AppArguments
                ' CType rounds half to even when converting Double to Integer, so 2.5 becomes 2
                ' and 3.5 becomes 4; values outside the Integer range raise OverflowException,
                ' which is then wrapped.
                oArgs.Empresa = CType(empresa, Integer)
                oArgs.Trabajador = trabajador
                oArgs.FechaIni = fechaini
                oRes = Await CallFunction(oArgs, _EnumAppFunctions.F120_NOTAS_GetFromTrabajador)
                If oRes.IsError Then
                    Throw New WebserviceException(oRes.ResultString, "Notes_GetFromTrabajador", oRes)
                Else
                    ' NextIds goes to the parser but is not read afterwards in this method.
                    lst = ResultStringToListSolicitudes(oRes.ResultString, NextIds)
                End If
            Catch ex As NotLoggedException
                Throw ex
            Catch ex As Exception
                Throw New WebserviceException(ex.Message, ex, "Notes_GetFromTrabajador")
            End Try
            Return lst
        End Function

#End Region


    End Class

    ''' <summary>
    ''' Records which wrapper failed in Funcion and, when one was supplied, the server's AppResult
    ''' in Resultado, so handlers can inspect the reply rather than just the message.
    ''' </summary>
    Public Class WebserviceException
        Inherits Exception

        Private _Funcion As String
        Private _Resultado As AppResult

        Public Property Funcion As String
            Get
                Return _Funcion
            End Get
            Set(value As String)
                _Funcion = value
            End Set
        End Property

        Public Property Resultado As AppResult
            Get
                Return _Resultado
            End Get
            Set(value As AppResult)
                _Resultado = value
            End Set
        End Property

        ''' <summary>
        ''' Resultado is assigned only when an AppResult is passed, so it stays Nothing for wrapped
        ''' local failures.
        ''' </summary>
        Public Sub New(Mensaje As String, Funcion As String, Optional oRes As AppResult = Nothing)
            MyBase.New(Mensaje)
            Me.Funcion = Funcion
            If oRes IsNot Nothing Then
                Resultado = oRes
            End If
        End Sub

        ''' <summary>
        ''' Keeps the original failure as InnerException, so its type and stack survive the
        ''' wrapping.
        ''' </summary>
        Public Sub New(Mensaje As String, InnerException As Exception, Funcion As String, Optional oRes As AppResult = Nothing)
            MyBase.New(Mensaje, InnerException)
            Me.Funcion = Funcion
            If oRes IsNot Nothing Then
                Resultado = oRes
            End If
        End Sub
    End Class

End Namespace
