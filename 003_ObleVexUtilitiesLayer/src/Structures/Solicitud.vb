' Holds one request record for binding to a list view. Raw fields are filled from a pipe-delimited
' text wrapped in Solicitud tags, and read-only properties turn them into display text, colours,
' image names and button visibility. FromSerialized reads fields by fixed position and
' ToSerializedString writes them in the same order, so a field added to one must be added at the
' same index in the other. The day-based properties each recompute from ApplyDateStart against the
' current clock whenever they are read, using limits from AppBase. Of the settable properties,
' only LeftVisible raises PropertyChanged.
Imports System.ComponentModel
Imports System.Text
Imports ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile
Imports ObleVex.UtilitiesLayer.Code

Namespace Structures
Public Class Solicitud
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Serialized only when its text is numeric and greater than zero; otherwise an empty field is
    ''' written.
    ''' </summary>
    Public Property IdParent As String
    Public Property NextSupervisor As String
    Public Property PorRevisar As Boolean
    ''' <summary>
    ''' Parsed as -1 when its field is empty.
    ''' </summary>
    Public Property RespuestaBySupervisor As Long

    Public Property Count As Integer
    Public Property Vista As Short
    Public Property Estado As Estado_Solicitud
    Public Property SupervisorName As String
    Public Property LastRevisionBySupervisor As Long
    Public Property ByHours As Boolean
    ''' <summary>
    ''' Free text of the applied period, in the form "dd/MM/yyyy - dd/MM/yyyy" in the sample data;
    ''' it is copied as-is and never parsed.
    ''' </summary>
    Public Property GetApplyDate As String
    Public Property Pendientes As Integer
    Public Property Mensaje As String
    Public Property ApplyDateStart As DateTime?
    Public Property EmpresaName As String
    Public Property TipoDesc As String
    Public Property Tipo As Integer
    Public Property Fecha As DateTime
    Public Property Nombre As String
    Public Property Productor As String
    Public Property Empresa As Double
    Public Property Id As Long
    Public Property ApplyDateEnd As DateTime?

    Public Property HoraIni As DateTime
    Public Property HoraFin As DateTime

    Public Property Orden As Integer

    Public Property NotaFinalizada As Boolean  ' Para indicar que nota esta concluida y no se puede contestar

    Public Property IsItemSupervisor As Boolean  ' Para indicar que item es un supervisor
    Public Property ExisteDocumento As Boolean  ' Para indicar si la solicitud ha existido algun documentos

    Public Property RequiereDoc As Boolean   ' Para indicar que la solicitud requiere documento
    Public Property AsignadoA As String      ' Cadena con el nombre de los adjuntos a la solicitud y se sabe a quien pertenece


    ''' <summary>
    ''' Values are stored and serialized as integers, so the numbers themselves, including the gaps
    ''' at 9, 10, 20 and 21, must stay stable.
    ''' </summary>
    Public Enum Estado_Solicitud
        Espera = 0
        Anulada = 1
        PendienteDoc = 2
        RevisarDoc = 3
        Aceptada = 9
        Rechazada = 10
        Nota = 20
        NotaFinalizada = 21
    End Enum
    ''' <summary>
    ''' Backing field for LeftVisible, the only property here that notifies bound views.
    ''' </summary>
    Dim _leftVisible As Boolean
    Public Property LeftVisible As Boolean
        Get
            Return _leftVisible
        End Get
        Set(value As Boolean)
            ' The equality check keeps repeated assignments of the same value from raising
            ' redundant change events.
            If value <> _leftVisible Then
                _leftVisible = value
                OnPropertyChanged("LeftVisible")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Example: Tipo 1 with TipoDesc "Vacaciones" gives "1 - Vacaciones".
    ''' </summary>
    Public ReadOnly Property TipoText As String
        Get
            Return String.Format("{0} - {1}", Tipo, TipoDesc)
        End Get
    End Property


    Public ReadOnly Property FechaText As String
        Get
            Return Fecha.ToString("dd/MM/yyyy HH:mm")
        End Get
    End Property

    ''' <summary>
    ''' Alternates the row background by the parity of Orden. A negative odd Orden gives Mod -1, not
    ''' 0, so it also takes the second colour.
    ''' </summary>
    Public ReadOnly Property ColorFondo As System.Drawing.Color
        Get
            If Me.Orden Mod 2 = 0 Then
                Return MyUtilities.ColorFromHex("#8dbef1")
            Else
                Return MyUtilities.ColorFromHex("#c9dcef")
            End If
        End Get
    End Property

    Public ReadOnly Property ColorTextoEstado As System.Drawing.Color
        Get
            ' PendienteDoc, RevisarDoc, Nota and NotaFinalizada fall to WhiteSmoke.
            Select Case Estado
                Case Estado_Solicitud.Aceptada
                    Return Drawing.Color.Green
                Case Estado_Solicitud.Anulada, Estado_Solicitud.Rechazada
                    Return Drawing.Color.LightCoral
                Case Estado_Solicitud.Espera
                    Return Drawing.Color.Orange
                Case Else
                    Return Drawing.Color.WhiteSmoke
            End Select
        End Get
    End Property

    Public ReadOnly Property EstadoImageSource As String
        Get
            ' Every state other than accepted, annulled or rejected, including the document and
            ' note states, shows the pending image.
            Select Case Estado
                Case Estado_Solicitud.Aceptada
                    Return "sol_ok.png"
                Case Estado_Solicitud.Anulada, Estado_Solicitud.Rechazada
                    Return "sol_ko.png"
                Case Else
                    Return "sol_pend.png"
            End Select
        End Get
    End Property


    Public ReadOnly Property EstadoText As String
        Get
            ' Gives the enum member name, such as "PendienteDoc". An integer parsed from text that
            ' matches no member comes back as its digits, for example "7".
            Return Estado.ToString
        End Get
    End Property

    Public ReadOnly Property DiasFaltanText As String
        Get
            Dim msg As String
            ' A blank ApplyDateStart counts as now, so it gives 0 days. CLng rounds to the nearest
            ' whole number, with halves going to the even one. For example, 3.6 days gives 4, 2.5
            ' gives 2, and 0.4 gives 0.
            Dim diasFalta As Long = CLng((ApplyDateStart.GetValueOrDefault(DateTime.Now) - DateTime.Now).TotalDays)

            ' Both positive branches produce the same text. Any value of 0 or less, including a
            ' blank ApplyDateStart, falls to the expired message. The extra argument to
            ' String.Format on the last branch is ignored because that format has no placeholder.
            If diasFalta > 0 AndAlso diasFalta < AppBase.SOL_WEB_SOLICITUD_MINDAYS Then
                msg = String.Format("Faltan {0} días", diasFalta)
            ElseIf diasFalta >= AppBase.SOL_WEB_SOLICITUD_MINDAYS Then
                msg = String.Format("Faltan {0} días", diasFalta)
            Else
                msg = String.Format("Solicitud caducada", diasFalta)
            End If
            Return msg
        End Get
    End Property

    Public ReadOnly Property DiasFaltanColor As System.Drawing.Color
        Get
            Dim retColor As System.Drawing.Color
            ' Uses the same rounding as DiasFaltanText, so the text and its colour always agree on
            ' whether the request has expired.
            Dim diasFalta As Long = CLng((ApplyDateStart.GetValueOrDefault(DateTime.Now) - DateTime.Now).TotalDays)
            If diasFalta > 0 AndAlso diasFalta < AppBase.SOL_WEB_SOLICITUD_MINDAYS Then
                retColor = System.Drawing.Color.Black
            ElseIf diasFalta >= AppBase.SOL_WEB_SOLICITUD_MINDAYS Then
                retColor = System.Drawing.Color.Black
            Else
                ' Expired rows take red or orange depending on the parity of Orden, matching the
                ' alternation in ColorFondo.
                If Me.Orden Mod 2 = 0 Then
                    retColor = System.Drawing.Color.Red
                Else
                    retColor = System.Drawing.Color.Orange
                End If
            End If
            Return retColor
        End Get
    End Property

    Public ReadOnly Property MostrarRespuestaOk As Boolean
        Get
            Dim diasFalta As Long = CLng((ApplyDateStart.GetValueOrDefault(DateTime.Now) - DateTime.Now).TotalDays)
            ' Accept stays available unless the request is already annulled or accepted.
            Dim retOk As Boolean = Me.Estado <> Solicitud.Estado_Solicitud.Anulada AndAlso Me.Estado <> Solicitud.Estado_Solicitud.Aceptada

            ' Only a strictly negative rounded value counts as past. A start 0.4 days ago rounds
            ' to 0 and stays editable, while 0.6 days ago rounds to -1 and then depends on
            ' SOL_WEB_SOLICITUD_EDITEXPIRED.
            If retOk AndAlso diasFalta < 0 Then retOk = AppBase.SOL_WEB_SOLICITUD_EDITEXPIRED
            Return retOk

        End Get
    End Property


    Public ReadOnly Property MostrarRespuestaCancel As Boolean
        Get
            Dim diasFalta As Long = CLng((ApplyDateStart.GetValueOrDefault(DateTime.Now) - DateTime.Now).TotalDays)
            ' Mirrors MostrarRespuestaOk, except that a rejected request, not an accepted one,
            ' hides the cancel action.
            Dim retOk As Boolean = Me.Estado <> Solicitud.Estado_Solicitud.Anulada AndAlso Me.Estado <> Solicitud.Estado_Solicitud.Rechazada

            If retOk AndAlso diasFalta < 0 Then retOk = AppBase.SOL_WEB_SOLICITUD_EDITEXPIRED
            Return retOk
        End Get
    End Property

    Public ReadOnly Property MostrarRespuestaNotas As Boolean
        Get
            Return Me.Estado <> Solicitud.Estado_Solicitud.NotaFinalizada
        End Get
    End Property

    Public ReadOnly Property CantidadElementosText As String
        Get
            ' Shows Count plus one. For example, Count 2 and Pendientes 1 give "(3 Mensajes / 1
            ' Pendientes)".
            Return String.Format("({0} Mensajes / {1} Pendientes)", Me.Count + 1, Me.Pendientes)
        End Get
    End Property

    Public ReadOnly Property CantidadElementosColor As System.Drawing.Color
        Get
            ' Or evaluates both sides, which is harmless here because both are plain property
            ' reads.
            If (Me.Pendientes > 0) Or Me.PorRevisar Then
                Return Drawing.Color.Blue
            Else
                Return Drawing.Color.Gray
            End If
        End Get
    End Property


    Public Sub New()
    End Sub


    ''' <summary>
    ''' The result of FromSerialized and its error text are discarded here, so a bad string leaves
    ''' an object with only the fields assigned before the failure.
    ''' </summary>
    Public Sub New(strSerialized As String)
        Me.FromSerialized(strSerialized)
    End Sub

    ''' <summary>
    ''' Returns True only when every field parsed. On False, ErrMessages holds a tagged reason.
    ''' Fields assigned before an exception keep their new values, so a failed call can leave the
    ''' object half updated.
    ''' </summary>
    Public Function FromSerialized(strSerialized As String, Optional ByRef ErrMessages As String = "") As Boolean
        Dim ret As Boolean = False

        If Not String.IsNullOrWhiteSpace(strSerialized) Then
            ' The tags are removed wherever they appear, not only at the ends, and then the
            ' remainder must still contain at least one pipe.
            strSerialized = strSerialized.Replace("<Solicitud>", "")
            strSerialized = strSerialized.Replace("</Solicitud>", "")
            If Not String.IsNullOrWhiteSpace(strSerialized) Then
                If strSerialized.Contains("|") Then
                    ' Indices 0 to 22 are required; a string with fewer fields throws
                    ' IndexOutOfRangeException, which the Catch turns into an error message. In
                    ' the sample strings the text starts with a pipe after the tag, so index 0 is
                    ' empty and IdParent becomes "".
                    Dim arrData = strSerialized.Split("|"c)
                    Try
                        Me.IdParent = arrData(0)
                        Me.NextSupervisor = arrData(1)
                        ' CInt of an empty or non-numeric field throws. Indices 2, 6, 8, 9, 11,
                        ' 16, 20 and 21 must hold numbers, while 3, 4 and 5 accept empty text and
                        ' use defaults.
                        Me.PorRevisar = CInt(arrData(2)) = 1
                        Me.RespuestaBySupervisor = If(String.IsNullOrEmpty(arrData(3)), -1L, CLng(arrData(3)))
                        Me.Count = If(String.IsNullOrEmpty(arrData(4)), 0, CInt(arrData(4)))
                        Me.Vista = If(String.IsNullOrEmpty(arrData(5)), 0, CShort(arrData(5)))
                        ' CType does not check that the integer is a defined Estado_Solicitud
                        ' member, so unknown codes are kept as-is.
                        Me.Estado = CType(CInt(arrData(6)), Estado_Solicitud)
                        Me.SupervisorName = arrData(7)
                        Me.LastRevisionBySupervisor = CLng(arrData(8))
                        Me.ByHours = CInt(arrData(9)) = 1
                        Me.GetApplyDate = arrData(10)
                        Me.Pendientes = CInt(arrData(11))
                        Me.Mensaje = arrData(12)
                        ' A blank date field gives Nothing, which the day-based properties then
                        ' treat as the current moment.
                        Me.ApplyDateStart = If(String.IsNullOrWhiteSpace(arrData(13)), CType(Nothing, DateTime?), MyUtilities.StringToFecha(arrData(13)))
                        Me.EmpresaName = arrData(14)
                        Me.TipoDesc = arrData(15)
                        Me.Tipo = CInt(arrData(16))
                        Me.Fecha = MyUtilities.StringToFecha(arrData(17))
                        Me.Nombre = arrData(18)
                        Me.Productor = arrData(19)
                        ' CDbl parses with the current culture, as does the AppendFormat that
                        ' writes this value, so the decimal separator must be the same on both
                        ' sides.
                        Me.Empresa = CDbl(arrData(20))
                        Me.Id = CLng(arrData(21))
                        Me.ApplyDateEnd = If(String.IsNullOrWhiteSpace(arrData(22)), CType(Nothing, DateTime?), MyUtilities.StringToFecha(arrData(22)))
                        ' Indices 23 to 25 are optional, so shorter strings still parse and those
                        ' fields reset to False or empty. A trailing pipe yields one empty
                        ' element, which takes the same default path.
                        If arrData.Length > 23 AndAlso Not String.IsNullOrWhiteSpace(arrData(23)) Then
                            Me.ExisteDocumento = CInt(arrData(23)) = 1
                        Else
                            Me.ExisteDocumento = False
                        End If
                        If arrData.Length > 24 AndAlso Not String.IsNullOrWhiteSpace(arrData(24)) Then
                            Me.RequiereDoc = CInt(arrData(24)) = 1
                        Else
                            Me.RequiereDoc = False
                        End If
                        If arrData.Length > 25 AndAlso Not String.IsNullOrWhiteSpace(arrData(25)) Then
                            Me.AsignadoA = arrData(25)
                        Else
                            Me.AsignadoA = String.Empty
                        End If

                        ret = True
                    Catch ex As Exception
                        ErrMessages = "<<Err: " & ex.Message & ">>"
                    End Try
                Else
                    ErrMessages = "<<Err: Pipe no encontrada>>"
                End If
            Else
                ErrMessages = "<<Err: XmlNode>>"
            End If
        Else
            ErrMessages = "<<Err: Cadena nula>>"
        End If

        Return ret

    End Function

    Public Function ToSerializedString() As String

        Dim sb As New StringBuilder
        sb.Append("<Solicitud>")
        ' A non-numeric IdParent makes CDbl throw here, and nothing in this method catches it.
        sb.AppendFormat("{0}|", If(Not String.IsNullOrWhiteSpace(Me.IdParent) AndAlso CDbl(Me.IdParent) > 0, Me.IdParent, ""))
        sb.AppendFormat("{0}|", Me.NextSupervisor)
        sb.AppendFormat("{0}|", If(Me.PorRevisar, "1", "0"))
        sb.AppendFormat("{0}|", Me.RespuestaBySupervisor)

        sb.AppendFormat("{0}|", Me.Count)
        sb.AppendFormat("{0}|", Me.Vista)
        sb.AppendFormat("{0}|", CInt(Me.Estado))

        sb.AppendFormat("{0}|", Me.SupervisorName)
        sb.AppendFormat("{0}|", Me.LastRevisionBySupervisor)
        sb.AppendFormat("{0}|", If(Me.ByHours, "1", "0"))

        sb.AppendFormat("{0}|", Me.GetApplyDate)
        sb.AppendFormat("{0}|", Me.Pendientes)
        sb.AppendFormat("{0}|", Me.Mensaje)
        ' Dates are written as yyyyMMddHHmm, the same layout as the date fields in the GetTest
        ' strings read back through StringToFecha.
        sb.AppendFormat("{0}|", If(Me.ApplyDateStart Is Nothing, "", Me.ApplyDateStart.Value.ToString("yyyyMMddHHmm")))
        sb.AppendFormat("{0}|", Me.EmpresaName)
        sb.AppendFormat("{0}|", Me.TipoDesc)
        sb.AppendFormat("{0}|", Me.Tipo)
        sb.AppendFormat("{0}|", Me.Fecha.ToString("yyyyMMddHHmm"))
        sb.AppendFormat("{0}|", Me.Nombre)
        sb.AppendFormat("{0}|", Me.Productor)
        sb.AppendFormat("{0}|", Me.Empresa)
        sb.AppendFormat("{0}|", Me.Id)
        sb.AppendFormat("{0}|", If(Me.ApplyDateEnd Is Nothing, "", Me.ApplyDateEnd.Value.ToString("yyyyMMddHHmm")))
        sb.AppendFormat("{0}|", If(Me.ExisteDocumento, "1", "0"))
        ' This is field 24. Because every field ends in a pipe, reading the output back splits
        ' into 26 elements with an empty index 25, so AsignadoA comes back as an empty string.
        sb.AppendFormat("{0}|", If(Me.RequiereDoc, "1", "0"))


        sb.Append("</Solicitud>")

        Return sb.ToString

    End Function

