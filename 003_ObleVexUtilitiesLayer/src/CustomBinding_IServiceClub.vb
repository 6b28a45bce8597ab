Option Strict On
Option Explicit On

Imports System
Imports System.CodeDom.Compiler
Imports System.ServiceModel


'''<summary>
'''Servicio Club.
'''</summary>
<GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>
<ServiceContractAttribute(ConfigurationName:="IServiceClub")>
Public Interface IServiceClub


    '''<summary>
    '''Comprobación de tarjeta de Club
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceClub/CheckTarj", ReplyAction:="http://tempuri.org/IServiceClub/CheckTarjResponse")>
    Function CheckTarj(strTarj As String) As String

    '''<summary>
    '''Comprobación de tarjeta de Club
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/IServiceClub/CheckTarj", ReplyAction:="http://tempuri.org/IServiceClub/CheckTarjResponse")>
    Function BeginCheckTarj(strTarj As String, callback As AsyncCallback, asyncState As Object) As IAsyncResult

    '''<summary>
    '''Comprobación de tarjeta de Club
    '''</summary>
    Function EndCheckTarj(result As IAsyncResult) As String

    '''<summary>
    '''Obtener los recibos del trabajador
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceClub/GetRecibos", ReplyAction:="http://tempuri.org/IServiceClub/GetRecibosResponse")>
    Function GetRecibos(Empresa As Integer, Trabajador As String, FechaIni As Date, FechaFin As Date) As String

    '''<summary>
    '''Obtener los recibos del trabajador
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/IServiceClub/GetRecibos", ReplyAction:="http://tempuri.org/IServiceClub/GetRecibosResponse")>
    Function BeginGetRecibos(Empresa As Integer, Trabajador As String, FechaIni As Date, FechaFin As Date, callback As AsyncCallback, asyncState As Object) As IAsyncResult

    '''<summary>
    '''Obtener los recibos del trabajador
    '''</summary>
    Function EndGetRecibos(result As IAsyncResult) As String

    '''<summary>
    '''Añade un marcaje de Club
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceClub/AddClubMarcaje", ReplyAction:="http://tempuri.org/IServiceClub/AddClubMarcajeResponse")>
    Function AddClubMarcaje(Empresa As Integer, Trabajador As String, TerminalId As String) As String

    '''<summary>
    '''Añade un marcaje de Club
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/IServiceClub/AddClubMarcaje", ReplyAction:="http://tempuri.org/IServiceClub/AddClubMarcajeResponse")>
    Function BeginAddClubMarcaje(Empresa As Integer, Trabajador As String, TerminalId As String, callback As AsyncCallback, asyncState As Object) As IAsyncResult

    '''<summary>
    '''Añade un marcaje de Club
    '''</summary>
    Function EndAddClubMarcaje(result As IAsyncResult) As String

    '''<summary>
    '''Obtiene la fecha y hora
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceClub/GetClubFechaHora", ReplyAction:="http://tempuri.org/IServiceClub/GetClubFechaHoraResponse")>
    Function GetClubFechaHora(value As String) As String

    '''<summary>
    '''Obtiene la fecha y hora
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/IServiceClub/GetClubFechaHora", ReplyAction:="http://tempuri.org/IServiceClub/GetClubFechaHoraResponse")>
    Function BeginGetClubFechaHora(value As String, callback As AsyncCallback, asyncState As Object) As IAsyncResult

    '''<summary>
    '''Obtiene la fecha y hora
    '''</summary>
    Function EndGetClubFechaHora(result As IAsyncResult) As String

    '''<summary>
    '''Check de la matricula del vehiculo para control de puerta
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceClub/MariculaHaveAccess", ReplyAction:="http://tempuri.org/IServiceClub/MariculaHaveAccessResponse")>
    Function MariculaHaveAccess(Matricula As String, CamaraId As Integer, TipoMov As String, ByRef Result As String, ByRef IsError As Boolean) As Boolean

    '''<summary>
    '''Check de la matricula del vehiculo para control de puerta
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/IServiceClub/MariculaHaveAccess", ReplyAction:="http://tempuri.org/IServiceClub/MariculaHaveAccessResponse")>
    Function BeginMariculaHaveAccess(Matricula As String, CamaraId As Integer, TipoMov As String, ByRef Result As String, ByRef IsError As Boolean, callback As AsyncCallback, asyncState As Object) As IAsyncResult

    '''<summary>
    '''Check de la matricula del vehiculo para control de puerta
    '''</summary>
    Function EndMariculaHaveAccess(<System.ServiceModel.MessageParameterAttribute(Name:="Result")> ByRef Result1 As String, ByRef IsError As Boolean, result As IAsyncResult) As Boolean

    '''<summary>
    '''Check de la tarjeta del conductor para control de puerta
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceClub/CBHaveAccess", ReplyAction:="http://tempuri.org/IServiceClub/CBHaveAccessResponse")>
    Function CBHaveAccess(datos As String) As String

    '''<summary>
    '''Check de la tarjeta del conductor para control de puerta
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/IServiceClub/CBHaveAccess", ReplyAction:="http://tempuri.org/IServiceClub/CBHaveAccessResponse")>
    Function BeginCBHaveAccess(datos As String, callback As AsyncCallback, asyncState As Object) As IAsyncResult

    '''<summary>
    '''Check de la tarjeta del conductor para control de puerta
    '''</summary>
    Function EndCBHaveAccess(result As IAsyncResult) As String
End Interface

'''<summary>
'''Servicio Mobile.
'''</summary>
<GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>
<ServiceContractAttribute(ConfigurationName:="IServiceMobile")>
Public Interface IServiceMobile
    
    '''<summary>
    '''Indica si la clave de usuario es correcta
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceMobile/LoginApp", ReplyAction:="http://tempuri.org/IServiceMobile/LoginAppResponse")>
    Function LoginApp(strUserPass As String) As String
    
    '''<summary>
    '''Indica si la clave de usuario es correcta
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/IServiceMobile/LoginApp", ReplyAction:="http://tempuri.org/IServiceMobile/LoginAppResponse")>
    Function BeginLoginApp(strUserPass As String, callback As AsyncCallback, asyncState As Object) As IAsyncResult
    
    '''<summary>
    '''Indica si la clave de usuario es correcta
    '''</summary>
    Function EndLoginApp(result As IAsyncResult) As String
    
    '''<summary>
    '''Devuelve la hora del servidor.
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceMobile/GetFechaHoraApp", ReplyAction:="http://tempuri.org/IServiceMobile/GetFechaHoraAppResponse")>
    Function GetFechaHoraApp() As String
    
    '''<summary>
    '''Devuelve la hora del servidor.
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/IServiceMobile/GetFechaHoraApp", ReplyAction:="http://tempuri.org/IServiceMobile/GetFechaHoraAppResponse")>
    Function BeginGetFechaHoraApp(callback As AsyncCallback, asyncState As Object) As IAsyncResult
    
    '''<summary>
    '''Devuelve la hora del servidor.
    '''</summary>
    Function EndGetFechaHoraApp(result As IAsyncResult) As String


    ''' <summary>
    ''' Door action. The custom mobile channel sends it under the name AccionPuerta, so that
    ''' name must stay in line with this contract.
    ''' </summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceMobile/AccionPuerta", ReplyAction:="http://tempuri.org/IServiceMobile/AccionPuertaResponse")>
    Function AccionPuerta(oArgs As AppArguments) As AppResult

    ''' <summary>
    ''' This Begin method and the synchronous method share one Action and ReplyAction, and WCF
    ''' treats them as a single operation. If the two attributes differ, WCF no longer pairs
    ''' them.
    ''' </summary>
    <OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/IServiceMobile/AccionPuerta", ReplyAction:="http://tempuri.org/IServiceMobile/AccionPuertaResponse")>
    Function BeginAccionPuerta(oArgs As AppArguments, callback As AsyncCallback, asyncState As Object) As IAsyncResult

    ''' <summary>
    ''' Has no attribute of its own, because BeginAccionPuerta defines the operation. Returns
    ''' the AppResult of that call.
    ''' </summary>
    Function EndAccionPuerta(result As IAsyncResult) As AppResult

    '''<summary>
    '''Ejecuta la tarea solicitada.
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceMobile/DoWorkApp", ReplyAction:="http://tempuri.org/IServiceMobile/DoWorkAppResponse")>
    Function DoWorkApp(oArgs As AppArguments) As AppResult

    '''<summary>
    '''Ejecuta la tarea solicitada.
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/IServiceMobile/DoWorkApp", ReplyAction:="http://tempuri.org/IServiceMobile/DoWorkAppResponse")>
    Function BeginDoWorkApp(oArgs As AppArguments, callback As AsyncCallback, asyncState As Object) As IAsyncResult

    '''<summary>
    '''Ejecuta la tarea solicitada.
    '''</summary>
    Function EndDoWorkApp(result As IAsyncResult) As AppResult
