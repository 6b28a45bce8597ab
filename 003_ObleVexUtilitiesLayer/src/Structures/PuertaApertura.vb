Imports ObleVex.UtilitiesLayer.Code

Namespace Structures
    ''' <summary>
    ''' A door the user may open, as listed by GetAperturaPuertas (record "puerta").
    ''' </summary>
    Public Class PuertaApertura
        Public Property IdPuerta As Integer
        Public Property IdPlaca As Integer
        Public Property IdPinRele As Integer
        Public Property Args As Integer
        Public Property Nombre As String
        Public Property Latitud As Double
        Public Property Longitud As Double
        Public Property Calendario As String
        Public Property CalendarioName As String
        ''' <summary>
        ''' Metres from the door within which it may be opened.
        ''' </summary>
        Public Property DistanciaMax As Double
        Public Property Tipo As Integer
        Public Property Zona As String
        ''' <summary>
        ''' Metres from the device to the door: 0 when GPS is not required, -1 when it is required
        ''' but no position is known.
        ''' </summary>
        Public Property Distancia As Double

        Public ReadOnly Property ButtonVisible As Boolean
            Get
                Return Not AppBase.bObligarGPS OrElse (Distancia >= 0 AndAlso Distancia <= DistanciaMax)
            End Get
        End Property

        Public ReadOnly Property DistanciaString As String
            Get
                If Distancia < 0 Then Return "Sin posición GPS"
                If Not AppBase.bObligarGPS Then Return String.Empty
                Return String.Format("{0:0} m (máx. {1:0} m)", Distancia, DistanciaMax)
            End Get
        End Property

        Public ReadOnly Property ColorDistancia As Xamarin.Forms.Color
            Get
                Return If(ButtonVisible, Xamarin.Forms.Color.DarkGreen, Xamarin.Forms.Color.Red)
            End Get
        End Property

        Public ReadOnly Property ButtonImage As String
            Get
                Return "acc_closed.png"
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Nombre
        End Function
    End Class
End Namespace
