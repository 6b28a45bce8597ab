' Sends password-recovery and travel and expense requests from the partial IxtaTec class to the
' webservice. Each method fills an AppArguments, passes it to CallFunction with a function code,
' and then either checks IsError or decompresses ResultString and parses it. List replies are
' split on "#" into records, and each record holding "|" and the right tag is handed to the Viaje
' or Gasto constructor. NotLoggedException is rethrown as it is, while other failures are wrapped
' in a WebserviceException that carries a method label. An expense image is uploaded in two steps:
' _sendFile first, then a function call carrying the returned file id.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile
Imports ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.BaseDatos
Imports ObleVex.UtilitiesLayer.Code
Imports ObleVex.UtilitiesLayer.Structures
Imports ObleVex.UtilitiesLayer.Structures.Ausencias
Imports ObleVex.UtilitiesLayer.Structures.Viajes
Imports ObleVex.UtilitiesLayer.CustomExceptions
Imports ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.Security
Imports ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.String

Namespace Lordanix.UtilitiesMobile.WS
    Partial Public Class IxtaTec
        Implements IDisposable


#Region "Public Enums/Strucs"
#End Region

#Region "Private Properties"
#End Region

#Region "Acceso a datos"

#End Region

#Region "Micro Acciones"

#End Region

#Region "Webservice Data"

#End Region

#Region "Webservice Utils"

#End Region

#Region "Webservice Access"

#End Region

#Region "Webservice Errors"

#End Region

#Region "Webservice Core"

#End Region

#Region "Webservice Data"
#End Region

#Region "Macro Acciones (Login)"
#End Region

#Region "Macro Acciones (Ausencias)"
#End Region

#Region "Macro Acciones (Horas)"
#End Region

#Region "Macro Acciones (Propuestas)"

#End Region

