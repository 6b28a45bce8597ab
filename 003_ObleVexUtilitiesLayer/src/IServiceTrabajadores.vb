' Declares the client-side service contract for an employee service: fetching modified employee
' records, either all of them or from a given date onward; reading and adding an employee's card
' codes; and getting hour occupancy grouped by departments, sections or categories. Every
' operation is declared twice, as a synchronous method and as a Begin/End pair marked
' AsyncPattern. Both forms carry identical Action and ReplyAction strings, so WCF treats them as
' one operation on the wire. A caller using the async form must pass the IAsyncResult returned by
' Begin to the matching End to obtain the result.
Option Strict On
Option Explicit On



''' <summary>
''' ConfigurationName is the contract name that client endpoint configuration must reference, so
''' renaming the interface alone does not change how endpoints bind to it.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ServiceModel.ServiceContractAttribute(ConfigurationName:="IServiceTrabajadores")>  _
Public Interface IServiceTrabajadores
    
    ''' <summary>
    ''' Takes no filter and returns an array of TrabajadorEdit records. Compare
    ''' TrabajadoresModificadosGetByDate below, which narrows the set by date.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IServiceTrabajadores/TrabajadoresModificadosGet", ReplyAction:="http://tempuri.org/IServiceTrabajadores/TrabajadoresModificadosGetResponse")>  _
    Function TrabajadoresModificadosGet() As ObleVex.UtilitiesLayer.TrabajadorEdit()
    
    ''' <summary>
    ''' Only Begin carries the attribute. WCF pairs it by name with the unattributed End method, and
    ''' both must repeat the synchronous operation's Action, or the two forms are treated as
    ''' mismatched operations.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/IServiceTrabajadores/TrabajadoresModificadosGet", ReplyAction:="http://tempuri.org/IServiceTrabajadores/TrabajadoresModificadosGetResponse")>  _
    Function BeginTrabajadoresModificadosGet(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    ''' <summary>
    ''' Must receive the IAsyncResult that this proxy's Begin call returned. It yields the same
    ''' array type as the synchronous method.
    ''' </summary>
    Function EndTrabajadoresModificadosGet(ByVal result As System.IAsyncResult) As ObleVex.UtilitiesLayer.TrabajadorEdit()
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IServiceTrabajadores/TrabajadoresModificadosGetByDate", ReplyAction:="http://tempuri.org/IServiceTrabajadores/TrabajadoresModificadosGetByDateResponse")>  _
    Function TrabajadoresModificadosGetByDate(ByVal fromDate As Date) As ObleVex.UtilitiesLayer.TrabajadorEdit()
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/IServiceTrabajadores/TrabajadoresModificadosGetByDate", ReplyAction:="http://tempuri.org/IServiceTrabajadores/TrabajadoresModificadosGetByDateResponse")>  _
    Function BeginTrabajadoresModificadosGetByDate(ByVal fromDate As Date, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndTrabajadoresModificadosGetByDate(ByVal result As System.IAsyncResult) As ObleVex.UtilitiesLayer.TrabajadorEdit()
    
    ''' <summary>
    ''' Returns the card codes as plain strings for the given Empresa, Trabajador and TipoLector.
    ''' TipoLector is the same Integer parameter that TrabajadorAddTarjeta takes.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IServiceTrabajadores/TrabajadorTarjetasGet", ReplyAction:="http://tempuri.org/IServiceTrabajadores/TrabajadorTarjetasGetResponse")>  _
    Function TrabajadorTarjetasGet(ByVal Empresa As Double, ByVal Trabajador As String, ByVal TipoLector As Integer) As String()
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/IServiceTrabajadores/TrabajadorTarjetasGet", ReplyAction:="http://tempuri.org/IServiceTrabajadores/TrabajadorTarjetasGetResponse")>  _
    Function BeginTrabajadorTarjetasGet(ByVal Empresa As Double, ByVal Trabajador As String, ByVal TipoLector As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndTrabajadorTarjetasGet(ByVal result As System.IAsyncResult) As String()
    
    ''' <summary>
    ''' Identifies the employee by Nif, unlike TrabajadorTarjetasGet, which uses Empresa and
    ''' Trabajador. The Boolean result is the service's only success signal.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IServiceTrabajadores/TrabajadorAddTarjeta", ReplyAction:="http://tempuri.org/IServiceTrabajadores/TrabajadorAddTarjetaResponse")>  _
    Function TrabajadorAddTarjeta(ByVal Nif As String, ByVal codigoTarjeta As String, ByVal TipoLector As Integer, ByVal soloUltima As Boolean) As Boolean

    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/IServiceTrabajadores/TrabajadorAddTarjeta", ReplyAction:="http://tempuri.org/IServiceTrabajadores/TrabajadorAddTarjetaResponse")>  _
    Function BeginTrabajadorAddTarjeta(ByVal Nif As String, ByVal codigoTarjeta As String, ByVal TipoLector As Integer, ByVal soloUltima As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndTrabajadorAddTarjeta(ByVal result As System.IAsyncResult) As Boolean
    
    ''' <summary>
    ''' FechaInicial and FechaFinal are strings, so any date format or validation is left to the
    ''' service. Departamentos is a single string rather than a list.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IServiceTrabajadores/OcupacionByDepartamentos", ReplyAction:="http://tempuri.org/IServiceTrabajadores/OcupacionByDepartamentosResponse")>  _
    Function OcupacionByDepartamentos(ByVal Empresa As Double, ByVal Departamentos As String, ByVal FechaInicial As String, ByVal FechaFinal As String) As ObleVex.UtilitiesLayer.OcupacionHoras()
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/IServiceTrabajadores/OcupacionByDepartamentos", ReplyAction:="http://tempuri.org/IServiceTrabajadores/OcupacionByDepartamentosResponse")>  _
    Function BeginOcupacionByDepartamentos(ByVal Empresa As Double, ByVal Departamentos As String, ByVal FechaInicial As String, ByVal FechaFinal As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndOcupacionByDepartamentos(ByVal result As System.IAsyncResult) As ObleVex.UtilitiesLayer.OcupacionHoras()
    
    ''' <summary>
    ''' Shares OcupacionByDepartamentos' parameter list, including the name Departamentos. WCF
    ''' derives message element names from parameter names, so renaming a parameter changes the wire
    ''' contract.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IServiceTrabajadores/OcupacionBySecciones", ReplyAction:="http://tempuri.org/IServiceTrabajadores/OcupacionBySeccionesResponse")>  _
    Function OcupacionBySecciones(ByVal Empresa As Double, ByVal Departamentos As String, ByVal FechaInicial As String, ByVal FechaFinal As String) As ObleVex.UtilitiesLayer.OcupacionHoras()
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/IServiceTrabajadores/OcupacionBySecciones", ReplyAction:="http://tempuri.org/IServiceTrabajadores/OcupacionBySeccionesResponse")>  _
    Function BeginOcupacionBySecciones(ByVal Empresa As Double, ByVal Departamentos As String, ByVal FechaInicial As String, ByVal FechaFinal As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndOcupacionBySecciones(ByVal result As System.IAsyncResult) As ObleVex.UtilitiesLayer.OcupacionHoras()
    
    ''' <summary>
    ''' Same signature again; only the Action string selects categories as the grouping.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IServiceTrabajadores/OcupacionByCategorias", ReplyAction:="http://tempuri.org/IServiceTrabajadores/OcupacionByCategoriasResponse")>  _
    Function OcupacionByCategorias(ByVal Empresa As Double, ByVal Departamentos As String, ByVal FechaInicial As String, ByVal FechaFinal As String) As ObleVex.UtilitiesLayer.OcupacionHoras()
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/IServiceTrabajadores/OcupacionByCategorias", ReplyAction:="http://tempuri.org/IServiceTrabajadores/OcupacionByCategoriasResponse")>  _
    Function BeginOcupacionByCategorias(ByVal Empresa As Double, ByVal Departamentos As String, ByVal FechaInicial As String, ByVal FechaFinal As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndOcupacionByCategorias(ByVal result As System.IAsyncResult) As ObleVex.UtilitiesLayer.OcupacionHoras()
    
End Interface
