' Builds the main-menu buttons a user may see from a string of contracted module tokens and an
' optional filter of button ids, then packs them into groups for display. GetButtonsGroups calls
' GetButtons, which hands the whole job to GetButtonsIntegrator when AppBase.ModoIntegrator is
' set. Both build their buttons in a fixed sequence, checking module tokens such as "$PRE$", the
' filter token "$id$", and the shared AppBase.gUsuario, AppBase.EvacuationOf and
' AppBase.IntegratorTipoProg. The result depends on that AppBase state at the moment of the call.
' The buttons are then sorted by Id, grouped by their APP value, and each group is titled through
' GetGroupName.
Imports Newtonsoft.Json
Imports System.Drawing
Imports ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile
Imports ObleVex.UtilitiesLayer.Code

Namespace Models
''' <summary>
''' One menu entry. Its Id doubles as the filter token and the sort key, and its APP value decides
''' which group it falls into.
''' </summary>
Public Class PrincipalButton
    ''' <summary>
    ''' Número idenificador del botón
    ''' </summary>
    Public Property Id As Integer
    ''' <summary>
    ''' Category label of the button. GetButtonsGroups does not group by it but by APP, so a button
    ''' with Grupo "INTROM" or "EMER" still lands in the "PRE" group.
    ''' </summary>
    Public Property Grupo As String
    Public Property Texto As String
    Public Property Nombre As String
    Public Property Imagen As String
    Public Property ColorFondo As Color

    ''' <summary>
    ''' Key used by GetButtonsGroups to group buttons and, through GetGroupName, to pick the group
    ''' title.
    ''' </summary>
    Public Property APP As String

    ''' <summary>
    ''' Menu for integrator mode. Unlike GetButtons, it offers button 100 without the "$PRE$" token
    ''' and 102 only for the Enterprise program type, and it has no message buttons (112, 113), no
    ''' rounds button (300), and no project or booking buttons. A button passes the filter when
    ''' Filtro is Nothing, empty or blank, or contains the button's id between dollar signs; for
    ''' example "$100$$201$" keeps only 100 and 201. Modulos is searched with Contains, so it must
    ''' not be Nothing.
    ''' </summary>
    Public Shared Function GetButtonsIntegrator(ByVal Modulos As String, ByVal Filtro As String) As List(Of PrincipalButton)
        Dim res As New List(Of PrincipalButton)

        Select Case AppBase.IntegratorTipoProg

            ' Case Else is the only branch, so this block runs whatever IntegratorTipoProg holds.
            Case Else
                ' No module token is checked here; the filter alone decides.
                If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$100$") Then Res.Add(New PrincipalButton With {.Id = 100, .Grupo = "PRE", .APP = "PRE", .Texto = "Información de Usuario", .Nombre = "btnInfo", .Imagen = "btn_caras.png", .ColorFondo = ColorFromHex("#023366")})
                If Modulos.Contains("$PRE$") Then
                    If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$101$") Then Res.Add(New PrincipalButton With {.Id = 101, .Grupo = "PRE", .APP = "PRE", .Texto = "Listado de Marcajes", .Nombre = "btnMarcajes", .Imagen = "btn_marcajesListado.png", .ColorFondo = ColorFromHex("#eb3c00")})
                    If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$102$") Then
                        ' Only the Enterprise program type gets button 102, and here its text
                        ' differs from the one GetButtons uses.
                        Select Case AppBase.IntegratorTipoProg
                            Case AppBase.enumAppTypes.Enterprise
                                Res.Add(New PrincipalButton With {.Id = 102, .Grupo = "PRE", .APP = "PRE", .Texto = "Acumulados Diarios", .Nombre = "btnMarcajesSEI", .Imagen = "btn_MSEI.png", .ColorFondo = ColorFromHex("#d5921c")})
                        End Select

                    End If
                End If
        End Select

        If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$150$") Then
            ' The entry button needs the "$INTROM$" token, an Empresa of zero or more, and a
            ' non-empty Trabajador on the current user.
            If Modulos.Contains("$INTROM$") AndAlso AppBase.gUsuario.Empresa >= 0 AndAlso Not String.IsNullOrEmpty(AppBase.gUsuario.Trabajador) Then Res.Add(New PrincipalButton With {.Id = 150, .Grupo = "INTROM", .APP = "PRE", .Texto = "Introducción de Marcajes", .Nombre = "btnIntroMarcajes", .Imagen = "btn_marcajesAdd.png", .ColorFondo = ColorFromHex("#911844")})
        End If
        If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$152$") Then
            If Modulos.Contains("$INTROM$") AndAlso AppBase.gUsuario.IsSupervisor Then Res.Add(New PrincipalButton With {.Id = 152, .Grupo = "INTROM", .APP = "PRE", .Texto = "Lectura de Marcajes", .Nombre = "btnIntroMarcajesSup", .Imagen = "btn_rfid.png", .ColorFondo = ColorFromHex("#eb3c00")})
        End If

        Select Case AppBase.IntegratorTipoProg

            Case Else
                If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$110$") Then
                    If Modulos.Contains("$SOL$") Then
                        Res.Add(New PrincipalButton With {.Id = 110, .Grupo = "SOL", .APP = "PRE", .Texto = "Envío de Solicitudes", .Nombre = "btnSolicitudes", .Imagen = "btn_solicitud.png", .ColorFondo = ColorFromHex("#008272")})
                        ' Sending requests (110) goes to anyone with "$SOL$", while reviewing them
                        ' (111) is added only for a supervisor.
                        If AppBase.gUsuario IsNot Nothing AndAlso AppBase.gUsuario.IsSupervisor Then Res.Add(New PrincipalButton With {.Id = 111, .Grupo = "SOL", .APP = "PRE", .Texto = "Revisión de Solicitudes", .Nombre = "btnSolicitudesRevision", .Imagen = "btn_solicitud_rev.png", .ColorFondo = ColorFromHex("#0072c6")})
                    End If
                End If
        End Select
        ' Door opening and the access list depend only on the filter, not on any module token.
        If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$200$") Then Res.Add(New PrincipalButton With {.Id = 200, .Grupo = "ACC", .APP = "ACC", .Texto = "Apertura de Puertas", .Nombre = "btnAperturaPuertas", .Imagen = "btn_puertasAcceso.png", .ColorFondo = ColorFromHex("#0072c6")})
        If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$201$") Then Res.Add(New PrincipalButton With {.Id = 201, .Grupo = "ACC", .APP = "ACC", .Texto = "Listado de Accesos", .Nombre = "btnAccesos", .Imagen = "btn_marcajesListado.png", .ColorFondo = ColorFromHex("#eb3c00")})

        If Modulos.Contains("$VIG$") Then
            Select Case AppBase.IntegratorTipoProg
            End Select
        End If
        If Modulos.Contains("$PRE$") OrElse Modulos.Contains("$ACC$") Then
            ' The emergency list appears when AppBase.EvacuationOf holds text, or for a
            ' supervisor.
            If Not String.IsNullOrEmpty(AppBase.EvacuationOf) OrElse (AppBase.gUsuario IsNot Nothing AndAlso AppBase.gUsuario.IsSupervisor) Then
                If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$103$") Then Res.Add(New PrincipalButton With {.Id = 103, .Grupo = "EMER", .APP = "PRE", .Texto = "Listado de Emergencia", .Nombre = "btnEmergencia", .Imagen = "btn_emergencia.png", .ColorFondo = ColorFromHex("#c64709")})
            End If
            ' Fingerprint enrolment goes to supervisors or to a user whose Empresa is negative,
            ' the opposite side of the Empresa >= 0 test used for button 150.
            If AppBase.gUsuario IsNot Nothing AndAlso (AppBase.gUsuario.IsSupervisor OrElse AppBase.gUsuario.Empresa < 0) Then
                If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$104$") Then Res.Add(New PrincipalButton With {.Id = 104, .Grupo = "COMM", .APP = "COMM", .Texto = "Registro de Huella", .Nombre = "btnMediosAcceso", .Imagen = "btn_registrohuella.png", .ColorFondo = ColorFromHex("#217346")})
            End If
        End If

        If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$400$") Then Res.Add(New PrincipalButton With {.Id = 400, .Grupo = "AFORO", .APP = "AFORO", .Texto = "Aforo", .Nombre = "btnAforo", .Imagen = "btn_aforo.png", .ColorFondo = ColorFromHex("#023366")})

        ' The list keeps the order of the Add calls, not Id order; GetButtonsGroups sorts it
        ' afterwards.
        Return Res
    End Function


    ''' <summary>
    ''' Devuelve los botones del sistema según los módulos contratados
    ''' </summary>
    ''' <param name="Modulos">Listado de módulos contratados</param>
    ''' <param name="Filtro">Filtro de opciones a mostrar</param>
    Public Shared Function GetButtons(ByVal Modulos As String, ByVal Filtro As String) As List(Of PrincipalButton)
        ' In integrator mode the whole list comes from GetButtonsIntegrator, and none of the code
        ' below runs.
        If AppBase.ModoIntegrator Then Return GetButtonsIntegrator(Modulos, Filtro)

        Dim res As New List(Of PrincipalButton)

        'ESSENTIAL 
        Dim isEssential As Boolean = Modulos.Contains("$ESSEN$")

        ' With "$PRE$", buttons 100 and 101 are added, while 102 is left out whenever the
        ' "$ESSEN$" token (isEssential) is present.
        If Modulos.Contains("$PRE$") Then
            If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$100$") Then Res.Add(New PrincipalButton With {.Id = 100, .Grupo = "PRE", .APP = "PRE", .Texto = "Información de Usuario", .Nombre = "btnInfo", .Imagen = "btn_caras.png", .ColorFondo = ColorFromHex("#023366")})

            If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$101$") Then Res.Add(New PrincipalButton With {.Id = 101, .Grupo = "PRE", .APP = "PRE", .Texto = "Listado de Marcajes", .Nombre = "btnMarcajes", .Imagen = "btn_marcajesListado.png", .ColorFondo = ColorFromHex("#eb3c00")})
            ' Two single-line Ifs are nested here: the filter is tested first, then the Essential
            ' check.
            If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$102$") Then If (Not isEssential) Then Res.Add(New PrincipalButton With {.Id = 102, .Grupo = "PRE", .APP = "PRE", .Texto = "Marcajes, Saldos E Incidencias", .Nombre = "btnMarcajesSEI", .Imagen = "btn_MSEI.png", .ColorFondo = ColorFromHex("#d5921c")})
        End If
            If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$150$") Then
            If Modulos.Contains("$INTROM$") Then
                ' Without "$ESSEN$", any user gets 150. With it, only a supervisor or a user with
                ' a non-blank Trabajador does; for example, Modulos "$INTROM$$ESSEN$" for a
                ' non-supervisor with a blank Trabajador adds nothing. Inside the parentheses, And
                ' and Or evaluate both sides.
                If Not isEssential OrElse (isEssential And (AppBase.gUsuario.IsSupervisor Or Not String.IsNullOrWhiteSpace(AppBase.gUsuario.Trabajador))) Then Res.Add(New PrincipalButton With {.Id = 150, .Grupo = "INTROM", .APP = "PRE", .Texto = "Introducción de Marcajes", .Nombre = "btnIntroMarcajes", .Imagen = "btn_marcajesAdd.png", .ColorFondo = ColorFromHex("#911844")})
            End If
        End If
        If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$152$") Then
            If Modulos.Contains("$INTROM$") AndAlso AppBase.gUsuario.IsSupervisor Then Res.Add(New PrincipalButton With {.Id = 152, .Grupo = "INTROM", .APP = "PRE", .Texto = "Lectura de Marcajes", .Nombre = "btnIntroMarcajesSup", .Imagen = "btn_rfid.png", .ColorFondo = ColorFromHex("#eb3c00")})
        End If
        ' All four request and message buttons hang on the "$110$" token, so a filter of "$112$"
        ' alone adds none of them.
        If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$110$") Then
            ' Under "$SOL$", sending requests and messages (110, 112) goes to everyone, and their
            ' review buttons (111, 113) go to supervisors only.
            If Modulos.Contains("$SOL$") Then
                Res.Add(New PrincipalButton With {.Id = 110, .Grupo = "SOL", .APP = "PRE", .Texto = "Envío de Solicitudes", .Nombre = "btnSolicitudes", .Imagen = "btn_solicitud.png", .ColorFondo = ColorFromHex("#008272")})
                If AppBase.gUsuario IsNot Nothing AndAlso AppBase.gUsuario.IsSupervisor Then Res.Add(New PrincipalButton With {.Id = 111, .Grupo = "SOL", .APP = "PRE", .Texto = "Revisión de Solicitudes", .Nombre = "btnSolicitudesRevision", .Imagen = "btn_solicitud_rev.png", .ColorFondo = ColorFromHex("#0072c6")})
                Res.Add(New PrincipalButton With {.Id = 112, .Grupo = "SOL", .APP = "PRE", .Texto = "Envío de Mensajes", .Nombre = "btnNotas", .Imagen = "btn_notas.png", .ColorFondo = ColorFromHex("#023366")})
                If AppBase.gUsuario IsNot Nothing AndAlso AppBase.gUsuario.IsSupervisor Then Res.Add(New PrincipalButton With {.Id = 113, .Grupo = "SOL", .APP = "PRE", .Texto = "Revisión de Mensajes", .Nombre = "btnNotasRevision", .Imagen = "btn_notas_rev.png", .ColorFondo = ColorFromHex("#911844")})
            End If
        End If
        If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$200$") Then Res.Add(New PrincipalButton With {.Id = 200, .Grupo = "ACC", .APP = "ACC", .Texto = "Apertura de Puertas", .Nombre = "btnAperturaPuertas", .Imagen = "btn_puertasAcceso.png", .ColorFondo = ColorFromHex("#0072c6")})
        If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$201$") Then Res.Add(New PrincipalButton With {.Id = 201, .Grupo = "ACC", .APP = "ACC", .Texto = "Listado de Accesos", .Nombre = "btnAccesos", .Imagen = "btn_marcajesListado.png", .ColorFondo = ColorFromHex("#eb3c00")})
        'VIGILANCIA
        If Modulos.Contains("$VIG$") Then
            ' Case Else is the only branch, so "$VIG$" alone is enough for the rounds button 300.
            Select Case AppBase.IntegratorTipoProg
                Case Else
                    If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$300$") Then Res.Add(New PrincipalButton With {.Id = 300, .Grupo = "VIG", .APP = "VIG", .Texto = "Rondas Vigilancia", .Nombre = "btnRondas", .Imagen = "btn_vigilance.png", .ColorFondo = ColorFromHex("#404040")})
            End Select
        End If
        ' Same emergency and fingerprint rules as in integrator mode: "$PRE$" or "$ACC$" must be
        ' present first.
        If Modulos.Contains("$PRE$") OrElse Modulos.Contains("$ACC$") Then
            If Not String.IsNullOrEmpty(AppBase.EvacuationOf) OrElse (AppBase.gUsuario IsNot Nothing AndAlso AppBase.gUsuario.IsSupervisor) Then
                If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$103$") Then Res.Add(New PrincipalButton With {.Id = 103, .Grupo = "EMER", .APP = "PRE", .Texto = "Listado de Emergencia", .Nombre = "btnEmergencia", .Imagen = "btn_emergencia.png", .ColorFondo = ColorFromHex("#c64709")})
            End If
            If AppBase.gUsuario IsNot Nothing Then
                If (AppBase.gUsuario.IsSupervisor OrElse AppBase.gUsuario.Empresa < 0) Then
                    If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$104$") Then Res.Add(New PrincipalButton With {.Id = 104, .Grupo = "COMM", .APP = "COMM", .Texto = "Registro de Huella", .Nombre = "btnMediosAcceso", .Imagen = "btn_registrohuella.png", .ColorFondo = ColorFromHex("#217346")})
                End If
            End If
        End If

        'AFORO
        If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$400$") Then Res.Add(New PrincipalButton With {.Id = 400, .Grupo = "AFORO", .APP = "AFORO", .Texto = "Aforo", .Nombre = "btnAforo", .Imagen = "btn_aforo.png", .ColorFondo = ColorFromHex("#023366")})

        ' PROYECTOS
        If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$405$") Then Res.Add(New PrincipalButton With {.Id = 405, .Grupo = "PROYECTOS", .APP = "PROYECTOS", .Texto = "Proyectos / Tareas", .Nombre = "btnProduccion", .Imagen = "btn_produccion.png", .ColorFondo = ColorFromHex("#008272")})
        ' Like 405 above and 997 below, the task list depends only on the filter, not on any
        ' module token.
        If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$406$") Then Res.Add(New PrincipalButton With {.Id = 406, .Grupo = "PROYECTOS", .APP = "PROYECTOS", .Texto = "Listado Tareas", .Nombre = "btnProduccionList", .Imagen = "btn_marcajesListado.png", .ColorFondo = ColorFromHex("#0072c6")})

        ' RESERVAS
        If String.IsNullOrWhiteSpace(Filtro) OrElse Filtro.Contains("$997$") Then Res.Add(New PrincipalButton With {.Id = 997, .Grupo = "RESERVAS", .APP = "RESERVAS", .Texto = "Reservas", .Nombre = "btnReservas", .Imagen = "btn_reservas.png", .ColorFondo = ColorFromHex("#008272")})

        ' Buttons come back in Add order, not sorted by Id.
        Return res


    End Function
