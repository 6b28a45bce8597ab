Imports ObleVex.UtilitiesLayer.Code

Namespace Structures
    ''' <summary>
    ''' A worker's balances shown on the user information page (record "AgendaInfo"): limits of
    ''' holidays and days off, hours and balance, and holidays (lbl02) and days off (lbl03) of the
    ''' current (Act) and carried-over (Arr) year. Every field is display text.
    ''' </summary>
    Public Class AgendaInfo
        ''' <summary>
        ''' Properties are listed in the order of their positions in the record, so FromSerialized
        ''' reads lbl00_LimitDiasVac from field 0 through lbl03_Dis_Arr_Pend from field 24.
        ''' </summary>
        Public Property lbl00_LimitDiasVac As String
        Public Property lbl00_LimitDiasDis As String
        Public Property lbl01_HorasTeo As String
        Public Property lbl01_HorasRea As String
        Public Property lbl01_SaldoAct As String
        Public Property lbl01_FechasAct As String
        Public Property lbl01_HorasAcu As String
        Public Property lbl01_FechasAcu As String
        Public Property lbl01_FechaActualizado As String
        Public Property lbl02_Vac_Act_Act As String
        Public Property lbl02_Vac_Act_Asig As String
        Public Property lbl02_Vac_Act_Resliz As String
        Public Property lbl02_Vac_Act_Pend As String
        Public Property lbl02_Vac_Arr_Arr As String
        Public Property lbl02_Vac_Arr_Asig As String
        Public Property lbl02_Vac_Arr_Resliz As String
        Public Property lbl02_Vac_Arr_Pend As String
        Public Property lbl03_Dis_Act_Act As String
        Public Property lbl03_Dis_Act_Asig As String
        Public Property lbl03_Dis_Act_Resliz As String
        Public Property lbl03_Dis_Act_Pend As String
        Public Property lbl03_Dis_Arr_Arr As String
        Public Property lbl03_Dis_Arr_Asig As String
        Public Property lbl03_Dis_Arr_Resliz As String
        Public Property lbl03_Dis_Arr_Pend As String

        ''' <summary>
        ''' Takes the inner text of the AgendaInfo element through AppBase.zGetXmlItem and assigns
        ''' the "|" fields by position, without conversion, so no value can fail to parse.
        ''' GetTrabajadorInfo passes it one "#"-separated record, and a blank input sets nothing.
        ''' </summary>
        Public Sub FromSerialized(ByVal strSerialized As String)
            If Not String.IsNullOrWhiteSpace(strSerialized) Then
                strSerialized = AppBase.zGetXmlItem(strSerialized, "AgendaInfo")
                ' Without a "|" after extraction, every property keeps its previous value, which
                ' is Nothing on a new object.
                If strSerialized.Contains("|") Then
                    Dim aux As String() = strSerialized.Split("|"c)
                    ' The record needs at least 25 fields. A shorter one raises
                    ' IndexOutOfRangeException after the earlier properties are already set, and
                    ' GetTrabajadorInfo wraps that as WebserviceException. Fields after index 24
                    ' are ignored.
                    Me.lbl00_LimitDiasVac = aux(0)
                    Me.lbl00_LimitDiasDis = aux(1)
                    Me.lbl01_HorasTeo = aux(2)
                    Me.lbl01_HorasRea = aux(3)
                    Me.lbl01_SaldoAct = aux(4)
                    Me.lbl01_FechasAct = aux(5)
                    Me.lbl01_HorasAcu = aux(6)
                    Me.lbl01_FechasAcu = aux(7)
                    Me.lbl01_FechaActualizado = aux(8)
                    ' Fields 9 to 16 are the holidays: four for the current year (Act) followed by
                    ' four carried over (Arr), with both groups ending in Asig, Resliz and Pend.
                    Me.lbl02_Vac_Act_Act = aux(9)
                    Me.lbl02_Vac_Act_Asig = aux(10)
                    Me.lbl02_Vac_Act_Resliz = aux(11)
                    Me.lbl02_Vac_Act_Pend = aux(12)
                    Me.lbl02_Vac_Arr_Arr = aux(13)
                    Me.lbl02_Vac_Arr_Asig = aux(14)
                    Me.lbl02_Vac_Arr_Resliz = aux(15)
                    Me.lbl02_Vac_Arr_Pend = aux(16)
                    ' Fields 17 to 24 repeat that layout for days off, so field 20 is
                    ' lbl03_Dis_Act_Pend and field 24 is lbl03_Dis_Arr_Pend.
                    Me.lbl03_Dis_Act_Act = aux(17)
                    Me.lbl03_Dis_Act_Asig = aux(18)
                    Me.lbl03_Dis_Act_Resliz = aux(19)
                    Me.lbl03_Dis_Act_Pend = aux(20)
                    Me.lbl03_Dis_Arr_Arr = aux(21)
                    Me.lbl03_Dis_Arr_Asig = aux(22)
                    Me.lbl03_Dis_Arr_Resliz = aux(23)
                    Me.lbl03_Dis_Arr_Pend = aux(24)
                End If
            End If
        End Sub
    End Class
End Namespace
