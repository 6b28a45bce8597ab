' WCF client code for four remote services: two data contracts carry the arguments and results of
' the mobile operations, and four proxies derived from ClientBase pass each call unchanged to the
' typed channel of their contract interface. Each operation has a blocking form and a Begin/End
' pair. Begin starts the request and returns an IAsyncResult, which must go to the matching End on
' the same proxy to get the reply or rethrow its error. The constructors only pick the endpoint,
' and later calls on an instance share the one channel that ClientBase holds.
Imports System.CodeDom.Compiler
Imports System.Runtime.Serialization
Imports System.ServiceModel



''' <summary>
''' Request payload for the mobile operations. The explicit Name and Namespace fix the XML element
''' identity, so renaming the class leaves the wire format unchanged. The DataMember attributes
''' carry no Name, so each property name is also its element name, and renaming a property breaks
''' the contract with the service. With no Order set, DataContractSerializer writes members in
''' ordinal alphabetical order: Datos, Empresa, FechaFin, FechaIni, Funcion, Trabajador, then chk,
''' since lowercase sorts after uppercase. The debugger steps over members of this class.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
<System.Runtime.Serialization.DataContractAttribute(Name:="AppArguments", [Namespace]:="http://schemas.datacontract.org/2004/07/")>  _
Public Class AppArguments
    Inherits Object
    Implements System.Runtime.Serialization.IExtensibleDataObject
    
    ''' <summary>
    ''' Holds any elements the service sends that this contract does not declare, so they are
    ''' written back out when the same object is sent again instead of being lost.
    ''' </summary>
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    ''' <summary>
    ''' String array that may stay Nothing. With the default EmitDefaultValue a null array is still
    ''' written as a nil element rather than omitted.
    ''' </summary>
    Private DatosField() As String
    
    ''' <summary>
    ''' Integer on the wire, while the ServiceTrabajadoresClient operations take their Empresa
    ''' argument as Double. No conversion between the two forms happens in this code.
    ''' </summary>
    Private EmpresaField As Integer
    
    ''' <summary>
    ''' Defaults to Date.MinValue when never set, and that value is sent as is. The Kind of the Date
    ''' (Utc, Local or Unspecified) changes how the serializer writes the time zone.
    ''' </summary>
    Private FechaFinField As Date
    
    ''' <summary>
    ''' Nothing here checks that FechaIni is not later than FechaFin; any such rule is left to the
    ''' service.
    ''' </summary>
    Private FechaIniField As Date
    
    ''' <summary>
    ''' Integer sent verbatim. Its meaning is defined only by the receiving service.
    ''' </summary>
    Private FuncionField As Integer
    
    Private TrabajadorField As String
    
    ''' <summary>
    ''' Plain string sent as the element chk. Its lowercase name makes it the last member in the
    ''' serialized order.
    ''' </summary>
    Private chkField As String
    
    ''' <summary>
    ''' Not marked as a DataMember. The serializer reaches it through IExtensibleDataObject, both to
    ''' fill it on read and to replay it on write.
    ''' </summary>
    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Returns and stores the array reference itself, so a caller who changes the array after
    ''' assigning it changes what gets serialized.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Datos() As String()
        Get
            Return Me.DatosField
        End Get
        Set
            Me.DatosField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Empresa() As Integer
        Get
            Return Me.EmpresaField
        End Get
        Set
            Me.EmpresaField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Serialized under the element name FechaFin. It appears before FechaIni in the message
    ''' because of the alphabetical ordering.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property FechaFin() As Date
        Get
            Return Me.FechaFinField
        End Get
        Set
            Me.FechaFinField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property FechaIni() As Date
        Get
            Return Me.FechaIniField
        End Get
        Set
            Me.FechaIniField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Funcion() As Integer
        Get
            Return Me.FuncionField
        End Get
        Set
            Me.FuncionField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Trabajador() As String
        Get
            Return Me.TrabajadorField
        End Get
        Set
            Me.TrabajadorField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Element name and property name are both exactly chk. Changing the case changes the XML
    ''' element name, because XML names are case-sensitive.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property chk() As String
        Get
            Return Me.chkField
        End Get
        Set
            Me.chkField = value
        End Set
    End Property
End Class

''' <summary>
''' Result envelope returned by AccionPuerta and DoWorkApp. ResultObject is typed Object, so its
''' runtime type is written into the XML, and the serializer accepts only the types listed in
''' KnownType here. For example, a String() or an OcupacionHoras() round-trips, but a List(Of
''' String) or a single String array element type not listed would raise a SerializationException.
''' Adding a new payload type means adding another KnownType entry here. The nested
''' TrabajadorEdit.EstadoEdit is listed separately because a member type of a listed type is not
''' enough when it appears directly as the object.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="AppResult", [Namespace]:="http://schemas.datacontract.org/2004/07/"),  _
 System.Runtime.Serialization.KnownTypeAttribute(GetType(TrabajadorEdit())),  _
 System.Runtime.Serialization.KnownTypeAttribute(GetType(TrabajadorEdit)),  _
 System.Runtime.Serialization.KnownTypeAttribute(GetType(TrabajadorEdit.EstadoEdit)),  _
 System.Runtime.Serialization.KnownTypeAttribute(GetType(OcupacionHoras())),  _
 System.Runtime.Serialization.KnownTypeAttribute(GetType(OcupacionHoras)),  _
 System.Runtime.Serialization.KnownTypeAttribute(GetType(AppArguments)),  _
 System.Runtime.Serialization.KnownTypeAttribute(GetType(String()))>  _
Public Class AppResult
    Inherits Object
    Implements System.Runtime.Serialization.IExtensibleDataObject
    
    ''' <summary>
    ''' Same role as in AppArguments: it keeps undeclared elements from the reply, so resending this
    ''' object preserves them.
    ''' </summary>
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    ''' <summary>
    ''' Error code as sent by the service. This class does not relate it to IsError, so a caller
    ''' should not assume ErrId is non-zero only when IsError is True.
    ''' </summary>
    Private ErrIdField As Integer
    
    ''' <summary>
    ''' Independent flag. A reply can set it apart from IsError, so callers needing to tell a lost
    ''' session from other failures must read it directly.
    ''' </summary>
    Private ErrNotLoggedInField As Boolean
    
    ''' <summary>
    ''' False by default, so an AppResult built locally without setting this field reports success.
    ''' </summary>
    Private IsErrorField As Boolean
    
    ''' <summary>
    ''' Can hold Nothing, an array, or any listed known type. Callers must test the runtime type,
    ''' for example with TypeOf ... Is TrabajadorEdit(), before casting.
    ''' </summary>
    Private ResultObjectField As Object
    
    ''' <summary>
    ''' Text part of the result, independent of ResultObject. A reply may fill either one, both, or
    ''' neither.
    ''' </summary>
    Private ResultStringField As String
    
    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property ErrId() As Integer
        Get
            Return Me.ErrIdField
        End Get
        Set
            Me.ErrIdField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property ErrNotLoggedIn() As Boolean
        Get
            Return Me.ErrNotLoggedInField
        End Get
        Set
            Me.ErrNotLoggedInField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property IsError() As Boolean
        Get
            Return Me.IsErrorField
        End Get
        Set
            Me.IsErrorField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Assigning a value whose type is not in the KnownType list succeeds here. The failure only
    ''' shows up when the object is serialized.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property ResultObject() As Object
        Get
            Return Me.ResultObjectField
        End Get
        Set
            Me.ResultObjectField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property ResultString() As String
        Get
            Return Me.ResultStringField
        End Get
        Set
            Me.ResultStringField = value
        End Set
    End Property
End Class

''' <summary>
''' Proxy for IServiceTrabajadores. Each member forwards its arguments in the same order to
''' MyBase.Channel and returns the channel's result untouched. The channel is created the first time
''' Channel is read, so the binding is fixed from then on. After a communication failure the channel
''' becomes Faulted, and later calls on the same instance fail. The caller must then Abort the proxy
''' and create a new one. A fault sent by the service arrives as a FaultException and does not by
''' itself make the channel unusable.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class ServiceTrabajadoresClient
    Inherits System.ServiceModel.ClientBase(Of IServiceTrabajadores)
    Implements IServiceTrabajadores
    
    ''' <summary>
    ''' Uses the single endpoint for this contract in the application configuration. ClientBase
    ''' throws if the configuration has no such endpoint or more than one.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    ''' <summary>
    ''' Selects the endpoint element whose name matches endpointConfigurationName. This is needed
    ''' when the configuration defines several endpoints for the contract.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub
    
    ''' <summary>
    ''' Takes the binding and behaviors from the named configuration but replaces its address with
    ''' remoteAddress, which must be a valid absolute URI.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Same as the string overload, but the caller supplies a ready EndpointAddress, which can also
    ''' carry identity or headers.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Uses no configuration at all. The binding and address are fully given in code.
    ''' </summary>
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Blocks until the reply arrives or the binding's send or receive timeout expires. A timeout
    ''' raises TimeoutException and faults the channel.
    ''' </summary>
    Public Function TrabajadoresModificadosGet() As TrabajadorEdit() Implements IServiceTrabajadores.TrabajadoresModificadosGet
        Return MyBase.Channel.TrabajadoresModificadosGet
    End Function
    
    ''' <summary>
    ''' Returns at once. The callback runs on a worker thread when the reply is ready, and
    ''' asyncState is exposed as the AsyncState of the returned IAsyncResult.
    ''' </summary>
    Public Function BeginTrabajadoresModificadosGet(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceTrabajadores.BeginTrabajadoresModificadosGet
        Return MyBase.Channel.BeginTrabajadoresModificadosGet(callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Must receive the IAsyncResult from BeginTrabajadoresModificadosGet on this same proxy. It
    ''' blocks if the call is still running, and any error from the call is thrown here, not in
    ''' Begin.
    ''' </summary>
    Public Function EndTrabajadoresModificadosGet(ByVal result As System.IAsyncResult) As TrabajadorEdit() Implements IServiceTrabajadores.EndTrabajadoresModificadosGet
        Return MyBase.Channel.EndTrabajadoresModificadosGet(result)
    End Function
    
    ''' <summary>
    ''' The Date is serialized with its Kind, so the service may read a Local and a Utc value for
    ''' the same clock time as different instants.
    ''' </summary>
    Public Function TrabajadoresModificadosGetByDate(ByVal fromDate As Date) As TrabajadorEdit() Implements IServiceTrabajadores.TrabajadoresModificadosGetByDate
        Return MyBase.Channel.TrabajadoresModificadosGetByDate(fromDate)
    End Function
    
    Public Function BeginTrabajadoresModificadosGetByDate(ByVal fromDate As Date, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceTrabajadores.BeginTrabajadoresModificadosGetByDate
        Return MyBase.Channel.BeginTrabajadoresModificadosGetByDate(fromDate, callback, asyncState)
    End Function
    
    Public Function EndTrabajadoresModificadosGetByDate(ByVal result As System.IAsyncResult) As TrabajadorEdit() Implements IServiceTrabajadores.EndTrabajadoresModificadosGetByDate
        Return MyBase.Channel.EndTrabajadoresModificadosGetByDate(result)
    End Function
    
    ''' <summary>
    ''' Empresa travels as a Double here, unlike the Integer Empresa of AppArguments. Callers
    ''' holding an Integer company code are widened implicitly.
    ''' </summary>
    Public Function TrabajadorTarjetasGet(ByVal Empresa As Double, ByVal Trabajador As String, ByVal TipoLector As Integer) As String() Implements IServiceTrabajadores.TrabajadorTarjetasGet
        Return MyBase.Channel.TrabajadorTarjetasGet(Empresa, Trabajador, TipoLector)
    End Function
    
    ''' <summary>
    ''' The arguments are captured when Begin is called. Changing the caller's variables afterwards
    ''' does not affect the request.
    ''' </summary>
    Public Function BeginTrabajadorTarjetasGet(ByVal Empresa As Double, ByVal Trabajador As String, ByVal TipoLector As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceTrabajadores.BeginTrabajadorTarjetasGet
        Return MyBase.Channel.BeginTrabajadorTarjetasGet(Empresa, Trabajador, TipoLector, callback, asyncState)
    End Function
    
    Public Function EndTrabajadorTarjetasGet(ByVal result As System.IAsyncResult) As String() Implements IServiceTrabajadores.EndTrabajadorTarjetasGet
        Return MyBase.Channel.EndTrabajadorTarjetasGet(result)
    End Function
    
    ''' <summary>
    ''' The Boolean reply is passed straight through. Whether False means rejection or no change is
    ''' decided by the service, not by this proxy.
    ''' </summary>
    Public Function TrabajadorAddTarjeta(ByVal Nif As String, ByVal codigoTarjeta As String, ByVal TipoLector As Integer, ByVal soloUltima As Boolean) As Boolean Implements IServiceTrabajadores.TrabajadorAddTarjeta
        Return MyBase.Channel.TrabajadorAddTarjeta(Nif, codigoTarjeta, TipoLector, soloUltima)
    End Function
    
    Public Function BeginTrabajadorAddTarjeta(ByVal Nif As String, ByVal codigoTarjeta As String, ByVal TipoLector As Integer, ByVal soloUltima As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceTrabajadores.BeginTrabajadorAddTarjeta
        Return MyBase.Channel.BeginTrabajadorAddTarjeta(Nif, codigoTarjeta, TipoLector, soloUltima, callback, asyncState)
    End Function
    
    Public Function EndTrabajadorAddTarjeta(ByVal result As System.IAsyncResult) As Boolean Implements IServiceTrabajadores.EndTrabajadorAddTarjeta
        Return MyBase.Channel.EndTrabajadorAddTarjeta(result)
    End Function
    
    ''' <summary>
    ''' The date range goes to the service as two free-form strings. No parsing or format check
    ''' happens on this side, so a malformed date fails only on the service, if at all.
    ''' </summary>
    Public Function OcupacionByDepartamentos(ByVal Empresa As Double, ByVal Departamentos As String, ByVal FechaInicial As String, ByVal FechaFinal As String) As OcupacionHoras() Implements IServiceTrabajadores.OcupacionByDepartamentos
        Return MyBase.Channel.OcupacionByDepartamentos(Empresa, Departamentos, FechaInicial, FechaFinal)
    End Function
    
    ''' <summary>
    ''' Same argument order as the blocking form, with callback and asyncState appended last.
    ''' </summary>
    Public Function BeginOcupacionByDepartamentos(ByVal Empresa As Double, ByVal Departamentos As String, ByVal FechaInicial As String, ByVal FechaFinal As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceTrabajadores.BeginOcupacionByDepartamentos
        Return MyBase.Channel.BeginOcupacionByDepartamentos(Empresa, Departamentos, FechaInicial, FechaFinal, callback, asyncState)
    End Function
    
    Public Function EndOcupacionByDepartamentos(ByVal result As System.IAsyncResult) As OcupacionHoras() Implements IServiceTrabajadores.EndOcupacionByDepartamentos
        Return MyBase.Channel.EndOcupacionByDepartamentos(result)
    End Function
    
    ''' <summary>
    ''' The second argument is named Departamentos here too and is sent in the same position as in
    ''' OcupacionByDepartamentos. The value is forwarded exactly as given.
    ''' </summary>
    Public Function OcupacionBySecciones(ByVal Empresa As Double, ByVal Departamentos As String, ByVal FechaInicial As String, ByVal FechaFinal As String) As OcupacionHoras() Implements IServiceTrabajadores.OcupacionBySecciones
        Return MyBase.Channel.OcupacionBySecciones(Empresa, Departamentos, FechaInicial, FechaFinal)
    End Function
    
    Public Function BeginOcupacionBySecciones(ByVal Empresa As Double, ByVal Departamentos As String, ByVal FechaInicial As String, ByVal FechaFinal As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceTrabajadores.BeginOcupacionBySecciones
        Return MyBase.Channel.BeginOcupacionBySecciones(Empresa, Departamentos, FechaInicial, FechaFinal, callback, asyncState)
    End Function
    
    Public Function EndOcupacionBySecciones(ByVal result As System.IAsyncResult) As OcupacionHoras() Implements IServiceTrabajadores.EndOcupacionBySecciones
        Return MyBase.Channel.EndOcupacionBySecciones(result)
    End Function
    
    ''' <summary>
    ''' Same shape as the two other Ocupacion calls. Only the remote operation invoked differs.
    ''' </summary>
    Public Function OcupacionByCategorias(ByVal Empresa As Double, ByVal Departamentos As String, ByVal FechaInicial As String, ByVal FechaFinal As String) As OcupacionHoras() Implements IServiceTrabajadores.OcupacionByCategorias
        Return MyBase.Channel.OcupacionByCategorias(Empresa, Departamentos, FechaInicial, FechaFinal)
    End Function
    
    Public Function BeginOcupacionByCategorias(ByVal Empresa As Double, ByVal Departamentos As String, ByVal FechaInicial As String, ByVal FechaFinal As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceTrabajadores.BeginOcupacionByCategorias
        Return MyBase.Channel.BeginOcupacionByCategorias(Empresa, Departamentos, FechaInicial, FechaFinal, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Returns an OcupacionHoras array that may be Nothing or empty, depending on the reply.
    ''' </summary>
    Public Function EndOcupacionByCategorias(ByVal result As System.IAsyncResult) As OcupacionHoras() Implements IServiceTrabajadores.EndOcupacionByCategorias
        Return MyBase.Channel.EndOcupacionByCategorias(result)
    End Function
End Class

''' <summary>
''' Proxy for IServiceSalas with the same constructor choices and forwarding as
''' ServiceTrabajadoresClient. Most operations exchange data as single strings, whose layout is set
''' by the service and not checked here. It also offers file upload, where a RemoteFileInfo message
''' is built from three plain arguments and the typed response is dropped.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class ServiceSalasClient
    Inherits System.ServiceModel.ClientBase(Of IServiceSalas)
    Implements IServiceSalas
    
    ''' <summary>
    ''' Resolves the only configured endpoint for IServiceSalas. A configuration with two such
    ''' endpoints makes this overload throw.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Returns the raw string reply. Any parsing of the text is left to the caller.
    ''' </summary>
    Public Function Salas_VehiculosGet(ByVal grupo As Integer) As String Implements IServiceSalas.Salas_VehiculosGet
        Return MyBase.Channel.Salas_VehiculosGet(grupo)
    End Function
    
    Public Function BeginSalas_VehiculosGet(ByVal grupo As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceSalas.BeginSalas_VehiculosGet
        Return MyBase.Channel.BeginSalas_VehiculosGet(grupo, callback, asyncState)
    End Function
    
    Public Function EndSalas_VehiculosGet(ByVal result As System.IAsyncResult) As String Implements IServiceSalas.EndSalas_VehiculosGet
        Return MyBase.Channel.EndSalas_VehiculosGet(result)
    End Function
    
    ''' <summary>
    ''' The five filters are forwarded as plain strings in this exact order. Swapping two arguments
    ''' compiles but sends the wrong filter.
    ''' </summary>
    Public Function Salas_ConductoresGet(ByVal Empresas As String, ByVal Trabajadores As String, ByVal Departamentos As String, ByVal Secciones As String, ByVal Categorias As String) As String Implements IServiceSalas.Salas_ConductoresGet
        Return MyBase.Channel.Salas_ConductoresGet(Empresas, Trabajadores, Departamentos, Secciones, Categorias)
    End Function
    
    Public Function BeginSalas_ConductoresGet(ByVal Empresas As String, ByVal Trabajadores As String, ByVal Departamentos As String, ByVal Secciones As String, ByVal Categorias As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceSalas.BeginSalas_ConductoresGet
        Return MyBase.Channel.BeginSalas_ConductoresGet(Empresas, Trabajadores, Departamentos, Secciones, Categorias, callback, asyncState)
    End Function
    
    Public Function EndSalas_ConductoresGet(ByVal result As System.IAsyncResult) As String Implements IServiceSalas.EndSalas_ConductoresGet
        Return MyBase.Channel.EndSalas_ConductoresGet(result)
    End Function
    
    ''' <summary>
    ''' Takes no arguments, so each call fetches the service's full current answer.
    ''' </summary>
    Public Function Salas_IncidenciasGet() As String Implements IServiceSalas.Salas_IncidenciasGet
        Return MyBase.Channel.Salas_IncidenciasGet
    End Function
    
    Public Function BeginSalas_IncidenciasGet(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceSalas.BeginSalas_IncidenciasGet
        Return MyBase.Channel.BeginSalas_IncidenciasGet(callback, asyncState)
    End Function
    
    Public Function EndSalas_IncidenciasGet(ByVal result As System.IAsyncResult) As String Implements IServiceSalas.EndSalas_IncidenciasGet
        Return MyBase.Channel.EndSalas_IncidenciasGet(result)
    End Function
    
    ''' <summary>
    ''' Sub with no return value: it returns once the channel call completes, and errors surface as
    ''' exceptions.
    ''' </summary>
    Public Sub Salas_MarcajeAdd(ByVal value As String) Implements IServiceSalas.Salas_MarcajeAdd
        MyBase.Channel.Salas_MarcajeAdd(value)
    End Sub
    
    Public Function BeginSalas_MarcajeAdd(ByVal value As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceSalas.BeginSalas_MarcajeAdd
        Return MyBase.Channel.BeginSalas_MarcajeAdd(value, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Still must be called even though it returns nothing, because it is the only place an error
    ''' from BeginSalas_MarcajeAdd is rethrown.
    ''' </summary>
    Public Sub EndSalas_MarcajeAdd(ByVal result As System.IAsyncResult) Implements IServiceSalas.EndSalas_MarcajeAdd
        MyBase.Channel.EndSalas_MarcajeAdd(result)
    End Sub
    
    ''' <summary>
    ''' The member name contains ñ. It must stay spelled exactly as in IServiceSalas, or the
    ''' Implements clause no longer matches.
    ''' </summary>
    Public Function Salas_Campañas() As String Implements IServiceSalas.Salas_Campañas
        Return MyBase.Channel.Salas_Campañas
    End Function
    
    Public Function BeginSalas_Campañas(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceSalas.BeginSalas_Campañas
        Return MyBase.Channel.BeginSalas_Campañas(callback, asyncState)
    End Function
    
    Public Function EndSalas_Campañas(ByVal result As System.IAsyncResult) As String Implements IServiceSalas.EndSalas_Campañas
        Return MyBase.Channel.EndSalas_Campañas(result)
    End Function
    
    ''' <summary>
    ''' Returns the raw string reply without parsing.
    ''' </summary>
    Public Function Salas_SalasList() As String Implements IServiceSalas.Salas_SalasList
        Return MyBase.Channel.Salas_SalasList
    End Function
    
    Public Function BeginSalas_SalasList(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceSalas.BeginSalas_SalasList
        Return MyBase.Channel.BeginSalas_SalasList(callback, asyncState)
    End Function
    
    Public Function EndSalas_SalasList(ByVal result As System.IAsyncResult) As String Implements IServiceSalas.EndSalas_SalasList
        Return MyBase.Channel.EndSalas_SalasList(result)
    End Function
    
    ''' <summary>
    ''' The Integer Campaña is forwarded unchanged.
    ''' </summary>
    Public Function Salas_SalasCampaña(ByVal Campaña As Integer) As String Implements IServiceSalas.Salas_SalasCampaña
        Return MyBase.Channel.Salas_SalasCampaña(Campaña)
    End Function
    
    Public Function BeginSalas_SalasCampaña(ByVal Campaña As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceSalas.BeginSalas_SalasCampaña
        Return MyBase.Channel.BeginSalas_SalasCampaña(Campaña, callback, asyncState)
    End Function
    
    Public Function EndSalas_SalasCampaña(ByVal result As System.IAsyncResult) As String Implements IServiceSalas.EndSalas_SalasCampaña
        Return MyBase.Channel.EndSalas_SalasCampaña(result)
    End Function
    
    ''' <summary>
    ''' The period is sent as two Date values. Nothing here orders or validates them.
    ''' </summary>
    Public Function Salas_ReservasList(ByVal FechaIni As Date, ByVal FechaFin As Date) As String Implements IServiceSalas.Salas_ReservasList
        Return MyBase.Channel.Salas_ReservasList(FechaIni, FechaFin)
    End Function
    
    Public Function BeginSalas_ReservasList(ByVal FechaIni As Date, ByVal FechaFin As Date, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceSalas.BeginSalas_ReservasList
        Return MyBase.Channel.BeginSalas_ReservasList(FechaIni, FechaFin, callback, asyncState)
    End Function
    
    Public Function EndSalas_ReservasList(ByVal result As System.IAsyncResult) As String Implements IServiceSalas.EndSalas_ReservasList
        Return MyBase.Channel.EndSalas_ReservasList(result)
    End Function
    
    ''' <summary>
    ''' The whole content to update is sent as one string. Building that string correctly is up to
    ''' the caller.
    ''' </summary>
    Public Sub Salas_UpdateSalas(ByVal oSalas As String) Implements IServiceSalas.Salas_UpdateSalas
        MyBase.Channel.Salas_UpdateSalas(oSalas)
    End Sub
    
    Public Function BeginSalas_UpdateSalas(ByVal oSalas As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceSalas.BeginSalas_UpdateSalas
        Return MyBase.Channel.BeginSalas_UpdateSalas(oSalas, callback, asyncState)
    End Function
    
    Public Sub EndSalas_UpdateSalas(ByVal result As System.IAsyncResult) Implements IServiceSalas.EndSalas_UpdateSalas
        MyBase.Channel.EndSalas_UpdateSalas(result)
    End Sub
    
    ''' <summary>
    ''' Same pattern as Salas_UpdateSalas, sending the reservation data as one string.
    ''' </summary>
    Public Sub Salas_UpdateReservas(ByVal oReservas As String) Implements IServiceSalas.Salas_UpdateReservas
        MyBase.Channel.Salas_UpdateReservas(oReservas)
    End Sub
    
    Public Function BeginSalas_UpdateReservas(ByVal oReservas As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceSalas.BeginSalas_UpdateReservas
        Return MyBase.Channel.BeginSalas_UpdateReservas(oReservas, callback, asyncState)
    End Function
    
    Public Sub EndSalas_UpdateReservas(ByVal result As System.IAsyncResult) Implements IServiceSalas.EndSalas_UpdateReservas
        MyBase.Channel.EndSalas_UpdateReservas(result)
    End Sub
    
    ''' <summary>
    ''' The argument is forwarded as is. The returned string is whatever the service formats, with
    ''' no conversion to Date here.
    ''' </summary>
    Public Function GetFechaHora(ByVal value As String) As String Implements IServiceSalas.GetFechaHora
        Return MyBase.Channel.GetFechaHora(value)
    End Function
    
    Public Function BeginGetFechaHora(ByVal value As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceSalas.BeginGetFechaHora
        Return MyBase.Channel.BeginGetFechaHora(value, callback, asyncState)
    End Function
    
    Public Function EndGetFechaHora(ByVal result As System.IAsyncResult) As String Implements IServiceSalas.EndGetFechaHora
        Return MyBase.Channel.EndGetFechaHora(result)
    End Function
    
    ''' <summary>
    ''' Interface-facing form that takes and returns the message-contract types. It is hidden from
    ''' IntelliSense in favor of the three-argument overload below.
    ''' </summary>
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Function SubirFichero(ByVal request As RemoteFileInfo) As SubirFicheroResponse Implements IServiceSalas.SubirFichero
        Return MyBase.Channel.SubirFichero(request)
    End Function
    
    ''' <summary>
    ''' Packs the three arguments into a RemoteFileInfo and sends it through the interface method.
    ''' Lenght is taken from the caller, not from the stream, so nothing keeps it equal to the
    ''' stream's real length. The stream is not disposed here, so the caller keeps it until the call
    ''' returns.
    ''' </summary>
    Public Sub SubirFichero(ByVal FileName As String, ByVal Lenght As Integer, ByVal FileByteStream As System.IO.Stream)
        Dim inValue As RemoteFileInfo = New RemoteFileInfo()
        inValue.FileName = FileName
        inValue.Lenght = Lenght
        inValue.FileByteStream = FileByteStream
        ' The cast to IServiceSalas selects the interface-implementing SubirFichero and not this
        ' Sub. The SubirFicheroResponse it returns is discarded.
        CType(Me,IServiceSalas).SubirFichero(inValue)
    End Sub
    
    ''' <summary>
    ''' Asynchronous counterpart of the message-contract form, also hidden from IntelliSense.
    ''' </summary>
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Function BeginSubirFichero(ByVal request As RemoteFileInfo, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceSalas.BeginSubirFichero
        Return MyBase.Channel.BeginSubirFichero(request, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Builds the same RemoteFileInfo as the blocking overload and starts the upload. The stream
    ''' must stay open until EndSubirFichero has been called.
    ''' </summary>
    Public Function BeginSubirFichero(ByVal FileName As String, ByVal Lenght As Integer, ByVal FileByteStream As System.IO.Stream, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Dim inValue As RemoteFileInfo = New RemoteFileInfo()
        inValue.FileName = FileName
        inValue.Lenght = Lenght
        inValue.FileByteStream = FileByteStream
        Return CType(Me,IServiceSalas).BeginSubirFichero(inValue, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' It has a different public name because a public Sub EndSubirFichero with the same parameter
    ''' list exists below. Visual Basic cannot overload members that differ only in return type.
    ''' </summary>
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Function IServiceSalas_EndSubirFichero(ByVal result As System.IAsyncResult) As SubirFicheroResponse Implements IServiceSalas.EndSubirFichero
        Return MyBase.Channel.EndSubirFichero(result)
    End Function
    
    ''' <summary>
    ''' Completes the upload started by either BeginSubirFichero overload. It rethrows any error and
    ''' drops the SubirFicheroResponse.
    ''' </summary>
    Public Sub EndSubirFichero(ByVal result As System.IAsyncResult)
        CType(Me,IServiceSalas).EndSubirFichero(result)
    End Sub
End Class

''' <summary>
''' Proxy for IServiceMobile with the same constructor options and pass-through forwarding. Two
''' operations exchange the AppArguments and AppResult contracts defined above. Errors reported
''' inside an AppResult come back as normal return values, so callers must check IsError and
''' ErrNotLoggedIn. Only transport and fault errors are raised as exceptions.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class ServiceMobileClient
    Inherits System.ServiceModel.ClientBase(Of IServiceMobile)
    Implements IServiceMobile
    
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Credentials travel as a single string. How that string is composed is up to the caller and
    ''' the service, and the reply string is returned unparsed.
    ''' </summary>
    Public Function LoginApp(ByVal strUserPass As String) As String Implements IServiceMobile.LoginApp
        Return MyBase.Channel.LoginApp(strUserPass)
    End Function
    
    Public Function BeginLoginApp(ByVal strUserPass As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceMobile.BeginLoginApp
        Return MyBase.Channel.BeginLoginApp(strUserPass, callback, asyncState)
    End Function
    
    Public Function EndLoginApp(ByVal result As System.IAsyncResult) As String Implements IServiceMobile.EndLoginApp
        Return MyBase.Channel.EndLoginApp(result)
    End Function
    
    ''' <summary>
    ''' Takes no input and returns the service's date and time as a string, not a Date.
    ''' </summary>
    Public Function GetFechaHoraApp() As String Implements IServiceMobile.GetFechaHoraApp
        Return MyBase.Channel.GetFechaHoraApp
    End Function
    
    Public Function BeginGetFechaHoraApp(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceMobile.BeginGetFechaHoraApp
        Return MyBase.Channel.BeginGetFechaHoraApp(callback, asyncState)
    End Function
    
    Public Function EndGetFechaHoraApp(ByVal result As System.IAsyncResult) As String Implements IServiceMobile.EndGetFechaHoraApp
        Return MyBase.Channel.EndGetFechaHoraApp(result)
    End Function
    
    ''' <summary>
    ''' The reply's ResultObject can only hold types listed as KnownType on AppResult. Any other
    ''' type sent by the service makes this call throw during deserialization.
    ''' </summary>
    Public Function AccionPuerta(ByVal oArgs As AppArguments) As AppResult Implements IServiceMobile.AccionPuerta
        Return MyBase.Channel.AccionPuerta(oArgs)
    End Function
    
    ''' <summary>
    ''' oArgs is serialized when the call is started, so changes to it after Begin returns are not
    ''' sent.
    ''' </summary>
    Public Function BeginAccionPuerta(ByVal oArgs As AppArguments, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceMobile.BeginAccionPuerta
        Return MyBase.Channel.BeginAccionPuerta(oArgs, callback, asyncState)
    End Function
    
    Public Function EndAccionPuerta(ByVal result As System.IAsyncResult) As AppResult Implements IServiceMobile.EndAccionPuerta
        Return MyBase.Channel.EndAccionPuerta(result)
    End Function
    
    ''' <summary>
    ''' Same request and result contracts as AccionPuerta, sent to a different operation.
    ''' </summary>
    Public Function DoWorkApp(ByVal oArgs As AppArguments) As AppResult Implements IServiceMobile.DoWorkApp
        Return MyBase.Channel.DoWorkApp(oArgs)
    End Function
    
    Public Function BeginDoWorkApp(ByVal oArgs As AppArguments, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceMobile.BeginDoWorkApp
        Return MyBase.Channel.BeginDoWorkApp(oArgs, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' A successful End still returns an AppResult whose IsError may be True. It must be checked
    ''' apart from exceptions.
    ''' </summary>
    Public Function EndDoWorkApp(ByVal result As System.IAsyncResult) As AppResult Implements IServiceMobile.EndDoWorkApp
        Return MyBase.Channel.EndDoWorkApp(result)
    End Function
End Class

''' <summary>
''' Proxy for IServiceClub with the same constructor options and forwarding. Most calls return a raw
''' string. MariculaHaveAccess also returns two values through ByRef arguments, and in the
''' asynchronous form those values come back only through EndMariculaHaveAccess.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class ServiceClubClient
    Inherits System.ServiceModel.ClientBase(Of IServiceClub)
    Implements IServiceClub
    
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' The string is forwarded as is, and the string reply is returned unparsed.
    ''' </summary>
    Public Function CheckTarj(ByVal strTarj As String) As String Implements IServiceClub.CheckTarj
        Return MyBase.Channel.CheckTarj(strTarj)
    End Function
    
    Public Function BeginCheckTarj(ByVal strTarj As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceClub.BeginCheckTarj
        Return MyBase.Channel.BeginCheckTarj(strTarj, callback, asyncState)
    End Function
    
    Public Function EndCheckTarj(ByVal result As System.IAsyncResult) As String Implements IServiceClub.EndCheckTarj
        Return MyBase.Channel.EndCheckTarj(result)
    End Function
    
    ''' <summary>
    ''' The Integer Empresa here differs from the Double Empresa used by ServiceTrabajadoresClient.
    ''' The two cannot be swapped without conversion at the call site.
    ''' </summary>
    Public Function GetRecibos(ByVal Empresa As Integer, ByVal Trabajador As String, ByVal FechaIni As Date, ByVal FechaFin As Date) As String Implements IServiceClub.GetRecibos
        Return MyBase.Channel.GetRecibos(Empresa, Trabajador, FechaIni, FechaFin)
    End Function
    
    Public Function BeginGetRecibos(ByVal Empresa As Integer, ByVal Trabajador As String, ByVal FechaIni As Date, ByVal FechaFin As Date, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceClub.BeginGetRecibos
        Return MyBase.Channel.BeginGetRecibos(Empresa, Trabajador, FechaIni, FechaFin, callback, asyncState)
    End Function
    
    Public Function EndGetRecibos(ByVal result As System.IAsyncResult) As String Implements IServiceClub.EndGetRecibos
        Return MyBase.Channel.EndGetRecibos(result)
    End Function
    
    ''' <summary>
    ''' Each call sends one request. Calling it twice sends two requests, and whether the second is
    ''' treated as a duplicate is up to the service.
    ''' </summary>
    Public Function AddClubMarcaje(ByVal Empresa As Integer, ByVal Trabajador As String, ByVal TerminalId As String) As String Implements IServiceClub.AddClubMarcaje
        Return MyBase.Channel.AddClubMarcaje(Empresa, Trabajador, TerminalId)
    End Function
    
    Public Function BeginAddClubMarcaje(ByVal Empresa As Integer, ByVal Trabajador As String, ByVal TerminalId As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceClub.BeginAddClubMarcaje
        Return MyBase.Channel.BeginAddClubMarcaje(Empresa, Trabajador, TerminalId, callback, asyncState)
    End Function
    
    Public Function EndAddClubMarcaje(ByVal result As System.IAsyncResult) As String Implements IServiceClub.EndAddClubMarcaje
        Return MyBase.Channel.EndAddClubMarcaje(result)
    End Function
    
    ''' <summary>
    ''' Same idea as GetFechaHora in ServiceSalasClient but on this service's own endpoint. The two
    ''' results are not synchronized by this code.
    ''' </summary>
    Public Function GetClubFechaHora(ByVal value As String) As String Implements IServiceClub.GetClubFechaHora
        Return MyBase.Channel.GetClubFechaHora(value)
    End Function
    
    Public Function BeginGetClubFechaHora(ByVal value As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceClub.BeginGetClubFechaHora
        Return MyBase.Channel.BeginGetClubFechaHora(value, callback, asyncState)
    End Function
    
    Public Function EndGetClubFechaHora(ByVal result As System.IAsyncResult) As String Implements IServiceClub.EndGetClubFechaHora
        Return MyBase.Channel.EndGetClubFechaHora(result)
    End Function
    
    ''' <summary>
    ''' The method name is spelled MariculaHaveAccess and must stay that way to match the interface.
    ''' Result and IsError are in/out: their current values are sent, and the values from the reply
    ''' overwrite them when this call returns.
    ''' </summary>
    Public Function MariculaHaveAccess(ByVal Matricula As String, ByVal CamaraId As Integer, ByVal TipoMov As String, ByRef Result As String, ByRef IsError As Boolean) As Boolean Implements IServiceClub.MariculaHaveAccess
        Return MyBase.Channel.MariculaHaveAccess(Matricula, CamaraId, TipoMov, Result, IsError)
    End Function
    
    ''' <summary>
    ''' The ByRef Result and IsError are only sent as inputs here. Begin returns before the reply,
    ''' so these variables are not updated with the reply's values.
    ''' </summary>
    Public Function BeginMariculaHaveAccess(ByVal Matricula As String, ByVal CamaraId As Integer, ByVal TipoMov As String, ByRef Result As String, ByRef IsError As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceClub.BeginMariculaHaveAccess
        Return MyBase.Channel.BeginMariculaHaveAccess(Matricula, CamaraId, TipoMov, Result, IsError, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Result1 avoids a clash with the IAsyncResult parameter named result, because Visual Basic
    ''' identifiers are case-insensitive. The reply's string and error flag are written into Result1
    ''' and IsError.
    ''' </summary>
    Public Function EndMariculaHaveAccess(ByRef Result1 As String, ByRef IsError As Boolean, ByVal result As System.IAsyncResult) As Boolean Implements IServiceClub.EndMariculaHaveAccess
        Return MyBase.Channel.EndMariculaHaveAccess(Result1, IsError, result)
    End Function
    
    ''' <summary>
    ''' A single data string in, a single string out, both passed through unchanged.
    ''' </summary>
    Public Function CBHaveAccess(ByVal datos As String) As String Implements IServiceClub.CBHaveAccess
        Return MyBase.Channel.CBHaveAccess(datos)
    End Function
    
    Public Function BeginCBHaveAccess(ByVal datos As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements IServiceClub.BeginCBHaveAccess
        Return MyBase.Channel.BeginCBHaveAccess(datos, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' As with every End method here, it must be paired with BeginCBHaveAccess on the same proxy
    ''' instance.
    ''' </summary>
    Public Function EndCBHaveAccess(ByVal result As System.IAsyncResult) As String Implements IServiceClub.EndCBHaveAccess
        Return MyBase.Channel.EndCBHaveAccess(result)
    End Function
End Class