#Region "Functions"

    ''' <summary>
    ''' Builds four sample requests from serialized strings. Parse results are not checked, so a
    ''' malformed sample would appear in the list partly filled.
    ''' </summary>
    Public Shared Function GetTest() As List(Of Solicitud)
        Dim retList As New List(Of Solicitud)
        Dim xmlTest As Solicitud

        xmlTest = New Solicitud
        xmlTest.FromSerialized("<Solicitud>|,7,|0|0|2|0|0||-1|0|04/12/2017 - 04/12/2017|0|firefox eng -0|201712040000||Vacaciones|1|201711021702|LOPEZ MARTIN, ANA|1|1|32|201712040000|</Solicitud>")
        retList.Add(xmlTest)
        xmlTest = New Solicitud
        xmlTest.FromSerialized("<Solicitud>||0|0|1|0|9||4|0|04/12/2017 - 04/12/2017|0|Prueba cardiovascular|201712040000||Visita médico|2|201711161333|RUIZ NAVARRO, ELENA|2|1|45|201712040000|</Solicitud>")
        retList.Add(xmlTest)
        xmlTest = New Solicitud
        xmlTest.FromSerialized("<Solicitud>|,7,|0|0|0|0|0||-1|0|04/12/2017 - 05/12/2017|0|Vacaciones POS|201712040000||Vacaciones|1|201711241534|LOPEZ MARTIN, ANA|1|1|49|201712050000|</Solicitud>")
        retList.Add(xmlTest)
        xmlTest = New Solicitud
        xmlTest.FromSerialized("<Solicitud>|,4,|0|0|0|0|0||-1|0|05/12/2017 - 05/12/2017|0|ie eng -0|201712050000||Vacaciones|1|201711021703|LOPEZ MARTIN, ANA|1|1|33|201712050000|</Solicitud>")
        retList.Add(xmlTest)

        Return retList
    End Function


    ''' <summary>
    ''' Builds samples directly with object initializers. Nothing assigned to the Boolean properties
    ''' becomes False. The first and third entries are identical, and so are the second and fourth,
    ''' including their Id values.
    ''' </summary>
    Public Shared Function GetTest_Respuestas() As List(Of Solicitud)
        Return New List(Of Solicitud) _
                            From {
                                New Solicitud With {.IdParent = Nothing, .NextSupervisor = Nothing, .PorRevisar = Nothing, .RespuestaBySupervisor = 0, .Count = 1, .Vista = 0, .Estado = Estado_Solicitud.Rechazada, .SupervisorName = "Supervisor", .LastRevisionBySupervisor = 0, .ByHours = Nothing, .GetApplyDate = "20/11/2017 - 22/11/2017", .Pendientes = 0, .Mensaje = "Nooooooooooooo", .ApplyDateStart = MyUtilities.StringToFecha("20171120"), .EmpresaName = "Empresa Demo", .TipoDesc = "Vacaciones", .Tipo = 1, .Fecha = MyUtilities.StringToFecha("201711161347"), .Nombre = "Pablo Ortega Sanz", .Productor = "2", .Empresa = 1, .Id = 1, .ApplyDateEnd = MyUtilities.StringToFecha("20171122")},
                                New Solicitud With {.IdParent = Nothing, .NextSupervisor = ",7,", .PorRevisar = Nothing, .RespuestaBySupervisor = 0, .Count = 1, .Vista = 1, .Estado = Estado_Solicitud.Espera, .SupervisorName = "Supervisor", .LastRevisionBySupervisor = 0, .ByHours = Nothing, .GetApplyDate = "27/11/2017 - 30/11/2017", .Pendientes = 0, .Mensaje = "Siiiiiii", .ApplyDateStart = MyUtilities.StringToFecha("20171127"), .EmpresaName = "Empresa Demo", .TipoDesc = "Vacaciones", .Tipo = 1, .Fecha = MyUtilities.StringToFecha("201711161349"), .Nombre = "Pablo Ortega Sanz", .Productor = "2", .Empresa = 1, .Id = 2, .ApplyDateEnd = MyUtilities.StringToFecha("20171130")},
                                New Solicitud With {.IdParent = Nothing, .NextSupervisor = Nothing, .PorRevisar = Nothing, .RespuestaBySupervisor = 0, .Count = 1, .Vista = 0, .Estado = Estado_Solicitud.Rechazada, .SupervisorName = "Supervisor", .LastRevisionBySupervisor = 0, .ByHours = Nothing, .GetApplyDate = "20/11/2017 - 22/11/2017", .Pendientes = 0, .Mensaje = "Nooooooooooooo", .ApplyDateStart = MyUtilities.StringToFecha("20171120"), .EmpresaName = "Empresa Demo", .TipoDesc = "Vacaciones", .Tipo = 1, .Fecha = MyUtilities.StringToFecha("201711161347"), .Nombre = "Pablo Ortega Sanz", .Productor = "2", .Empresa = 1, .Id = 1, .ApplyDateEnd = MyUtilities.StringToFecha("20171122")},
                                New Solicitud With {.IdParent = Nothing, .NextSupervisor = ",7,", .PorRevisar = Nothing, .RespuestaBySupervisor = 0, .Count = 1, .Vista = 1, .Estado = Estado_Solicitud.Espera, .SupervisorName = "Supervisor", .LastRevisionBySupervisor = 0, .ByHours = Nothing, .GetApplyDate = "27/11/2017 - 30/11/2017", .Pendientes = 0, .Mensaje = "Siiiiiii", .ApplyDateStart = MyUtilities.StringToFecha("20171127"), .EmpresaName = "Empresa Demo", .TipoDesc = "Vacaciones", .Tipo = 1, .Fecha = MyUtilities.StringToFecha("201711161349"), .Nombre = "Pablo Ortega Sanz", .Productor = "2", .Empresa = 1, .Id = 2, .ApplyDateEnd = MyUtilities.StringToFecha("20171130")}
                           }
    End Function

    ''' <summary>
    ''' Blank names are skipped rather than raised. Within this class, only the LeftVisible setter
    ''' calls this method.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal PropertyName As String)
        If Not String.IsNullOrWhiteSpace(PropertyName) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
        End If
    End Sub

#End Region

End Class
End Namespace
