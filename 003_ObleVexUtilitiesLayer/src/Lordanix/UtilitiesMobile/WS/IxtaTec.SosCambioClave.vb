' Sends an SOS alert for a guard and changes passwords through the shared CallFunction web-service
' call. Both methods fill an AppArguments, await CallFunction with a function code and turn an
' error result into a WebserviceException. NotLoggedException is rethrown unchanged and other
' failures are wrapped. ChangePWD picks a worker, user-id or EssentialsId request; only the
' EssentialsId request stores the new plain password in _pass.
Imports System.Net.Http

Imports RestSharp

Imports SkiaSharp

Imports ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS2
Imports ObleVex.UtilitiesLayer.Code

Namespace Lordanix.UtilitiesMobile.WS
Partial Public Class IxtaTec
    Implements IDisposable

#Region "Llamadas síncronas a WebService"
    ''' <summary>
    ''' Sends the company and guard code with F015_SOS and returns True when the result carries no
    ''' error.
    ''' </summary>
    Public Async Function SET_SOS(Empresa As Integer, Vigilante As String) As Task(Of Boolean)
        Try
            Dim args As New AppArguments
            args.Empresa = Empresa
            args.Trabajador = Vigilante
            Dim res As AppResult = Await CallFunction(args, _EnumAppFunctions.F015_SOS, False)
            If res.IsError Then
                Throw New WebserviceException(res.ResultString, "SET_SOS", res)
            End If

            Return True

        Catch ex2 As NotLoggedException
            ' Caught ahead of the general handler so callers can still tell a lost session from
            ' other failures.
            Throw ex2
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, "GetVigConfig")
        End Try
    End Function

    Public Async Function ChangePWD(ByVal IsTrabajador As Boolean, ByVal OldPwd As String, ByVal NewPWD As String, Optional ByVal UserId As Integer? = Nothing,
                                    Optional ByVal Empresa As Integer? = Nothing, Optional ByVal Trabajador As String = "", Optional ByVal EssentialsId As String = "",
                                    Optional ByVal CodeRecovery As String = "") As Task(Of Integer)
        Try
            ' Keeps the plain new password, because NewPWD is replaced by its compressed form
            ' before _pass is set.
            Dim newPassPlain As String = NewPWD
            Dim args As New AppArguments

            ' Both passwords are required on every path, so blank or whitespace-only values fail
            ' before any call.
            If String.IsNullOrWhiteSpace(OldPwd) OrElse String.IsNullOrWhiteSpace(NewPWD) Then
                Throw New Exception("Parámetros incorrectos")
            End If

            ' For example, IsTrabajador True with Empresa Nothing skips this branch and falls to
            ' the EssentialsId check.
            If (IsTrabajador AndAlso Empresa.HasValue AndAlso Not String.IsNullOrWhiteSpace(Trabajador)) OrElse
               (Not IsTrabajador AndAlso UserId.HasValue) Then
                OldPwd = CompressionUtilities.ZipCompress_NoBase64(OldPwd)
                NewPWD = CompressionUtilities.ZipCompress_NoBase64(NewPWD)

                ' Four slots hold the mode flag "1" or "0", the old password, the new password and
                ' the recovery code; every slot but the flag is compressed.
                args.Datos = New String(3) {}
                args.Datos(0) = If(IsTrabajador, "1", "0")
                args.Datos(1) = OldPwd
                args.Datos(2) = NewPWD
                args.Datos(3) = CompressionUtilities.ZipCompress_NoBase64(CodeRecovery)

                If IsTrabajador Then
                    args.Empresa = Empresa.Value
                    args.Trabajador = Trabajador
                Else
                    ' In user mode the user id travels in the Empresa field.
                    args.Empresa = UserId.Value
                End If

                Dim res As AppResult = Await CallFunction(args, _EnumAppFunctions.F017_ChangeUserPWD, False)
                If res.IsError Then
                    Throw New WebserviceException(res.ResultString, "ChangePWD", res)
                End If
            ElseIf Not String.IsNullOrWhiteSpace(EssentialsId) Then
                OldPwd = CompressionUtilities.ZipCompress_NoBase64(OldPwd)
                NewPWD = CompressionUtilities.ZipCompress_NoBase64(NewPWD)
                ' This form has three slots and no recovery code, and the flag is always "0".
                args.Datos = New String(2) {}
                args.Datos(0) = "0"
                args.Datos(1) = OldPwd
                args.Datos(2) = NewPWD

                ' Empresa -1 with the EssentialsId in Trabajador marks this request form.
                args.Empresa = -1
                args.Trabajador = EssentialsId

                Dim res As AppResult = Await CallFunction(args, _EnumAppFunctions.F017_ChangeUserPWD, False)
                If res.IsError Then
                    Throw New WebserviceException(res.ResultString, "ChangePWD", res)
                End If
                _pass = newPassPlain
            Else
                Throw New Exception("Parámetros incorrectos.02")
            End If

            ' Every successful path returns -1, and failures only surface as exceptions.
            Return -1
        Catch ex2 As NotLoggedException
            Throw ex2
        Catch ex As Exception
            Throw New WebserviceException(ex.Message, ex, "ChangePWD")
        End Try
    End Function

#End Region

End Class
End Namespace
