' Client-side web calls for proposal requests: listing the available reasons, fetching a request
' by id, submitting a new request and attaching a supporting file to an existing one. Each public
' method fills an AppArguments with company, worker and a Datos string array, sends it through
' CallFunction under one function code, and turns an error result into a WebserviceException.
' NotLoggedException is rethrown unchanged while any other exception is wrapped, so callers can
' still tell a lost session apart. Attaching a file first uploads it in chunks through _sendFile,
' then passes the string the server returns to the attach call.
Option Strict On
Option Explicit On

Imports ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS
Imports ObleVex.UtilitiesLayer.Code
Imports ObleVex.UtilitiesLayer.Structures
Imports System.Threading.Tasks


Namespace Lordanix.UtilitiesMobile
Namespace WS

Partial Public Class IxtaTec
  Implements IDisposable


#Region "Web Methods"
  Public Async Function Propuestas_GetMotivos() As Task(Of List(Of Propuestas_Motivos))
    Dim ListOfItems As New List(Of Propuestas_Motivos)
    Try
      Dim arguments = New AppArguments()
      ' The company is read inside its own Try, so if the current user cannot supply it, company 0
      ' is sent instead of failing the call.
      Try
        arguments.Empresa = AppBase.gUsuario.Empresa
      Catch ex As Exception
        arguments.Empresa = 0
      End Try

      Dim result = Await CallFunction(arguments, _EnumAppFunctions.F106_SOL_GetMotivos, False)
      If result.IsError Then
        'Manejar el error aqui
        Throw New WebserviceException(result.ResultString, NameOf(Propuestas_GetMotivos), result)
      Else
        Dim DataString As String = result.ResultString
        If Not String.IsNullOrWhiteSpace(DataString) Then
          ' The payload arrives compressed and is decompressed before parsing; a blank result
          ' simply leaves the list empty.
          DataString = CompressionUtilities.ZipDeCompress_NoBase64(DataString)
          ' Records are separated by '#', so a payload without any '#' yields no items, even if it
          ' holds one record.
          If Not String.IsNullOrWhiteSpace(DataString) AndAlso DataString.Contains("#") Then
            For Each item As String In DataString.Split("#"c)
              ' Codigo y descripcion
              If item.Contains("|"c) Then
                ' Only records containing '|' get here; each is reduced through
                ' AppBase.zGetXmlItem with the "Motivo" key before its fields are split.
                Try
                  item = AppBase.zGetXmlItem(item, "Motivo")
                  If Not String.IsNullOrWhiteSpace(item) Then
                    Dim nuevo_motivo = New Propuestas_Motivos()
                    If item.Contains("|"c) Then
                      ' Fields are id, name and optionally three integer flags where nonzero means
                      ' True; for example "7|Medical|1|0|1" gives MotivoId 7, Nombre "Medical",
                      ' Mostrar_PorHoras True, Mostrar_CantHoras False and Mostrar_HorasManuales
                      ' True.
                      Dim parts() As String = item.Split("|"c)
                      Try
                        nuevo_motivo.MotivoId = CInt(parts(0))
                        nuevo_motivo.Nombre = parts(1)
                        If parts.Length > 2 Then
                          nuevo_motivo.Mostrar_PorHoras = CInt(parts(2)) <> 0
                          nuevo_motivo.Mostrar_CantHoras = CInt(parts(3)) <> 0
                          nuevo_motivo.Mostrar_HorasManuales = CInt(parts(4)) <> 0
                        End If
                        ' Records with a blank name are dropped, and a record whose fields fail to
                        ' convert is skipped by the empty Catch, so one bad record does not
                        ' discard the others.
                        If Not String.IsNullOrWhiteSpace(nuevo_motivo.Nombre) Then
                          ListOfItems.Add(nuevo_motivo)
                        End If
                      Catch ex As Exception
                      End Try
                    End If
                  End If
                Catch ex As Exception
                  Dim s_ex = "Err 03: " & ex.Message
                End Try
              End If
            Next
          End If
        End If
      End If
    Catch ex As NotLoggedException
      Throw ex
    Catch ex As Exception
      Throw New WebserviceException(ex.Message, ex, NameOf(Propuestas_GetMotivos), Nothing)
    End Try
    Return ListOfItems
  End Function

  Public Async Function Propuestas_GetPropuesta(IdSolicitud As Long) As Task(Of List(Of Solicitud))
    Dim answer As List(Of Solicitud)
    Try
      Dim strresult As String = String.Empty
      Dim arguments = New AppArguments()
      arguments.Empresa = CInt(IdSolicitud)
      ' Datos is a one-element array carrying the id as text.
      arguments.Datos = New String(0) {}
      arguments.Datos(0) = CStr(IdSolicitud)

      Dim result = Await CallFunction(arguments, _EnumAppFunctions.F107_SOL_GetPropuesta, False)
      If result.IsError Then
        'Manejar el error aqui
        Throw New WebserviceException(result.ResultString, NameOf(Propuestas_GetPropuesta), result)
      Else
        Dim ResultString As String = result.ResultString
        ' The list returned comes from ResultStringToListSolicitudes, which receives the raw
        ' result string and strresult.
        answer = ResultStringToListSolicitudes(ResultString, strresult)
      End If
    Catch ex As NotLoggedException
      Throw ex
    Catch ex As Exception
      Throw New WebserviceException(ex.Message, ex, "GetVigConfig", Nothing)
    End Try
    Return answer
  End Function

  Public Async Function Propuestas_AddNew(sol As Solicitud) As Task(Of Boolean)
    Try

      Dim arguments = New AppArguments()
      arguments.Datos = New String(1) {}
      arguments.Empresa = AppBase.gUsuario.Empresa
      arguments.Trabajador = AppBase.gUsuario.Trabajador

      ' For hourly requests the date part of ApplyDateStart is combined with the times in HoraIni
      ' and HoraFin to build the real start and end.
      If sol.ByHours = True Then
        Dim newDayStart As DateTime = sol.ApplyDateStart.Value
        Dim newDayEnd As DateTime? = sol.ApplyDateEnd

        ' When both times hold their default value, the request becomes a whole-day one and its
        ' dates are kept as given.
        If sol.HoraIni = Nothing AndAlso sol.HoraFin = Nothing Then
          sol.ByHours = False
        Else
          newDayStart = New DateTime(newDayStart.Year,
                                     newDayStart.Month,
                                     newDayStart.Day,
                                     sol.HoraIni.Hour,
                                     sol.HoraIni.Minute,
                                     sol.HoraIni.Second)
          ' The end takes the start's date, so the computed range never spans more than one day.
          newDayEnd = New DateTime(newDayStart.Year,
                                   newDayStart.Month,
                                   newDayStart.Day,
                                   sol.HoraFin.Hour,
                                   sol.HoraFin.Minute,
                                   sol.HoraFin.Second)

          ' Keeps the end from preceding the start; HoraIni 18:00 with HoraFin 09:00 gives a
          ' zero-length range at 18:00.
          If newDayEnd < newDayStart Then newDayEnd = newDayStart
        End If
        sol.ApplyDateStart = newDayStart
        sol.ApplyDateEnd = newDayEnd
      End If

      ' The supervisor chain is set on the request before serializing, so it travels inside
      ' Datos(0).
      sol.NextSupervisor = AppBase.gUsuario.SupervisoresOf
      arguments.Datos(0) = sol.ToSerializedString()
      ' Datos(1) sends the user's DirectAccept flag as "1" or "0".
      arguments.Datos(1) = If(AppBase.gUsuario.DirectAccept, "1", "0")

      Dim result = Await CallFunction(arguments, _EnumAppFunctions.F108_SOL_AddNew, False)
      If result.IsError Then
        'Manejar el error aqui
        Throw New WebserviceException(result.ResultString, NameOf(Propuestas_AddNew), result)
      End If
    Catch ex As NotLoggedException
      Throw ex
    Catch ex As Exception
      Throw New WebserviceException(ex.Message, ex, "GetVigConfig", Nothing)
    End Try

    ' True is reached only when nothing was thrown; failures surface as exceptions, never as
    ' False.
    Return True
  End Function

  ''' <summary>
  ''' Sends the string in 10000-character chunks, each call carrying the string the previous call
  ''' returned (empty at first), and returns the last one; 25000 characters take three calls of
  ''' 10000, 10000 and 5000, while empty input makes no call and returns an empty string.
  ''' </summary>
  Private Async Function _sendFile(str_File As String) As Task(Of String)
    Dim str_Tmp As String = String.Empty
    Dim strfile = str_File

    While strfile.Length > 0
      Dim argsTrozo = New AppArguments()
      argsTrozo.Datos = New String(1) {}
      argsTrozo.Datos(0) = str_Tmp
      If strfile.Length <= 10000 Then
        argsTrozo.Datos(1) = strfile
        strfile = String.Empty
      Else
        argsTrozo.Datos(1) = strfile.Substring(0, 10000)
        strfile = strfile.Substring(10000)
      End If


      Dim resultadoTrozo = Await CallFunction(argsTrozo, _EnumAppFunctions.F111_SOL_UploadFile, False)
      ' Any failed chunk stops the upload at once.
      If resultadoTrozo.IsError Then Throw New WebserviceException(resultadoTrozo.ResultString, NameOf(_sendFile), resultadoTrozo)
      str_Tmp = resultadoTrozo.ResultString
    End While

    Return str_Tmp
  End Function

  Public Async Function Propuestas_UpdateJustificante(Id As Long, fichero As FilePicked) As Task(Of Boolean)
    Try
      Dim resultado As AppResult

      Dim arguments = New AppArguments()
      arguments.Empresa = CInt(Id)
      ' Id travels in the Empresa field and the file's content type in the Trabajador field.
      arguments.Trabajador = fichero.ContentType

      Dim ficherototalBase64 = CompressionUtilities.ZipCompress_NoBase64(fichero.ImageBase64)
      Dim fichero_server As String = String.Empty

      ' Upload errors are swallowed here and show up as an empty server string, which the check
      ' below turns into an exception.
      Try
        fichero_server = Await _sendFile(ficherototalBase64)
      Catch ex As Exception
      End Try

      If String.IsNullOrWhiteSpace(fichero_server) Then
        Throw New WebserviceException("Error 0x9925: No se pudo subir el fichero. Por favor, hable con su proveedor.", NameOf(Propuestas_UpdateJustificante), resultado)
      End If

      arguments.Datos = New String(2) {}
      arguments.Datos(0) = fichero.NombreFichero
      arguments.Datos(1) = fichero_server
      ' The third field carries the current user's supervisor chain alongside the file name and
      ' the uploaded file's server string.
      arguments.Datos(2) = AppBase.gUsuario.SupervisoresOf

      resultado = Await CallFunction(arguments, _EnumAppFunctions.F109_SOL_AddJustificante, False)
      If resultado.IsError Then
        'Manejar el error aqui
        Throw New WebserviceException(resultado.ResultString, NameOf(Propuestas_UpdateJustificante), resultado)
      End If
    Catch ex As NotLoggedException
      Throw ex
    Catch ex As Exception
      Throw New WebserviceException(ex.Message, ex, NameOf(Propuestas_UpdateJustificante), Nothing)
    End Try

    Return True
  End Function
#End Region


End Class

End Namespace
End Namespace