#Region "Macro Acciones (Viajes)"

        ''' <summary>
        ''' Asks the server to send a recovery code for UserName. Company is fixed at 0, the user
        ''' name travels in the Trabajador field, and FechaIni carries the current time. The result
        ''' is True whenever no exception is raised, so the method never returns False.
        ''' </summary>
        Public Async Function Recovery_SendToUser(UserName As String) As Task(Of Boolean)
            Try
                Dim args As New AppArguments
                args.Empresa = 0
                args.Trabajador = UserName
                args.FechaIni = Date.Now
                Dim res_ As AppResult = Await CallFunction(args, _EnumAppFunctions.F045_PWDRecoverySendToUser, False)
                If (res_.IsError) Then
                    Throw New Exception(res_.ResultString)
                End If
            Catch eNL As NotLoggedException
                ' Caught first so the general Exception handler below does not wrap it, which
                ' keeps the lost-session case visible to callers.
                Throw eNL
            Catch ex As Exception
                Throw New WebserviceException(ex.Message, ex, "Recovery_SendToUser", Nothing)
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Checks a recovery code sent in the Trabajador field. The reply is decompressed without a
        ''' prior IsError check, so a reply that is not compressed data fails inside
        ''' ZipDeCompress_NoBase64 and is wrapped.
        ''' </summary>
        Public Async Function Recovery_CheckCode(Code As String) As Task(Of Integer)
            Try
                Dim args As New AppArguments
                args.Empresa = 0
                args.Trabajador = Code
                args.FechaIni = Date.Now
                Dim res_ As AppResult = Await CallFunction(args, _EnumAppFunctions.F046_PWDRecoveryCheckCode, False)
                Dim zipDec As String = CompressionUtilities.ZipDeCompress_NoBase64(res_.ResultString)
                ' A plain "0" reply means the code was not found or has expired.
                If (zipDec = "0") Then
                    Throw New Exception("No se ha encontrado el código o el tiempo ha expirado. Por favor, vuelva a intentarlo.")
                Else
                    ' A reply starting with "1" is success. The integer after the first "|" is
                    ' returned, so "1|57" gives 57 and a bare "1" gives 0. A non-numeric part
                    ' makes CInt throw, and that error is wrapped below.
                    If zipDec.StartsWith("1") Then
                        If zipDec.Contains("|") Then
                            Return CInt(zipDec.Split("|"c)(1))
                        Else
                            Return 0
                        End If
                    Else
                        ' Any reply that starts with neither "0" nor "1" is treated as
                        ' unrecognised.
                        Throw New Exception("No se ha reconocido la respuesta del servidor")
                    End If
                End If
            Catch eNL As NotLoggedException
                Throw eNL
            Catch ex As Exception
                Throw New WebserviceException(ex.Message, ex, "Recovery_CheckCode", Nothing)
            End Try
        End Function

        ''' <summary>
        ''' Returns trips between FechaIni and FechaFin. EmpresaId is a Double and CInt rounds it to
        ''' an Integer, so 3.5 becomes 4 by banker's rounding. A value outside the Int32 range
        ''' throws OverflowException, which is wrapped.
        ''' </summary>
        Public Async Function Viajes_GetViajes(EmpresaId As Double, TrabajadorId As String, FechaIni As Date, FechaFin As Date) As Task(Of List(Of Viaje))
            Dim resultado As New List(Of Viaje)
            Try
                Dim args As New AppArguments
                args.Empresa = CInt(EmpresaId)
                args.Trabajador = TrabajadorId
                args.FechaIni = FechaIni
                args.FechaFin = FechaFin
                Dim res_ As AppResult = Await CallFunction(args, _EnumAppFunctions.F050_Viajes_GetViajes, False)

                Dim sRes As String = res_.ResultString

                ' An empty or whitespace reply yields an empty list rather than an error.
                If Not String.IsNullOrWhiteSpace(sRes) Then
                    Try
                        sRes = CompressionUtilities.ZipDeCompress_NoBase64(sRes)
                        ' A reply with no "#" yields an empty list, even if it holds one
                        ' well-formed record.
                        If Not String.IsNullOrWhiteSpace(sRes) AndAlso sRes.Contains("#") Then
                            Dim partes = sRes.Split("#"c)
                            For Each p In partes
                                ' Parts without "|" or without the "<Viaje>" tag are skipped. A
                                ' part whose constructor throws is dropped silently, so one bad
                                ' record does not lose the rest.
                                If p.Contains("|") Then
                                    Try
                                        If p.Contains("<Viaje>") Then
                                            Dim itm As New Viaje(p)
                                            ' The trip is stamped with the company and worker from
                                            ' the request, since these are set here and not taken
                                            ' from the parsed text.
                                            itm.EmpresaId = CInt(EmpresaId)
                                            itm.TrabajadorId = TrabajadorId
                                            resultado.Add(itm)
                                        End If
                                    Catch exItm As Exception

                                    End Try
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        ' Errors from decompressing or splitting get the "Err 02:" prefix. Because
                        ' this throw sits inside the outer Try, the outer handlers see it too.
                        Throw New WebserviceException("Err 02: " & ex.Message, ex, "Viajes_GetViajes", Nothing)
                    End Try
                End If

            Catch eNL As NotLoggedException
                Throw eNL
            Catch ex As Exception
                Throw New WebserviceException(ex.Message, ex, "Viajes_GetViajes", Nothing)
            End Try
            Return resultado
        End Function
        ''' <summary>
        ''' Returns the expenses of one trip. The trip id is converted to text, compressed and sent
        ''' as the only Datos element. Unlike trips, expenses are not stamped with company or worker
        ''' here.
        ''' </summary>
        Public Async Function Viajes_GetGastos(EmpresaId As Double, TrabajadorId As String, ViajeId As Integer) As Task(Of List(Of Gasto))
            Dim resultado As New List(Of Gasto)
            Try
                Dim args As New AppArguments
                args.Empresa = CInt(EmpresaId)
                args.Trabajador = TrabajadorId
                args.Datos = {CompressionUtilities.ZipCompress_NoBase64(CStr(ViajeId))}
                Dim res_ As AppResult = Await CallFunction(args, _EnumAppFunctions.F052_Viajes_GetGastos, False)

                Dim sRes As String = res_.ResultString

                If Not String.IsNullOrWhiteSpace(sRes) Then
                    Try
                        sRes = CompressionUtilities.ZipDeCompress_NoBase64(sRes)
                        If Not String.IsNullOrWhiteSpace(sRes) AndAlso sRes.Contains("#") Then
                            Dim partes = sRes.Split("#"c)
                            For Each p In partes
                                If p.Contains("|") Then
                                    Try
                                        ' Parsing follows the same skip rules as Viajes_GetViajes,
                                        ' keyed on the "<Gasto>" tag.
                                        If p.Contains("<Gasto>") Then
                                            resultado.Add(New Gasto(p))
                                        End If
                                    Catch exItm As Exception

                                    End Try
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        Throw New WebserviceException("Err 02: " & ex.Message, ex, "Viajes_GetGastos", Nothing)
                    End Try
                End If

            Catch eNL As NotLoggedException
                Throw eNL
            Catch ex As Exception
                Throw New WebserviceException(ex.Message, ex, "Viajes_GetGastos", Nothing)
            End Try
            Return resultado
        End Function

        ''' <summary>
        ''' Saves one expense. Company and worker come from the Gasto itself, and its
        ''' ToSerializedString output is compressed into the only Datos element. The method gives
        ''' True on success and raises WebserviceException otherwise.
        ''' </summary>
        Public Async Function Viajes_SetGasto(itm_gasto As Gasto) As Task(Of Boolean)
            Try
                Dim args As New AppArguments
                args.Empresa = itm_gasto.Empresa
                args.Trabajador = itm_gasto.TrabajadorId
                args.Datos = {CompressionUtilities.ZipCompress_NoBase64(itm_gasto.ToSerializedString())}
                Dim res_ As AppResult = Await CallFunction(args, _EnumAppFunctions.F053_Viajes_SetGasto, False)
                If (res_.IsError) Then
                    Throw New Exception(res_.ResultString)
                End If
            Catch eNL As NotLoggedException
                Throw eNL
            Catch ex As Exception
                Throw New WebserviceException(ex.Message, ex, "Viajes_SetGasto", Nothing)
            End Try
            Return True
        End Function
        ''' <summary>
        ''' Id travels in the Empresa field and the file's ContentType in the Trabajador field. CInt
        ''' throws OverflowException for an Id outside the Int32 range.
        ''' </summary>
        Public Async Function Viajes_SetGastoImagen(Id As Long, fichero As FilePicked) As Task(Of Boolean)
            Dim resultadoEnvio As AppResult = Nothing
            Try
                Dim args As New AppArguments
                args.Empresa = CInt(Id)
                args.Trabajador = fichero.ContentType

                ' The Base64 image text is compressed before upload.
                Dim sFichero As String = CompressionUtilities.ZipCompress_NoBase64(fichero.ImageBase64)
                Dim idFich As String = String.Empty
                ' Upload failures are swallowed and leave idFich empty, so the check below reports
                ' every upload failure with one fixed message.
                Try
                    idFich = Await _sendFile(sFichero)
                Catch ex As Exception
                End Try
                If String.IsNullOrWhiteSpace(idFich) Then
                    Throw New WebserviceException("Error 0x9933: No se pudo subir el fichero. Por favor, hable con su proveedor.", "Propuestas_UpdateJustificante", resultadoEnvio)
                End If
                ' Datos order is file name, uploaded file id, then gUsuario.SupervisoresOf.
                args.Datos = {fichero.NombreFichero, idFich, gUsuario.SupervisoresOf}

                ' The second call links the uploaded file id to the expense, and it only runs
                ' after a successful upload.
                resultadoEnvio = Await CallFunction(args, _EnumAppFunctions.F054_Viajes_SetGastoImg, False)
                If (resultadoEnvio.IsError) Then
                    Throw New WebserviceException(resultadoEnvio.ResultString, "Propuestas_UpdateJustificante", resultadoEnvio)
                End If
            Catch eNL As NotLoggedException
                Throw eNL
            Catch ex As Exception
                Throw New WebserviceException(ex.Message, ex, "Propuestas_UpdateJustificante", Nothing)
            End Try
            Return True

        End Function

#End Region

    End Class

End Namespace