End Interface


'''<summary>
'''Servicio Salas.
'''</summary>
<GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>
<ServiceContractAttribute(ConfigurationName:="IServiceSalas")>
Public Interface IServiceSalas

    '''<summary>
    '''Obtiene los vehiculos de una cooperativa o de todos.
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceSalas/Salas_VehiculosGet", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_VehiculosGetResponse")>
    Function Salas_VehiculosGet(grupo As Integer) As String

    '''<summary>
    '''Obtiene los vehiculos de una cooperativa o de todos.
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/IServiceSalas/Salas_VehiculosGet", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_VehiculosGetResponse")>
    Function BeginSalas_VehiculosGet(grupo As Integer, callback As AsyncCallback, asyncState As Object) As IAsyncResult

    '''<summary>
    '''Obtiene los vehiculos de una cooperativa o de todos.
    '''</summary>
    Function EndSalas_VehiculosGet(result As IAsyncResult) As String

    '''<summary>
    '''Obtiene los conductores.
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceSalas/Salas_ConductoresGet", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_ConductoresGetResponse")>
    Function Salas_ConductoresGet(Empresas As String, Trabajadores As String, Departamentos As String, Secciones As String, Categorias As String) As String

    '''<summary>
    '''Obtiene los conductores.
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/IServiceSalas/Salas_ConductoresGet", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_ConductoresGetResponse")>
    Function BeginSalas_ConductoresGet(Empresas As String, Trabajadores As String, Departamentos As String, Secciones As String, Categorias As String, callback As AsyncCallback, asyncState As Object) As IAsyncResult

    '''<summary>
    '''Obtiene los conductores.
    '''</summary>
    Function EndSalas_ConductoresGet(result As IAsyncResult) As String

    '''<summary>
    '''Obtiene los motivos de la incidencia.
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceSalas/Salas_IncidenciasGet", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_IncidenciasGetResponse")>
    Function Salas_IncidenciasGet() As String

    '''<summary>
    '''Obtiene los motivos de la incidencia.
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/IServiceSalas/Salas_IncidenciasGet", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_IncidenciasGetResponse")>
    Function BeginSalas_IncidenciasGet(callback As AsyncCallback, asyncState As Object) As IAsyncResult

    '''<summary>
    '''Obtiene los motivos de la incidencia.
    '''</summary>
    Function EndSalas_IncidenciasGet(result As IAsyncResult) As String

    '''<summary>
    '''Añade un marcaje de Salas.
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceSalas/Salas_MarcajeAdd", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_MarcajeAddResponse")>
    Sub Salas_MarcajeAdd(value As String)

    '''<summary>
    '''Añade un marcaje de Salas.
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/IServiceSalas/Salas_MarcajeAdd", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_MarcajeAddResponse")>
    Function BeginSalas_MarcajeAdd(value As String, callback As AsyncCallback, asyncState As Object) As IAsyncResult

    '''<summary>
    '''Añade un marcaje de Salas.
    '''</summary>
    Sub EndSalas_MarcajeAdd(result As IAsyncResult)

    '''<summary>
    '''Obtener los eventos disponibles.
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceSalas/Salas_Campañas", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_CampañasResponse")>
    Function Salas_Campañas() As String

    '''<summary>
    '''Obtener los eventos disponibles.
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/IServiceSalas/Salas_Campañas", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_CampañasResponse")>
    Function BeginSalas_Campañas(callback As AsyncCallback, asyncState As Object) As IAsyncResult

    '''<summary>
    '''Obtener los eventos disponibles.
    '''</summary>
    Function EndSalas_Campañas(result As IAsyncResult) As String

    '''<summary>
    '''Obtener las salas destacadas.
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceSalas/Salas_SalasList", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_SalasListResponse")>
    Function Salas_SalasList() As String

    '''<summary>
    '''Obtener las salas destacadas.
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/IServiceSalas/Salas_SalasList", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_SalasListResponse")>
    Function BeginSalas_SalasList(callback As AsyncCallback, asyncState As Object) As IAsyncResult

    '''<summary>
    '''Obtener las salas destacadas.
    '''</summary>
    Function EndSalas_SalasList(result As IAsyncResult) As String

    '''<summary>
    '''Obtener las salas de un evento.
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceSalas/Salas_SalasCampaña", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_SalasCampañaResponse")>
    Function Salas_SalasCampaña(Campaña As Integer) As String

    '''<summary>
    '''Obtener las salas de un evento.
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/IServiceSalas/Salas_SalasCampaña", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_SalasCampañaResponse")>
    Function BeginSalas_SalasCampaña(Campaña As Integer, callback As AsyncCallback, asyncState As Object) As IAsyncResult

    '''<summary>
    '''Obtener las salas de un evento.
    '''</summary>
    Function EndSalas_SalasCampaña(result As IAsyncResult) As String

    '''<summary>
    '''Obtener todas las reservas de todas las salas.
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceSalas/Salas_ReservasList", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_ReservasListResponse")>
    Function Salas_ReservasList(FechaIni As Date, FechaFin As Date) As String

    '''<summary>
    '''Obtener todas las reservas de todas las salas.
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/IServiceSalas/Salas_ReservasList", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_ReservasListResponse")>
    Function BeginSalas_ReservasList(FechaIni As Date, FechaFin As Date, callback As AsyncCallback, asyncState As Object) As IAsyncResult

    '''<summary>
    '''Obtener todas las reservas de todas las salas.
    '''</summary>
    Function EndSalas_ReservasList(result As IAsyncResult) As String

    '''<summary>
    '''Añade o actualiza una sala.
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceSalas/Salas_UpdateSalas", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_UpdateSalasResponse")>
    Sub Salas_UpdateSalas(oSalas As String)

    '''<summary>
    '''Añade o actualiza una sala.
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/IServiceSalas/Salas_UpdateSalas", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_UpdateSalasResponse")>
    Function BeginSalas_UpdateSalas(oSalas As String, callback As AsyncCallback, asyncState As Object) As IAsyncResult

    '''<summary>
    '''Añade o actualiza una sala.
    '''</summary>
    Sub EndSalas_UpdateSalas(result As IAsyncResult)

    '''<summary>
    '''Añade o actualiza una reserva.
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceSalas/Salas_UpdateReservas", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_UpdateReservasResponse")>
    Sub Salas_UpdateReservas(oReservas As String)

    '''<summary>
    '''Añade o actualiza una reserva.
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/IServiceSalas/Salas_UpdateReservas", ReplyAction:="http://tempuri.org/IServiceSalas/Salas_UpdateReservasResponse")>
    Function BeginSalas_UpdateReservas(oReservas As String, callback As AsyncCallback, asyncState As Object) As IAsyncResult

    '''<summary>
    '''Añade o actualiza una reserva.
    '''</summary>
    Sub EndSalas_UpdateReservas(result As IAsyncResult)

    '''<summary>
    '''Obtiene la fecha y hora
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceSalas/GetFechaHora", ReplyAction:="http://tempuri.org/IServiceSalas/GetFechaHoraResponse")>
    Function GetFechaHora(value As String) As String

    '''<summary>
    '''Obtiene la fecha y hora
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/IServiceSalas/GetFechaHora", ReplyAction:="http://tempuri.org/IServiceSalas/GetFechaHoraResponse")>
    Function BeginGetFechaHora(value As String, callback As AsyncCallback, asyncState As Object) As IAsyncResult

    '''<summary>
    '''Obtiene la fecha y hora
    '''</summary>
    Function EndGetFechaHora(result As IAsyncResult) As String

    '''<summary>
    '''Sube un fichero al servidor
    '''</summary>
    <OperationContractAttribute(Action:="http://tempuri.org/IServiceSalas/SubirFichero", ReplyAction:="http://tempuri.org/IServiceSalas/SubirFicheroResponse")>
    Function SubirFichero(request As RemoteFileInfo) As SubirFicheroResponse

    '''<summary>
    '''Sube un fichero al servidor
    '''</summary>
    <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/IServiceSalas/SubirFichero", ReplyAction:="http://tempuri.org/IServiceSalas/SubirFicheroResponse")>
    Function BeginSubirFichero(request As RemoteFileInfo, callback As AsyncCallback, asyncState As Object) As IAsyncResult

    '''<summary>
    '''Sube un fichero al servidor
    '''</summary>
    Function EndSubirFichero(result As IAsyncResult) As SubirFicheroResponse
End Interface
