Imports ObleVex.UtilitiesLayer.Code
Imports ObleVex.UtilitiesLayer.Models
Imports ObleVex.UtilitiesLayer.Structures
Imports Xunit

Public Class MenuTests
    ''' <summary>
    ''' Sets the shared AppBase user and mode, then returns button ids in GetButtons order; the
    ''' Finally turns integrator mode off again so the next serial test does not inherit it.
    ''' </summary>
    Private Shared Function Ids(Modulos As String, Botones As String, supervisor As Boolean, Optional integrador As Boolean = False) As Integer()
        AppBase.gUsuario = New UserAccount With {.Empresa = 1, .Trabajador = "12", .IsSupervisor = supervisor}
        AppBase.EvacuationOf = String.Empty
        AppBase.ModoIntegrator = integrador
        AppBase.IntegratorTipoProg = AppBase.enumAppTypes.Profesional
        Try
            Return PrincipalButton.GetButtons(Modulos, Botones).Select(Function(b) b.Id).ToArray()
        Finally
            AppBase.ModoIntegrator = False
        End Try
    End Function

    <Fact>
    Public Sub GetButtonsFollowsModulesAndSupervisor()
        ' Expected arrays are ordered. A supervisor with $VIG$ adds 152, 111, 113, 300, 103 and
        ' 104, and Nothing for Botones acts as no filter.
        Assert.Equal({100, 101, 102, 150, 110, 112, 200, 201, 400, 405, 406, 997}, Ids("$PRE$$INTROM$$SOL$", "", False))
        Assert.Equal({100, 101, 102, 150, 152, 110, 111, 112, 113, 200, 201, 300, 103, 104, 400, 405, 406, 997}, Ids("$PRE$$INTROM$$SOL$$VIG$", "", True))
        Assert.Equal({100, 101, 200, 201, 400, 405, 406, 997}, Ids("$PRE$$ESSEN$", Nothing, False))
    End Sub

    <Fact>
    Public Sub GetButtonsKeepsOnlyBotonesFilter()
        ' The filter only narrows: listing 110 also keeps 111 to 113, and 300 is dropped when
        ' $VIG$ is absent from the modules.
        Assert.Equal({110, 111, 112, 113, 200}, Ids("$PRE$$SOL$$VIG$", "$110$$200$", True))
        Assert.Equal({200}, Ids("$PRE$", "$200$$300$", True))
    End Sub

    <Fact>
    Public Sub IntegratorMenuHasItsOwnRules()
        ' In integrator mode none of 405, 406 or 997 appear, and the Botones filter still narrows
        ' the list.
        Assert.Equal({100, 150, 200, 201, 400}, Ids("$INTROM$", "", False, True))
        Assert.Equal({100, 101, 150, 152, 110, 111, 200, 201, 103, 104, 400}, Ids("$PRE$$INTROM$$SOL$", "", True, True))
        Assert.Equal({100, 152}, Ids("$PRE$$INTROM$", "$100$$152$", True, True))
        ' The reading button (152) has its own label, not the one of manual entry (150).
        Assert.Equal({"btnIntroMarcajes", "btnIntroMarcajesSup"}, PrincipalButton.GetButtonsIntegrator("$INTROM$", "$150$$152$").Select(Function(b) b.Nombre))
    End Sub
End Class
