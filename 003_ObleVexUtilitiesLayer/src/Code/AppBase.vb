' Holds process-wide state as shared fields: device and logged-in user, selected worker and last
' worker list, connection settings, feature and mode flags, last GPS position, evacuation and
' two-factor state, and date limits. Code elsewhere writes these fields and reads them directly,
' with no locking or reset step in this class. ServerDateTime keeps only an offset from the local
' clock, so the server time advances without further calls. IsNumeric and zGetXmlItem are helpers
' that turn bad input into False or an empty string instead of throwing.
Imports ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS
Imports ObleVex.UtilitiesLayer.Structures
Imports ObleVex.UtilitiesLayer.Code
Imports ObleVex.UtilitiesLayer.Structures.Reservas

Namespace Code

    Public Class AppBase

        Public Shared DeviceId As String
        Public Shared gUsuario As UserAccount
        Public Shared AppType As Integer
        Public Shared TrabajadorSeleccionado As Trabajador
        Public Shared LastListOfTrabajadores As List(Of Trabajador)
        Public Shared VIG_RondasInfo As Structures.Vigilance.RondaInfo
        Public Shared VIG_RondasInfo_LastCall As DateTime

        Public Shared SOL_WEB_SOLICITUD_MINDAYS As Integer
        Public Shared SOL_WEB_SOLICITUD_EDITEXPIRED As Boolean

        Public Shared TipoCnn As Integer
        Public Shared urlAPI As String
        Public Shared HostWS As String
        Public Shared Modulos As String = String.Empty
        Public Shared Botones As String = String.Empty
        Public Shared SN As String = ""
        Public Shared bObligarGPS As Boolean = False
        Public Shared bPuedeCambiarPWD As Boolean = False
        Public Shared bErrorPosicion As Boolean = True
        Public Shared LastLatitud As Double = 0
        Public Shared LastLongitud As Double = 0
        Public Shared Tag_NotDataFound As String = String.Empty
        Public Shared HostSignal As String = String.Empty
        Public Shared LoggedIn As Boolean = False
        ''' <summary>
        ''' Seconds to add to the local clock to get server time; it is zero until ServerDateTime is
        ''' set, so reads before then return local time.
        ''' </summary>
        Private Shared _serverDesfase As Int64
        Public Shared RecursoGrupoSelected As Structures.Reservas.RecursoGrupo
        'Control Accesos - Incidencias
        Public Shared FiltroIncidencias As New List(Of Integer)

        'Evacuación
        Public Shared EvacuationOf As String
        Public Shared ModoEvacuacionOnline As Boolean = False

        'Doble factor de autentificacion
        Public Shared ModoDobleFactor As Boolean = False
        Public Shared DobleFactorPassed As Boolean = False

        Public Shared FechaIniLimit As DateTime? = Nothing
        Public Shared FechaFinLimit As DateTime? = Nothing

        Public Shared Property ServerDateTime As Date
            Get
                ' Example: set at local 10:00:00 with server 10:00:30 stores 30, so a read at
                ' local 11:00:00 returns 11:00:30.
                Return Date.Now.AddSeconds(_serverDesfase)
            End Get
            Set(value As Date)
                ' TotalSeconds is a Double, so the fraction is dropped when it is stored in the
                ' Int64 field.
                _serverDesfase = (value - Date.Now).TotalSeconds
            End Set
        End Property

        Public Shared IntegratorTipoProg As enumAppTypes

        ''' <summary>
        ''' None is -1; the following members take 0 to 3 in order.
        ''' </summary>
        Public Enum enumAppTypes
            None = -1
            Essentials
            Pymes
            Profesional
            Enterprise
        End Enum

        Public Shared Function IsNumeric(s As String) As Boolean
            Try
                Dim d As Double
                ' Parsing follows the current culture, so "1,5" and "1.5" can give different
                ' results.
                Return Double.TryParse(s, d)
            Catch ex As Exception
                Return False
            End Try
        End Function


        Public Shared TrabInfo_Show As Boolean = False
        Public Shared TrabInfo_Marcajes As String = String.Empty
        Public Shared TrabInfo_Minutos As Integer = 0
        Public Shared info_dep_sec As String = String.Empty
        Public Shared TrabInfo_fotoBase64 As String = String.Empty

        Public Shared Function zGetXmlItem(strXml As String, itemname As String) As String
            Dim ini As String = "<" & itemname & ">"
            Dim fin As String = "</" & itemname & ">"
            Dim contenido As String = ""

            ' Only the first opening and first closing tag are used, and tags with attributes do
            ' not match; if either tag is missing the result is "".
            If strXml.Contains(ini) And strXml.Contains(fin) Then
                Dim i1 As Integer = strXml.IndexOf(ini)
                Dim i2 As Integer = strXml.IndexOf(fin)
                Try
                    ' Example: "<a>5</a>" with "a" gives i1=0, start 3, i2=4, so one character,
                    ' "5". A closing tag placed before the opening tag gives a negative length,
                    ' which is caught and returns "".
                    contenido = strXml.Substring(i1 + ini.Length, i2 - (i1 + ini.Length))
                Catch ex As Exception
                    contenido = ""
                End Try
            End If

            Return contenido
        End Function

        Public Shared Solicitudes_HasEditMarcs As Boolean = True

        Public Shared ReadOnly Property CanShowTrabInfoMainPage As Boolean
            Get
                ' Needs integrator mode and a user with Empresa zero or more and a non-empty
                ' Trabajador.
                Return ModoIntegrator AndAlso gUsuario IsNot Nothing AndAlso gUsuario.Empresa >= 0 AndAlso Not String.IsNullOrEmpty(gUsuario.Trabajador)
            End Get
        End Property

        Public Shared ModoIntegrator As Boolean
    End Class



End Namespace