End Class

''' <summary>
''' A set of buttons sharing one APP value. Because the type is itself a List, it holds its buttons
''' directly and carries the group's id and titles as extra properties.
''' </summary>
Public Class PrincipalButtonGroup
    Inherits List(Of PrincipalButton)

    ''' <summary>
    ''' Esta seria la modalidad
    ''' </summary>
    Public Property GroupId As String

    ''' <summary>
    ''' Descripcion a mostrar para el filtro de botones
    ''' </summary>
    Public Property GroupName As String

    ''' <summary>
    ''' Descripcion corta para mostrar, de 3 letras permitido
    ''' </summary>
    Public Property GroupShortName As String

    Public Shared Property All As IList(Of PrincipalButtonGroup)

    ''' <summary>
    ''' Sorts the buttons by Id and then groups them by APP. GroupBy keeps the order in which each
    ''' key first appears, so groups come out ordered by their lowest Id, and the buttons inside
    ''' each group stay in Id order. For example, 150 and 152 have Grupo "INTROM" but APP "PRE", so
    ''' they join the PRE group after 100 to 113, and the COMM group (104) comes before ACC (200,
    ''' 201).
    ''' </summary>
    Public Shared Function GetButtonsGroups(ByVal Modulos As String, ByVal Filtro As String) As List(Of PrincipalButtonGroup)

        Dim Res As New List(Of PrincipalButtonGroup)


        Dim xx = PrincipalButton.GetButtons(Modulos, Filtro)


        ' The result selector turns each grouping into an anonymous object: B_ID is the APP key
        ' and BOTONES holds its buttons.
        For Each Grp In xx.OrderBy(Function(but) but.Id).GroupBy(Function(but) but.APP, Function(B_ID, s) New With {B_ID, .BOTONES = s})
            ' GroupShortName is set to the APP key itself, such as "PRE" or "AFORO".
            Dim ngrp As New PrincipalButtonGroup With {.GroupId = Grp.B_ID, .GroupName = GetGroupName(Grp.B_ID), .GroupShortName = Grp.B_ID}
            ngrp.AddRange(Grp.BOTONES)

            Res.Add(ngrp)
        Next


        ' Empty when no button passes the module and filter checks.
        Return Res
    End Function

    ''' <summary>
    ''' Maps an APP key to a display title. Any key not listed, such as "RESERVAS", is returned
    ''' unchanged as its own title.
    ''' </summary>
    Public Shared Function GetGroupName(ByVal id As String) As String
        Select Case id
            Case "PRE" : Return "Advanced Press"
            Case "ACC" : Return "Advanced Access"
            Case "INTROM" : Return "Introducción de marcajes"
            Case "AFORO" : Return "Control de Aforo"
            Case "VIG" : Return "Advanced Vigilance"
            Case "COMM" : Return "Terminales"
            Case "PROYECTOS" : Return "Proyectos"
            Case "PRUEBA" : Return "TEST"
        End Select

        Return id
    End Function

End Class

End Namespace
