' Connects to a mobile backend in one of two ways: Conectar builds a WCF ServiceMobileClient over
' a BasicHttpBinding, and ConectarAPI stores a normalised REST base URL in AppBase and drops any
' WCF client. Notes_GetFromSupervisor fills AppArguments and passes them to CallFunction. It then
' hands the result string to ResultStringToListSolicitudes, which decompresses it, splits it into
' segments and parses each one into a Solicitud or a config flag. Failures reach the caller as
' WebserviceException. The nested classes are plain result and option holders, and Dispose aborts
' whatever Client is current.
Imports System.Collections.ObjectModel
Imports System.ServiceModel
Imports ObleVex.UtilitiesLayer.Code
Imports ObleVex.UtilitiesLayer.Interfaces
Imports ObleVex.UtilitiesLayer.ServiceModels
Imports ObleVex.UtilitiesLayer.Structures
Imports ObleVex.UtilitiesLayer.Structures.Reservas
Imports Newtonsoft.Json
Imports RestSharp
Imports SkiaSharp

Namespace Lordanix.UtilitiesMobile.WS
    Partial Public Class IxtaTec
        Implements IDisposable

        ''' <summary>
        ''' Set by Conectar and cleared by ConectarAPI and Dispose, so whichever connect call ran
        ''' last decides whether a WCF client exists.
        ''' </summary>
        Private WithEvents Client As ServiceMobileClient
        ''' <summary>
        ''' Default of 10000, read and written in this file only through TimeoutComunicaciones.
        ''' </summary>
        Private _timeout As Integer = 10000
        Private disposedValue As Boolean
        Public Event GetSalasReturned As GetSalasReturnedEventHandler
        Public Shared Event DebugMessage As DebugMessageEventHandler
        Public Event LoginComplete As LoginCompleteEventHandler

        ''' <summary>
        ''' Shared, so one value is held for every instance of the class.
        ''' </summary>
        Private Shared Property _login As String = ""
        Private Shared Property _pass As String = ""
        Public Property TimeoutComunicaciones As Integer
            Get
                Return _timeout
            End Get
            Set(value As Integer)
                _timeout = value
            End Set
        End Property

        Property LastresultadoLogin As ResultadosLogin
        Public Sub ConectarAPI(url As String)
            AppBase.HostWS = url
            ' The suffix check ignores case, so "/API/App" is kept as it is and nothing is
            ' appended.
            If Not url.ToLower.EndsWith("/api/app") AndAlso Not url.ToLower.EndsWith("/api/app/") Then
                If url.EndsWith("/") Then
                    url += "api/app"
                Else
                    url += "/api/app"
                End If
            End If

            If Not url.ToLower.StartsWith("http://") AndAlso Not url.ToLower.StartsWith("https://") Then
                url = "https://" + url
            End If
            ObleVex.UtilitiesLayer.Code.AppBase.urlAPI = url
            ' Drops the WCF client without calling Abort on it.
            Client = Nothing


        End Sub
        Public Sub Conectar(url As String, is_iOs As Boolean)
            Dim bindings As New BasicHttpBinding
            ' Raises the binding's received-message limit to 10000000 bytes so large replies are
            ' accepted.
            bindings.MaxReceivedMessageSize = 10000000

            'Conectándonos al servicio WCF
            If Not url.ToLower.EndsWith("/mobile") AndAlso Not url.ToLower.EndsWith("/mobile/") Then
                If url.EndsWith("/") Then
                    url += "Mobile"
                Else
                    url += "/Mobile"
                End If
            End If

            If Not url.ToLower.StartsWith("http://") AndAlso Not url.ToLower.StartsWith("https://") Then
                url = "http://" + url
            End If

            Dim _endpointAddress As New EndpointAddress(url)
            Client = New ServiceMobileClient(bindings, _endpointAddress)
        End Sub
        ''' <summary>
        ''' Returns True and leaves Client as it is.
        ''' </summary>
        Public Function DesConectar() As Boolean
            Try
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Returns an empty list when nothing parses. Err 01 and Err 02 overwrite errStr, while the
        ''' per-segment codes are appended with +=, so several messages can pile up in one call.
        ''' Input with no "#" yields an empty list and leaves errStr untouched.
        ''' </summary>
        Private Function ResultStringToListSolicitudes(strResult As String, Optional ByRef errStr As String = "") As List(Of ObleVex.UtilitiesLayer.Structures.Solicitud)
            ResultStringToListSolicitudes = New List(Of ObleVex.UtilitiesLayer.Structures.Solicitud)
            Dim originalResult As String = strResult
            Dim item As ObleVex.UtilitiesLayer.Structures.Solicitud
            Dim error_desc As String
            If Not String.IsNullOrWhiteSpace(strResult) Then

                strResult = CompressionUtilities.ZipDeCompress_NoBase64(strResult)

                If Not String.IsNullOrWhiteSpace(strResult) Then
                    If strResult.Contains("#") Then
                        ' Every piece from the split is visited, including empty pieces, so a
                        ' trailing "#" as in "x|y#" adds an empty segment that fails the "|" test
                        ' and appends Err 04.
                        Dim arrPrjs = strResult.Split("#")
                        For Each str_sol In arrPrjs
                            If str_sol.Contains("|") Then
                                Try
                                    error_desc = String.Empty

                                    Dim str_item As String = str_sol

                                    ' A segment is tried first as a Solicitud XML item; only when
                                    ' that item is empty is it read as a Config item.
                                    str_item = AppBase.zGetXmlItem(str_item, "Solicitud")
                                    If Not String.IsNullOrWhiteSpace(str_item) Then
                                        item = New ObleVex.UtilitiesLayer.Structures.Solicitud
                                        If item.FromSerialized(str_item, error_desc) Then
                                            ResultStringToListSolicitudes.Add(item)
                                        Else
                                            ' A Solicitud that fails to deserialise is skipped,
                                            ' and the list keeps the items that did parse.
                                            errStr += " Err 07 (" & error_desc & "): " & str_item
                                        End If
                                    Else
                                        str_sol = AppBase.zGetXmlItem(str_sol, "Config")
                                        If Not String.IsNullOrWhiteSpace(str_sol) Then
                                            Dim arrConfig = str_sol.Split("|")
                                            If arrConfig.Length >= 1 Then
                                                ' Only an exact "1" in the first pipe field turns
                                                ' the shared flag on; "0", "true" or an empty field
                                                ' turns it off.
                                                AppBase.SOL_WEB_SOLICITUD_EDITEXPIRED = arrConfig(0) = "1"
                                            End If
                                        Else
                                            'Proyecto incorrecto. Si viene vacio no debemos hacer nada.
                                            errStr += " Err 06"
                                        End If

                                    End If
                                Catch ex As Exception
                                    ' An exception in one segment is recorded and the loop moves
                                    ' on to the next segment.
                                    errStr += " Err 05: " & ex.Message
                                End Try
                            Else
                                errStr += " Err 04"
                            End If
                        Next
                    End If
                Else
                    errStr = " Err 02: " & originalResult
                End If
            Else
                errStr = " Err 01"
            End If
        End Function

        Protected Overridable Sub Dispose(disposing As Boolean)
            ' disposedValue makes later Dispose calls do nothing.
            If Not disposedValue Then
                If disposing Then
                    Client?.Abort()
                    Client = Nothing
                End If
                ' Covers the Dispose(False) path, where the branch above is skipped; any exception
                ' from Abort is swallowed.
                Try
                    Client.Abort()
                Catch ex As Exception
                End Try
                Client = Nothing
            End If
            disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub

        Public Class RestSendEventArgs
            Inherits EventArgs
            Public Property Url As String
            Public Property Metodo As String
            Public Property Str As String
            Public Property Result As String
        End Class

        Public Class Project_GetIniInfoResul
            Public Property oLista_PrjectIni As List(Of Project_Ini)
            Public Property oLista_PrjectField As List(Of Project_Field)
            Public Property oLista_PrjectIncid As List(Of Incidencia)
        End Class

        Public Class Reservas_GetReservasResul
            Public Property oLista_RecursoGruposs As ObservableCollection(Of RecursoGrupo)
            Public Property oLista_RecursosTipos As ObservableCollection(Of Recurso_Tipo)
            Public Property oLista_RecursosZonas As ObservableCollection(Of Recurso_Zona)
            Public Property oLista_Recursos As ObservableCollection(Of Recurso)
            Public Property oLista_Aforos As ObservableCollection(Of Recurso_TipoPlazaAforo)
            Public Property oLista_ReservasProx As ObservableCollection(Of Reserva)
            Public Property oLista_ReservasHistorico As ObservableCollection(Of Reserva)
        End Class

        Public Class Ws_vig_config
            Public Sub New()
            End Sub
            Public Property TipoValidacion As Integer

            Public Function IsActiveType(tipo As Ws_config_types) As Boolean
                ' Treats TipoValidacion as a bit mask; for example, with TipoValidacion = 5, a
                ' flag worth 4 gives 5 And 4 = 4 and returns True, while a flag worth 2 gives 0
                ' and returns False.
                Return (TipoValidacion And tipo) > 0
            End Function

        End Class


        Public Class GetAperturaPuertasResult
            Public Property Aperturas As List(Of PuertaApertura)
            Public Property Zonas As List(Of ZonaRele)
        End Class


        Public Class wsCaptureHuellaStatus
            Public Property UserId As Double
            Public Property iPaso As Integer
            Public Property Mensaje As String
            Public Property isError As Boolean
            Public Property isInfo As Boolean
            Public Property Finalizado As Boolean
        End Class


        ''' <summary>
        ''' UserId travels in the Empresa field of AppArguments.
        ''' </summary>
        Public Async Function Notes_GetFromSupervisor(ByVal UserId As Integer, ByVal fechaini As Date) As Task(Of List(Of Solicitud))
            Dim orr As String = String.Empty
            Try
                Dim objResult As AppResult
                Dim args As New AppArguments
                args.Empresa = UserId
                args.FechaIni = fechaini
                objResult = Await CallFunction(args, _EnumAppFunctions.F121_NOTAS_GetFromSupervisor, False)
                If objResult.IsError Then
                    Throw New WebserviceException(objResult.ResultString, "Notes_GetFromSupervisor", objResult)
                Else

                    ' Parse errors collected in orr are not returned, so the caller may receive a
                    ' partial or empty list with no sign of failure.
                    Return ResultStringToListSolicitudes(objResult.ResultString, orr)

                End If
            Catch noLog As NotLoggedException
                ' NotLoggedException and WebserviceException pass through unchanged, while any
                ' other exception is wrapped with the method name and no AppResult.
                Throw noLog
            Catch wsEx As WebserviceException
                Throw
            Catch ex As Exception
                Throw New WebserviceException(ex.Message, ex, "Notes_GetFromSupervisor", Nothing)
            End Try

        End Function
    End Class
End Namespace
