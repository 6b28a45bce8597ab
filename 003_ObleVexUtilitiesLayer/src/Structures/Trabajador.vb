Namespace Structures
    ''' <summary>
    ''' Holds one worker record as code/name pairs for company, worker, department, section and
    ''' category, filled property by property or from a pipe-delimited string by FromSerialized.
    ''' </summary>
    Public Class Trabajador
        Public Property Empresa As Integer
        Public Property EmpresaName As String
        Public Property Trabajador As String
        Public Property TrabajadorName As String
        Public Property Departamento As Integer
        Public Property DepartamentoName As String
        Public Property Seccion As Integer
        Public Property SeccionName As String
        Public Property Categoria As Integer
        Public Property CategoriaName As String
        ''' <summary>
        ''' Long, unlike the Integer TerminalId on Terminal.
        ''' </summary>
        Public Property UserTerminal As Long

        ''' <summary>
        ''' Values that were never set still format, e.g. 5 with no name gives "5 - ".
        ''' </summary>
        Public ReadOnly Property EmpresaToString As String
            Get
                Return String.Format("{0} - {1}", Empresa, EmpresaName)
            End Get
        End Property

        ''' <summary>
        ''' Trabajador is a String code, unlike the Integer codes, so an unset value formats as
        ''' empty rather than 0: a name "W1" alone gives " - W1".
        ''' </summary>
        Public ReadOnly Property TrabajadorToString As String
            Get
                Return String.Format("{0} - {1}", Trabajador, TrabajadorName)
            End Get
        End Property

        Public ReadOnly Property DepartamentoToString As String
            Get
                Return String.Format("{0} - {1}", Departamento, DepartamentoName)
            End Get
        End Property

        Public ReadOnly Property SeccionToString As String
            Get
                Return String.Format("{0} - {1}", Seccion, SeccionName)
            End Get
        End Property

        Public ReadOnly Property CategoriaToString As String
            Get
                Return String.Format("{0} - {1}", Categoria, CategoriaName)
            End Get
        End Property


        ''' <summary>
        ''' FromSerialized does not touch this, so it keeps whatever value was set before a parse.
        ''' </summary>
        Public Property FotoBase64 As String
        ''' <summary>
        ''' Uses the same Departamento = 1 test as ReadTarj_IsCorrect, so change both together.
        ''' Otherwise the colour and the result can disagree.
        ''' </summary>
        Public ReadOnly Property ReadTarj_ResultColor As System.Drawing.Color
            Get
                If Departamento = 1 Then
                    Return Drawing.Color.DarkGreen
                Else
                    Return Drawing.Color.Coral
                End If
            End Get
        End Property

        Public ReadOnly Property ReadTarj_IsCorrect As Boolean
            Get
                Return (Departamento = 1)
            End Get
        End Property


        ''' <summary>
        ''' Works on the text Code.AppBase.zGetXmlItem returns for the "Trabajador" item and splits
        ''' it on '|' into eleven positional fields. Null or whitespace input, or text with no pipe,
        ''' returns without changing any property, so earlier values stay.
        ''' </summary>
        Public Sub FromSerialized(ByVal strSerialized As String)
            If Not String.IsNullOrWhiteSpace(strSerialized) Then
                strSerialized = Code.AppBase.zGetXmlItem(strSerialized, "Trabajador")
                ' Fewer than eleven parts throws IndexOutOfRangeException partway through, after
                ' the earlier fields are already assigned. Non-numeric text at positions 0, 4, 6,
                ' 8 or 10 makes CInt or CLng throw in the same way.
                If strSerialized.Contains("|") Then
                    ' For example "1|Main|W7|Name|1|Ops|2|North|3|Senior|42" sets Empresa 1,
                    ' Trabajador "W7", Departamento 1 (so ReadTarj_IsCorrect is True) and
                    ' UserTerminal 42. Parts past index 10 are ignored.
                    Dim aux As String() = strSerialized.Split("|"c)
                    Me.Empresa = CInt(aux(0))
                    Me.EmpresaName = aux(1)
                    Me.Trabajador = aux(2)
                    Me.TrabajadorName = aux(3)
                    Me.Departamento = CInt(aux(4))
                    Me.DepartamentoName = aux(5)
                    Me.Seccion = CInt(aux(6))
                    Me.SeccionName = aux(7)
                    Me.Categoria = CInt(aux(8))
                    Me.CategoriaName = aux(9)
                    Me.UserTerminal = CLng(aux(10))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing when TrabajadorName is unset, so display bindings show blank.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return TrabajadorName
        End Function
    End Class
End Namespace
