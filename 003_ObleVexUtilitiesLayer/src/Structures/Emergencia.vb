Imports System.ComponentModel
Imports ObleVex.UtilitiesLayer.Code
Imports ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile

Namespace Structures
    ''' <summary>
    ''' One person on the emergency roll call (record "Emergencia").
    ''' </summary>
    Public Class Emergencia
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Property Empresa As Integer
        Public Property Trabajador As String
        Public Property Nombre As String
        ''' <summary>
        ''' Application where the person was last seen: 0 presence (P), 1 access (A), 2 visits (V).
        ''' </summary>
        Public Property App As Integer
        ''' <summary>
        ''' Last entry as dd/MM/yyyy HH:mm, or empty.
        ''' </summary>
        Public Property LastEntrada As String
        Public Property GrupoEvacuacionId As Integer?
        Public Property GrupoEvacuacionName As String
        ''' <summary>
        ''' Mark held by the server in online evacuation mode.
        ''' </summary>
        Public Property EvacStatus As Boolean

        Dim _selected As Boolean
        Public Property selected As Boolean
            Get
                Return _selected
            End Get
            Set(value As Boolean)
                If value <> _selected Then
                    _selected = value
                    OnPropertyChanged("selected")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Key that keeps a person's mark on this device; it holds no "#".
        ''' </summary>
        Public ReadOnly Property clave As String
            Get
                Return $"{Empresa}|{Trabajador}|{App}"
            End Get
        End Property

        Public ReadOnly Property AppInicial As String
            Get
                Select Case App
                    Case 0 : Return "P"
                    Case 1 : Return "A"
                    Case 2 : Return "V"
                    Case Else : Return String.Empty
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Fields in order: Empresa, Trabajador, Nombre, App, last entry (yyyyMMddHHmmss or empty),
        ''' evacuation group id (empty for none), EvacStatus ("1" or "0").
        ''' </summary>
        Public Sub FromSerialized(ByVal strSerialized As String)
            If Not String.IsNullOrWhiteSpace(strSerialized) Then
                strSerialized = AppBase.zGetXmlItem(strSerialized, "Emergencia")
                If strSerialized.Contains("|") Then
                    Dim aux As String() = strSerialized.Split("|"c)
                    Me.Empresa = CInt(aux(0))
                    Me.Trabajador = aux(1)
                    Me.Nombre = aux(2)
                    Me.App = CInt(aux(3))
                    If String.IsNullOrWhiteSpace(aux(4)) Then
                        Me.LastEntrada = String.Empty
                    Else
                        Me.LastEntrada = MyUtilities.StringToFecha(aux(4)).ToString("dd/MM/yyyy HH:mm")
                    End If
                    If String.IsNullOrWhiteSpace(aux(5)) Then
                        Me.GrupoEvacuacionId = Nothing
                    Else
                        Me.GrupoEvacuacionId = CInt(aux(5))
                    End If
                    Me.EvacStatus = aux(6) = "1"
                End If
            End If
        End Sub

        Public Sub OnPropertyChanged(ByVal PropertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
        End Sub
    End Class
End Namespace
