' Defines two serializable data classes, TrabajadorEdit and OcupacionHoras, that
' DataContractSerializer reads and writes using the contract names in their DataContract
' attributes. Every public property only reads or writes its private backing field, with no
' checks, so any value passes through unchanged, including Nothing for strings. Both classes
' implement IExtensibleDataObject, so members in incoming data that the contract does not declare
' are kept in ExtensionData and written out again on the next serialization. TrabajadorEdit also
' carries its nested EstadoEdit enum through the Estado member.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Runtime.Serialization
Imports System.Xml.Serialization


<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="TrabajadorEdit", [Namespace]:="http://schemas.datacontract.org/2004/07/")>  _
Partial Public Class TrabajadorEdit
    Inherits Object
    Implements System.Runtime.Serialization.IExtensibleDataObject
    
    ''' <summary>
    ''' Filled by the serializer with undeclared incoming members and read back on output; code that
    ''' copies or rebuilds an instance must carry this field along, or those members are lost on the
    ''' round trip.
    ''' </summary>
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    ''' <summary>
    ''' Categoria, Departamento, Empresa and Seccion are numeric codes held as Double, each with a
    ''' matching *_Nombre string; each pair is set independently and nothing here keeps code and
    ''' name consistent.
    ''' </summary>
    Private CategoriaField As Double
    
    Private Categoria_NombreField As String
    
    Private DepartamentoField As Double
    
    Private Departamento_NombreField As String
    
    Private EmpresaField As Double
    
    Private Empresa_NombreField As String
    
    ''' <summary>
    ''' On a new instance this is Added, because Added is the enum's zero value.
    ''' </summary>
    Private EstadoField As TrabajadorEdit.EstadoEdit
    
    ''' <summary>
    ''' Unset Date fields hold Date.MinValue, and the serializer writes that value rather than
    ''' leaving the member out.
    ''' </summary>
    Private FechaAltaField As Date
    
    Private FechaBajaField As Date
    
    Private FechaEditField As Date
    
    Private NifField As String
    
    Private NombreField As String
    
    Private SeccionField As Double
    
    Private Seccion_NombreField As String
    
    ''' <summary>
    ''' Defaults to 0 and accepts any Integer, negatives included.
    ''' </summary>
    Private TarjetasCountField As Integer
    
    Private TrabajadorField As String
    
    ''' <summary>
    ''' Browsable(False) hides ExtensionData from property grids and designers; it stays a normal
    ''' public property in code.
    ''' </summary>
    <Global.System.ComponentModel.BrowsableAttribute(false)>  _
    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    ''' <summary>
    ''' DataMember with no Name uses the property name as the element name, so renaming any of these
    ''' properties changes what is serialized and breaks matching with the other side.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Categoria() As Double
        Get
            Return Me.CategoriaField
        End Get
        Set
            Me.CategoriaField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Categoria_Nombre() As String
        Get
            Return Me.Categoria_NombreField
        End Get
        Set
            Me.Categoria_NombreField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Departamento() As Double
        Get
            Return Me.DepartamentoField
        End Get
        Set
            Me.DepartamentoField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Departamento_Nombre() As String
        Get
            Return Me.Departamento_NombreField
        End Get
        Set
            Me.Departamento_NombreField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Empresa() As Double
        Get
            Return Me.EmpresaField
        End Get
        Set
            Me.EmpresaField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Empresa_Nombre() As String
        Get
            Return Me.Empresa_NombreField
        End Get
        Set
            Me.Empresa_NombreField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Estado() As TrabajadorEdit.EstadoEdit
        Get
            Return Me.EstadoField
        End Get
        Set
            Me.EstadoField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property FechaAlta() As Date
        Get
            Return Me.FechaAltaField
        End Get
        Set
            Me.FechaAltaField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property FechaBaja() As Date
        Get
            Return Me.FechaBajaField
        End Get
        Set
            Me.FechaBajaField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property FechaEdit() As Date
        Get
            Return Me.FechaEditField
        End Get
        Set
            Me.FechaEditField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Nif() As String
        Get
            Return Me.NifField
        End Get
        Set
            Me.NifField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Nombre() As String
        Get
            Return Me.NombreField
        End Get
        Set
            Me.NombreField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Seccion() As Double
        Get
            Return Me.SeccionField
        End Get
        Set
            Me.SeccionField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Seccion_Nombre() As String
        Get
            Return Me.Seccion_NombreField
        End Get
        Set
            Me.Seccion_NombreField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property TarjetasCount() As Integer
        Get
            Return Me.TarjetasCountField
        End Get
        Set
            Me.TarjetasCountField = value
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
    ''' The contract name includes the outer class name. EnumMember with no Value serializes each
    ''' member by its name, not its number, so renaming a member changes the data that is exchanged.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="TrabajadorEdit.EstadoEdit", [Namespace]:="http://schemas.datacontract.org/2004/07/")>  _
    Public Enum EstadoEdit As Integer
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Added = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Deleted = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Edited = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        TarjetaEdited = 3
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        FechaAltaBajaEdited = 4
    End Enum
End Class

<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="OcupacionHoras", [Namespace]:="http://schemas.datacontract.org/2004/07/")>  _
Partial Public Class OcupacionHoras
    Inherits Object
    Implements System.Runtime.Serialization.IExtensibleDataObject
    
    ''' <summary>
    ''' Same role as in TrabajadorEdit: stores members the contract does not declare, so they
    ''' survive deserialize-then-serialize.
    ''' </summary>
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    Private CantidadField As Integer
    
    Private DescriptionField As String
    
    ''' <summary>
    ''' Fecha, HoraIni and HoraFin are three independent Date values, and nothing checks that
    ''' HoraIni comes before HoraFin or that they fall on Fecha.
    ''' </summary>
    Private FechaField As Date
    
    Private HoraFinField As Date
    
    Private HoraIniField As Date
    
    Private IdField As Double
    
    ''' <summary>
    ''' A single String; any list structure inside it is left to the caller to build and parse.
    ''' </summary>
    Private TrabajadoresField As String
    
    <Global.System.ComponentModel.BrowsableAttribute(false)>  _
    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Cantidad() As Integer
        Get
            Return Me.CantidadField
        End Get
        Set
            Me.CantidadField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Description() As String
        Get
            Return Me.DescriptionField
        End Get
        Set
            Me.DescriptionField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Fecha() As Date
        Get
            Return Me.FechaField
        End Get
        Set
            Me.FechaField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property HoraFin() As Date
        Get
            Return Me.HoraFinField
        End Get
        Set
            Me.HoraFinField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property HoraIni() As Date
        Get
            Return Me.HoraIniField
        End Get
        Set
            Me.HoraIniField = value
        End Set
    End Property
    
    ''' <summary>
    ''' The identifier is a Double, like the numeric codes in TrabajadorEdit.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Id() As Double
        Get
            Return Me.IdField
        End Get
        Set
            Me.IdField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Trabajadores() As String
        Get
            Return Me.TrabajadoresField
        End Get
        Set
            Me.TrabajadoresField = value
        End Set
    End Property
End Class
