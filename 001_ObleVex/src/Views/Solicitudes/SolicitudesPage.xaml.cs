using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using ObleVex.Code;
using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures;
using ObleVex.ViewModels;
using ObleVex.ViewModels.Solicitudes;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Xamarin.Essentials;

namespace ObleVex.Views.Solicitudes
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    [DesignTimeVisible(false)]
    public partial class SolicitudesPage : ContentPage
    {
        // ===================  OBJETOS PRIVADOS ==============================

        readonly SolicitudesVM viewModel;
        // Left out of the build (GENERAL_WEB_CONTROLLER is never defined): these need AppBase.GeneralWebController, GlobalVar.gLoading, Documento, DiaLaborales, Solicitud.CambiarEstado and SolicitudesVM.RefillListSolicitud, which exist nowhere in this project.
#if GENERAL_WEB_CONTROLLER
        //-----------------------------MENÚ CONTEXTUAL
        MenuItem mnuActionCancelar;
        MenuItem mnuActionRespuestas;
        MenuItem mnuActionReplicar;
#endif


        // ===================  EVENTOS DEL FORMULARIO =========================
        //-------------------------------------------------------------
        /// <summary>
        /// Layout and controls come from the page's XAML; the list's cards are built in this
        /// code-behind (CreateSolicitudCell, CreateSolicitudCellTrabajador).
        /// </summary>
        public SolicitudesPage()
            : this(new SolicitudesVM())
        {
        }
        //-------------------------------------------------------------
        public SolicitudesPage(SolicitudesVM vm)
        {
            // Must run first: it builds the controls declared in markup, which are null until
            // then.
            InitializeComponent();
            lstSolicitudes.ItemTemplate = new SolicitudesTemplateSelector { SupervisorDataTemplate = new DataTemplate(CreateSolicitudCell), TrabajadorDataTemplate = new DataTemplate(CreateSolicitudCellTrabajador) };
            viewModel = vm;
            BindingContext = viewModel;
            // The worker filter is shown only when the view model allows it. The value is read
            // once, at construction.
            txtTrabajador.IsVisible = vm.FiltroTrabVisible;
        }
        //*************************************************************
        private void ViewCell_BindingContextChanged(object sender, EventArgs e)
        {
            var vcell = sender as ViewCell;
            // The cell is recycled for different items, so its actions are cleared and rebuilt for
            // the bound request every time.
            vcell.ContextActions.Clear();
            var current_sol = vcell.BindingContext as Solicitud;
            if (current_sol != null)
            {
                // Respuestas is offered only when the request already has responses (Count > 0).
                if (current_sol.Count > 0)
                    vcell.ContextActions.Add(NewContextAction("Respuestas", false, sol_respondida, current_sol));  // gray background
                // Cancel is offered while a request is Espera, or while it is Aceptada and
                // starts after today. An Aceptada request that starts today or earlier, or has no
                // start date, cannot be cancelled. BtnCancelarSolicitud's visibility in
                // LstSolicitudes_ItemSelected uses the same rule, so the two must change together.
                if (current_sol.Estado == Solicitud.Estado_Solicitud.Espera ||
                    (current_sol.Estado == Solicitud.Estado_Solicitud.Aceptada &&
                     current_sol.ApplyDateStart.HasValue && current_sol.ApplyDateStart.Value > DateTime.Now.Date))
                {
                    vcell.ContextActions.Add(NewContextAction("Cancelar", true, sol_cancelar, current_sol));   // red background
                }
                // Replicar follows btnReplicarSolicitud: a rejected request, outside review mode.
                if (!viewModel.isRevision && current_sol.Estado == Solicitud.Estado_Solicitud.Rechazada)
                    vcell.ContextActions.Add(NewContextAction("Replicar", false, sol_replicar, current_sol));  // gray background
            }
        }
        //-------------------------------------------------------------
        // Each cell gets its own menu items, since an item shared by all cells would carry only
        // one row. CommandParameter holds the row's Id (a long). A click first selects the row
        // (ON_MenuItemClicked) and then runs the action. IsDestructive gives the item its red
        // style.
        private MenuItem NewContextAction(string text, bool isDestructive, EventHandler action, Solicitud sol)
        {
            var mnu = new MenuItem { Text = text, IsDestructive = isDestructive, CommandParameter = sol.Id };
            mnu.Clicked += ON_MenuItemClicked;
            mnu.Clicked += action;
            return mnu;
        }

        //----------------------------------------------------------
        public void Frm_load(bool isSupervisor)
        {
            viewModel.IsSuperVisor = isSupervisor;
            if (viewModel.isRevision)
            {
                Title = "Revisión Solicitudes";
            }

#if GENERAL_WEB_CONTROLLER
            // The menu items are created here, not in the constructor. Frm_load must run before
            // any cell binds, or null actions reach ContextActions.Add. IsDestructive gives the
            // item its red style.
            mnuActionCancelar = new MenuItem { Text = "Cancelar", IsDestructive = true };   // red background
            mnuActionCancelar.Clicked += MnuCancelar_Clicked;

            mnuActionRespuestas = new MenuItem { Text = "Respuestas", IsDestructive = false };  // gray background
            mnuActionRespuestas.Clicked += MnuRespuestas_Clicked;

            mnuActionReplicar = new MenuItem { Text = "Replicar", IsDestructive = false };  // gray background
            mnuActionReplicar.Clicked += MnuActionReplicar_Clicked;


#endif
            // The start-date filter defaults to the first day of the current month.
            fechaIni.Date = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
        }

#if GENERAL_WEB_CONTROLLER
        //-------------------------------------------------------------
        private async void MnuCancelar_Clicked(object sender, EventArgs e)
        {
            if (await DisplayAlert("Cancelar Solicitud", "¿Seguro desea cancelar la solicitud seleccionada?", "Si", "No") == false)
            {
                return;
            }
            try
            {
                var itm = (sender as MenuItem).CommandParameter;
                // CommandParameter is expected to hold the request Id. Convert.ToInt64 throws on a
                // value that is not numeric, and the catch turns that into an alert. An Id with no
                // match does nothing.
                var sol = viewModel.SolicitudesList.Cast<Solicitud>().Where(x => x.Id == Convert.ToInt64(itm)).FirstOrDefault();
                if (sol != null)
                {
                    
                    // Supervisors, both project and regular, move the request to CORAZON; everyone
                    // else moves it to CANCELADA. The change is made on the local object first,
                    // then saved, then the list is reloaded from the view model.
                    sol.CambiarEstado(viewModel.IsSupervisorProyecto || viewModel.IsSuperVisor ? Solicitud.Estado_Solicitud.CORAZON : Solicitud.Estado_Solicitud.CANCELADA, AppBase.gUsuario.NombreUsuario);
                    await AppBase.GeneralWebController.GuardarSolicitud(sol);
                    viewModel.RefillListSolicitud();
                }
            }
            catch (Exception err)
            {
                await DisplayAlert("Cancelar Action", $"ERROR: {err.Message}", "OK");
            }
        }
        //-------------------------------------------------------------
        private async void MnuActionReplicar_Clicked(Object sender, EventArgs e)
        {
            if (viewModel.SolicitudSelected == null)
            {
                await DisplayAlert("Replicar Solicitud", "No ha seleccionado una solicitud para replicar", "OK");
                return;
            }
            // Only a request whose type data is DiaLaborales and whose state is NO_PROCEDE_RRHH
            // may be copied. Every other combination stops with a message before anything is
            // saved.
            if (viewModel.SolicitudSelected.Tipo.Datos.Equals(typeof(DiaLaborales).FullName))
            {
                if (viewModel.SolicitudSelected.Estado != Solicitud.Estado_Solicitud.NO_PROCEDE_RRHH)
                {
                    await DisplayAlert("No se puede replicar por Tipo solicitud", "Solo una solicitud 'Día Laboral' en Estado 'No Procede' se puede replicar", "OK");
                    return;
                }
            }
            else
            {
                await DisplayAlert("No se puede replicar por Tipo solicitud", "Solo una solicitud 'Día Laboral' se puede replicar", "OK");
                return;
            }
            // Copying is refused when the user's SupervisoresOf equals the request's
            // Cod_Supervisor_Aprueba.
            if (AppBase.gUsuario.SupervisoresOf == viewModel.SolicitudSelected.Cod_Supervisor_Aprueba)
            {
                await DisplayAlert("No se puede replicar", "La solicitud, ya no cuenta con un cordian de aprobación valido.", "OK");
                return;
            }
            // The month name in the prompt comes from FechaInicio with the "MMMM" format, so it
            // follows the device culture.
            if (await DisplayAlert("Replicar", $"Desea replicar la solicitud selecionada para todo el mes de {viewModel.SolicitudSelected.VacacionesAux.FechaInicio.Value.ToString("MMMM")}", "Si", "No"))
            {
                try
                {
                    // The loading overlay is shown only after the user confirms, and the finally
                    // block always hides it, even when saving throws.
                    GlobalVar.gLoading.Show();
                    var NewSol = viewModel.SolicitudSelected;
                    var ListDates = new List<(DateTime, DateTime, TimeSpan, TimeSpan)>();
                    // FechaInicio must have a value. Its year and month set the month that is
                    // filled.
                    DateTime fecha = new DateTime(NewSol.VacacionesAux.FechaInicio.Value.Year, NewSol.VacacionesAux.FechaInicio.Value.Month, 1);

                    // The loop walks one calendar month from its first day and stops as soon as
                    // AddDays rolls into the next month. For a source request dated Wednesday 10
                    // of a 30-day month whose first day is a Monday, there are 22 weekdays, so 21
                    // dates are queued: every weekday except the 10th.
                    while (fecha.Month == NewSol.VacacionesAux.FechaInicio.Value.Month)
                    {
                        // Saturdays, Sundays and the day of the source request are left out, so
                        // the copies never duplicate the original date. Public holidays are not
                        // checked here.
                        if (fecha.DayOfWeek == DayOfWeek.Saturday || fecha.DayOfWeek == DayOfWeek.Sunday || fecha.Date == NewSol.VacacionesAux.FechaInicio.Value.Date)
                        {
                            fecha = fecha.AddDays(1);
                            continue;
                        }
                        // Each entry covers a single day, with the same date as start and end, and
                        // reuses the source request's start and end hours. HoraInicio and HoraFin
                        // must have values, or .Value throws and the catch below shows the error.
                        ListDates.Add((fecha.Date, fecha.Date, NewSol.VacacionesAux.HoraInicio.Value, NewSol.VacacionesAux.HoraFin.Value));
                        fecha = fecha.AddDays(1);
                    }
                    // All dates go to the server in one call, saved under the current user's name
                    // and Trabajador, not the original requester's. An empty or null return means
                    // success; any other string is shown as the error message.
                    var setError = await AppBase.GeneralWebController.GuardarSolicitudes(NewSol.Tipo, NewSol.Titulo, NewSol.Motivo, AppBase.gUsuario.NombreUsuario, AppBase.gUsuario.Trabajador, ListDates);
                    if (string.IsNullOrEmpty(setError))
                    {
                        await DisplayAlert("Solicitudes replicadas", "Las solicitudes han sido replicadas y guardadas en nombre del supervisor", "Ok");
                    }
                    else
                    {
                        await DisplayAlert("Error en solicitudes", setError, "Ok");
                    }

                }
                catch (Exception err)
                {
                    await DisplayAlert("Replicar solicitudes Action", $"ERROR: {err.Message}", "OK");
                }
                finally
                {
                    GlobalVar.gLoading.Hide();
                }
            }
        }
#endif
        //-------------------------------------------------------------
        private void MnuRespuestas_Clicked(object sender, EventArgs e)
        {
            try
            {
                var itm = ((MenuItem)sender).CommandParameter;
                var sol = viewModel.SolicitudesList.Where(itm_ => itm_.Id == Convert.ToInt64(itm)).FirstOrDefault();
                if (sol != null)
                {
                    Respuestas(sol);
                }
            }
            catch (Exception err)
            {
                DisplayAlert("Respuestas Action", $"ERROR: {err.Message}", "OK");
            }
        }
        //-------------------------------------------------------------
        private void FechaIni_DateSelected(object sender, DateChangedEventArgs e)
        {
            viewModel.SolicitudesList = null;
        }
#if GENERAL_WEB_CONTROLLER
        //-------------------------------------------------------------
        private async void BtnCancelarSolicitud_Tapped(object sender, EventArgs e)
        {
            if (viewModel.SolicitudSelected == null)
                return;
            if (await DisplayAlert("Cancelar Solicitud", "¿Seguro desea cancelar la solicitud seleccionada?", "Si", "No") == false)
            {
                return;
            }

            try
            {
                // Same state rule as the context-menu Cancel, applied to the selected request.
                viewModel.SolicitudSelected.CambiarEstado(viewModel.IsSupervisorProyecto || viewModel.IsSuperVisor ? Solicitud.Estado_Solicitud.CORAZON : Solicitud.Estado_Solicitud.CANCELADA, AppBase.gUsuario.NombreUsuario);
                await AppBase.GeneralWebController.GuardarSolicitud(viewModel.SolicitudSelected);
                viewModel.RefillListSolicitud();
            }
            catch (Exception err)
            {
                await DisplayAlert("Cancelar Action", $"ERROR: {err.Message}", "OK");
            }
        }
        //-------------------------------------------------------------
        private async void BtnReplicarSolicitud_Tapped(object sender, EventArgs e)
        {
            if (viewModel.SolicitudSelected == null)
            {
                await DisplayAlert("Replicar Solicitud", "No ha seleccionado una solicitud para replicar", "OK");
                return;
            }
            if (viewModel.SolicitudSelected.Tipo.Datos.Equals(typeof(DiaLaborales).FullName))
            {
                if (viewModel.SolicitudSelected.Estado != Solicitud.Estado_Solicitud.NO_PROCEDE_RRHH)
                {
                    await DisplayAlert("No se puede replicar por Tipo solicitud", "Solo una solicitud 'Día Laboral' en Estado 'No Procede' se puede replicar", "OK");
                    return;
                }
            }
            else
            {
                await DisplayAlert("No se puede replicar por Tipo solicitud", "Solo una solicitud 'Día Laboral' se puede replicar", "OK");
                return;
            }
            if (AppBase.gUsuario.SupervisoresOf == viewModel.SolicitudSelected.Cod_Supervisor_Aprueba)
            {
                await DisplayAlert("No se puede replicar", "La solicitud, ya no cuenta con un cordian de aprobación valido.", "OK");
                return;
            }
            if (await DisplayAlert("Replicar", $"Desea replicar la solicitud selecionada para todo el mes de {viewModel.SolicitudSelected.VacacionesAux.FechaInicio.Value.ToString("MMMM")}", "Si", "No"))
            {
                try
                {
                    GlobalVar.gLoading.Show();
                    var NewSol = viewModel.SolicitudSelected;
                    var ListDates = new List<(DateTime, DateTime, TimeSpan, TimeSpan)>();
                    DateTime fecha = new DateTime(NewSol.VacacionesAux.FechaInicio.Value.Year, NewSol.VacacionesAux.FechaInicio.Value.Month, 1);

                    while (fecha.Month == NewSol.VacacionesAux.FechaInicio.Value.Month)
                    {
                        if (fecha.DayOfWeek == DayOfWeek.Saturday || fecha.DayOfWeek == DayOfWeek.Sunday || fecha.Date == NewSol.VacacionesAux.FechaInicio.Value.Date)
                        {
                            fecha = fecha.AddDays(1);
                            continue;
                        }
                        ListDates.Add((fecha.Date, fecha.Date, NewSol.VacacionesAux.HoraInicio.Value, NewSol.VacacionesAux.HoraFin.Value));
                        fecha = fecha.AddDays(1);
                    }
                    var setError = await AppBase.GeneralWebController.GuardarSolicitudes(NewSol.Tipo, NewSol.Titulo, NewSol.Motivo, AppBase.gUsuario.NombreUsuario, AppBase.gUsuario.Trabajador, ListDates);
                    if (string.IsNullOrEmpty(setError))
                    {
                        await DisplayAlert("Solicitudes replicadas", "Las solicitudes han sido replicadas y guardadas en nombre del supervisor", "Ok");
                    }
                    else
                    {
                        await DisplayAlert("Error en solicitudes", setError, "Ok");
                    }

                }
                catch (Exception err)
                {
                    await DisplayAlert("Replicar solicitudes Action", $"ERROR: {err.Message}", "OK");
                }
                finally
                {
                    GlobalVar.gLoading.Hide();
                }
            }
           
        }
#endif
        //-------------------------------------------------------------
        private void BtnRespuestasSolicitud_Tapped(object sender, EventArgs e)
        {
            if (viewModel.SolicitudSelected != null)
            {
                Respuestas(viewModel.SolicitudSelected);
            }
        }

#if GENERAL_WEB_CONTROLLER
        //-------------------------------------------------------------
        private async void BtnNuevaSolicitud_Tapped(object sender, EventArgs e)
        {
            try
            {
                if (viewModel.SolicitudSelected != null)
                {
                    GlobalVar.gLoading.Show();
                    await Task.Delay(10);
                    // The short delay gives the loading overlay a chance to render before the web
                    // call starts.
                    var resp = await AppBase.GeneralWebController.RespuestaSolicitud(viewModel.SolicitudSelected);
                    // The document is opened only when the call succeeds, the request has a
                    // document, and the returned bytes are not empty. Otherwise the server's error
                    // text or a fixed message is shown.
                    if (resp.Result)
                    {
                        if (viewModel.SolicitudSelected.ExisteDocumento)
                        {
                            // On success, resp.Object is cast to Documento. Any other type throws
                            // and ends in the catch.
                            var currentDoc = (Documento)resp.Object;
                            if (currentDoc.BytesDoc != null && currentDoc.BytesDoc.Length > 0)
                            {
                                await AppBase.OpenFileInMemory(currentDoc);
                            }
                            else
                                await DisplayAlert("Respuestas Action", resp.ResponseError, "OK");
                        }
                        else
                            await DisplayAlert("Respuestas Action", "La solicitud no requiere adjuntar documentos", "OK");
                    }
                    else
                    {
                        await DisplayAlert("Respuestas Action", resp.ResponseError, "OK");
                    }
                }
            }
            catch (Exception err)
            {
                await DisplayAlert("Respuestas Action", $"ERROR: {err.Message}", "OK");
            }
            finally
            {
                GlobalVar.gLoading.Hide();
            }
        }
        //###########################################  BTN ACEPTAR #########################################
        private async void BtnAceptarSolicitud_Tapped(object sender, EventArgs e)
        {
            if (viewModel.SolicitudSelected == null)
                return;
            try
            {
                // In review mode Accept answers the request directly; otherwise it opens the
                // responses page.
                if (viewModel.isRevision)
                {
                    await Respond(viewModel.SolicitudSelected);
                }
                else
                {
                    Respuestas(viewModel.SolicitudSelected);
                }

            }
            catch (Exception err)
            {
                AppBase.gErrorController.SaveError("frmListado->BtnAceptarSolicitud_Tapped", err);
                await DisplayAlert("Error", err.Message, "Ok");
            }
        }
#endif
        //-------------------------------------------------------------
        private async void Respuestas(Solicitud sol)
        {
            try
            {
                // After the responses page returns, the selected request is fetched again so that
                // its state and responses are current.
                await Principal_controllers.OpenSolicitudes_respuestas(Navigation, sol, viewModel.IsSuperVisor);
                await RefreshLista();
            }
            catch (Exception err)
            {
                await DisplayAlert("Respuestas Action", $"ERROR: {err.Message}", "OK");
            }
        }
        //-------------------------------------------------------------
#if GENERAL_WEB_CONTROLLER
        async Task<bool> RefreshLista()
        {
            try
            {
                if (viewModel.SolicitudSelected != null)
                {
                    // SolicitudSelected is replaced by the fresh copy from the server, matched by
                    // Id.
                    viewModel.SolicitudSelected = await AppBase.GeneralWebController.GetSolicitudsOne(viewModel.SolicitudSelected.Id);
                    // Returns true when one of the responses has Id -1. Any failure also returns
                    // true, and the loading overlay is always hidden.
                    return viewModel.SolicitudSelected.Respuestas.Find(itm => itm.Id == -1) != null;
                }
                return true;
            }
            catch (Exception)
            {
                return true;
            }
            finally
            {
                GlobalVar.gLoading.Hide();
            }
        }
#else
        async Task<bool> RefreshLista()
        {
            try
            {
                // The list is reloaded from the server for the last chosen status.
                return await GetSolicitudesList();
            }
            catch (Exception)
            {
                return true;
            }
        }
#endif
        //-------------------------------------------------------------
        private void LstSolicitudes_ItemSelected(object sender, SelectedItemChangedEventArgs e)
        {
            // A deselection (null item) changes nothing.
            if (e.SelectedItem == null) return;
            try
            {
                // The cast assumes that the selected item is a Solicitud.
                var objSolicitud = (Solicitud)e.SelectedItem;
                viewModel.SolicitudSelected = objSolicitud;
                // Review mode drives the buttons from the request's own flags, and copying is
                // never offered there. Outside review mode the buttons follow the request's state
                // and the user's supervisor link.
                if (viewModel.isRevision)
                {
                    btnNuevaSolicitud.IsVisible = objSolicitud.ExisteDocumento;
                    viewModel.BtnAceptarVisible = objSolicitud.MostrarRespuestaOk;
                    viewModel.BtnCancelVisible = objSolicitud.MostrarRespuestaCancel;
                    viewModel.BtnRespuestaVisible = (objSolicitud.Count > 0);
                    viewModel.BtnReplicarVisible = false;
                }
                else
                {
                    // This button opens the attached document. Outside review mode it shows only
                    // for users with a non-empty SupervisoresOf.
                    btnNuevaSolicitud.IsVisible = !(string.IsNullOrEmpty(AppBase.gUsuario.SupervisoresOf));
                    viewModel.BtnCancelVisible = (objSolicitud.Estado == Solicitud.Estado_Solicitud.Espera) ||
                        (objSolicitud.Estado == Solicitud.Estado_Solicitud.Aceptada &&
                         objSolicitud.ApplyDateStart.HasValue && objSolicitud.ApplyDateStart.Value > DateTime.Now.Date);
                    // Accept shows once a supervisor has confirmed, or for an Espera request that
                    // needs a document.
                    viewModel.BtnAceptarVisible = objSolicitud.Estado == Solicitud.Estado_Solicitud.Aceptada || (objSolicitud.RequiereDoc &&
                        objSolicitud.Estado == Solicitud.Estado_Solicitud.Espera);
                    viewModel.BtnRespuestaVisible = ((objSolicitud.Count > 0) || (objSolicitud.PorRevisar));
                    viewModel.BtnReplicarVisible = (objSolicitud.Estado == Solicitud.Estado_Solicitud.Rechazada);
                }
            }
            catch (Exception err)
            {
                DisplayAlert("Selected Item Action", $"ERROR: {err.Message}", "OK");
            }
        }
        //-------------------------------------------------------------
        private async void cboEstados_SelectedIndexChanged(object sender, EventArgs e)
        {
            // After the status filter changes, the action buttons are hidden until a request is
            // selected again, because the previous selection may no longer be in the list.
            await viewModel.EstadoSelectedChanged();
            viewModel.BtnAceptarVisible = false;
            viewModel.BtnCancelVisible = false;
            viewModel.BtnReplicarVisible = false;
            viewModel.BtnRespuestaVisible = false;
        }
        //-------------------------------------------------------------
        private async void txtTrabajador_TextChanged(object sender, TextChangedEventArgs e)
        {
            // The list is reloaded only once the worker filter holds three or more characters.
            // Shorter text leaves the current list untouched.
            if (txtTrabajador.Text.Length >= 3)
            {
                await GetSolicitudesList();
            }
        }

        /// <summary>
        /// Does nothing when no request is selected.
        /// </summary>
        private async void ON_AceptarSolicitudClicked(object sender, EventArgs e)
        {

            if (viewModel.SolicitudSelected != null)
            {
                try
                {
                    // Outside review, acceptance continues on the photo page, so no confirmation or list
                    // reload happens here.
                    if (!viewModel.isRevision)
                    {
                        var pagePhotos = new Solicitudes_TakePhoto((int)viewModel.SolicitudSelected.Id);
                        await Navigation.PushAsync(pagePhotos);
                    }
                    else
                    {
                        var okAceptar = await AppUtilities.Solicitud_Aceptar(viewModel.SolicitudSelected, viewModel.IsSuperVisor);
                        // A false result shows nothing and keeps the list as it is; only exceptions reach the
                        // error alert.
                        if (okAceptar)
                        {
                            await DisplayAlert("Aceptar solicitud", "Solicitud aceptada correctamente", "OK");
                            await RefreshLista();
                        }
                    }
                }
                catch (Exception ex)
                {
                    await DisplayAlert("Aceptar solicitud", "Error: " + ex.Message, "Aceptar");
                }
            }
        }

        private async void ON_CancelarSolicitudClicked(object sender, EventArgs e)
        {
            if (viewModel.SolicitudSelected != null){
                try
                {

                    // Only a pending request offers the choice between cancelling it and rejecting its
                    // document; any other state goes straight to cancellation.
                    if (viewModel.SolicitudSelected.Estado != Solicitud.Estado_Solicitud.Espera){
                        var okCancelar = await AppUtilities.Solicitud_Cancelar(viewModel.SolicitudSelected, viewModel.IsSuperVisor);
                        if (okCancelar){
                            await DisplayAlert("Cancelar solicitud", "Solicitud cancelada correctamente", "OK");
                            await RefreshLista();
                        }
                    }
                    else{
                        string action = "";
                        // The action sheet returns the cancel-button text (Volver) when dismissed, which matches
                        // neither option, so nothing happens.
                        action = await DisplayActionSheet("Seleccione una de las dos opciones disponibles", AppResources.Volver, null, AppResources.Cancelarsolicitud, AppResources.RechazarDocumento);
                        if (action == AppResources.Cancelarsolicitud){
                            var okCancelar = await AppUtilities.Solicitud_Cancelar(viewModel.SolicitudSelected, viewModel.IsSuperVisor);
                            if (okCancelar){
                                await DisplayAlert("Cancelar solicitud", "Solicitud cancelada correctamente", "OK");
                                await RefreshLista();
                            }
                        }
                        else if (action == AppResources.RechazarDocumento){
                            // Rejecting the document reuses the cancellation title and message in its
                            // confirmation.
                            var okCancelar = await AppUtilities.Solicitud_RechazarDocumento(viewModel.SolicitudSelected);
                            if (okCancelar){
                                await DisplayAlert("Cancelar solicitud", "Solicitud cancelada correctamente", "OK");
                                await RefreshLista();
                            }
                        }

                    }
                }
                catch (Exception ex)
                {
                    await DisplayAlert("Cancelar solicitud", "Error: " + ex.Message, "Aceptar");
                }
            }
        }

        private async void ON_NuevaSolicitudClicked(object sender, EventArgs e)
        {
            // In review mode this button opens the attached proof instead of starting a new request;
            // with no selection or no document it does nothing.
            if (viewModel.isRevision)
            {
                if (viewModel.SolicitudSelected != null && viewModel.SolicitudSelected.ExisteDocumento)
                {
                    try
                    {

                        FilePicked result = await AppUtilities.GetConnectedWS().PropuestasGetJustificante(viewModel.SolicitudSelected.Id);
                        if (result != null)
                        {
                            var pageVP = new Solicitudes_ViewPhoto(result.ImageBase64);
                            await Navigation.PushAsync(pageVP);
                        }
                    }
                    catch (Exception)
                    {
                        // Any failure fetching the proof is reported with a fixed message instead of the
                        // exception text.
                        AppUtilities.Mensajes_Error(AppResources.CannotViewDocument, "Error");
                    }
                }
            }
            else
            { 
                await Principal_controllers.OpenSolicitudes_nueva(Navigation, viewModel);
            }
        }

        private async void ON_ReplicarSolicitudClicked(object sender, EventArgs e)
        {
            if (viewModel.SolicitudSelected != null) {
                try {
                    var okReplicar = await AppUtilities.Solicitud_Replicar(viewModel.SolicitudSelected, viewModel.IsSuperVisor);
                    if (okReplicar) {
                        await DisplayAlert("Responder solicitud", "Respuesta agregada correctamente", "OK");
                        await RefreshLista();
                    }
                }
                catch (Exception ex){
                    await DisplayAlert("Responder solicitud", "Error: " + ex.Message, "Aceptar");
                }
            }
        }

        private void ON_MenuItemClicked(object sender, EventArgs e)
        {

            MenuItem mi = (MenuItem)sender;

            // Matching is on the menu text itself, so these labels must stay identical to the menu
            // items' Text values.
            switch (mi.Text)
            {

                case "Aceptar":

                    // CommandParameter must convert to a number; if no item has that Id, the selection
                    // becomes null and the action buttons do nothing.
                    viewModel.SolicitudSelected = viewModel.SolicitudesList.FirstOrDefault(itm => itm.Id == Convert.ToInt64(mi.CommandParameter));

                    break;

                case "Cancelar":

                    viewModel.SolicitudSelected = viewModel.SolicitudesList.FirstOrDefault(itm => itm.Id == Convert.ToInt64(mi.CommandParameter));

                    break;

                case "Replicar":
                    viewModel.SolicitudSelected = viewModel.SolicitudesList.FirstOrDefault(itm => itm.Id == Convert.ToInt64(mi.CommandParameter));

                    break;

                default:
                    break;
            }
        }

        /// <summary>
        /// async void is required for the event handler signature, so every failure must be caught
        /// here or it would escape unobserved.
        /// </summary>
        private async void sol_cancelar(object sender, EventArgs e)
        {
            try
            {
                MenuItem mi = (MenuItem)sender;
                // Looks up the entry by the id carried in the menu item's CommandParameter, which
                // must convert to a number or the catch shows the error.
                Solicitud sol = viewModel.SolicitudesList.Where(x => x.Id == Convert.ToInt64(mi.CommandParameter)).FirstOrDefault();

                if (sol != null)
                {
                    // Confirmation and list refresh happen only when the cancel call reports true;
                    // a false result leaves the list untouched and shows nothing.
                    if(await AppUtilities.Solicitud_Cancelar(sol, viewModel.IsSuperVisor))
                    {
                        await DisplayAlert("Cancelar solicitud", "Solicitud cancelada correctamente", "OK");
                        await RefreshLista();
                    }
                }
            }
            catch (Exception ex)
            {
                await DisplayAlert("Cancelar Solicitud", "ERROR: " + ex.Message, "OK");
            }
        }



        private async void sol_respondida(object sender, EventArgs e)
        {
            try
            {
                MenuItem mi = (MenuItem)sender;
                Solicitud sol = viewModel.SolicitudesList.Where(x => x.Id == Convert.ToInt64(mi.CommandParameter)).FirstOrDefault();

                // Unlike the other handlers, sol is not null-checked here, so a missing id is
                // passed through as null.
                await Principal_controllers.OpenSolicitudes_respuestas(Navigation, sol, viewModel.IsSuperVisor);

                // Reloads after returning from the replies page, since replies may have changed
                // the request's state.
                await RefreshLista();
            }
            catch (Exception ex)
            {
                await DisplayAlert("Respuestas Action", "ERROR: " + ex.Message, "OK");
            }
        }


        private async void sol_replicar(object sender, EventArgs e)
        {
            try
            {
                MenuItem mi = (MenuItem)sender;
                Solicitud sol = viewModel.SolicitudesList.Where(x => x.Id == Convert.ToInt64(mi.CommandParameter)).FirstOrDefault();

                if (sol != null)
                {
                    if (await AppUtilities.Solicitud_Replicar(sol, viewModel.IsSuperVisor))
                    {
                        await DisplayAlert("Responder solicitud", "Respuesta agregada correctamente", "OK");
                        await RefreshLista();
                    }
                }
            }
            catch (Exception ex)
            {
                await DisplayAlert("Responder solicitud", "ERROR: " + ex.Message, "OK");
            }
        }

        private async System.Threading.Tasks.Task<bool> GetSolicitudesList()
        {
            // Clears the list before reloading so stale entries are not shown while the request
            // for the last chosen status runs.
            viewModel.SolicitudesList = null;
            return await viewModel.GetSolicitudes(viewModel.LastEstado);
        }

        /// <summary>
        /// Builds one supervisor card for the list. Every text, colour and image comes from a binding, so the
        /// item type must expose Nombre, FechaText, EstadoText, TipoText, GetApplyDate, Mensaje,
        /// EstadoImageSource, CantidadElementosText/Color, DiasFaltanText/Color and ColorFondo.
        /// </summary>
        private ViewCell CreateSolicitudCell ()
        {
            var darkBlue = Color.FromHex ("#023366");

            // Rows 0-3 and 5 have fixed heights and only row 4 (the message) is auto-sized, so the
            // card grows with the message alone. Column widths are star weights summing to 100, so
            // 15/50/15/20 are percentages of the card width.
            var grid = new Grid
            {
                HorizontalOptions = LayoutOptions.FillAndExpand,
                RowSpacing = 0,
                RowDefinitions =
                {
                    new RowDefinition { Height = new GridLength (25) },
                    new RowDefinition { Height = new GridLength (12) },
                    new RowDefinition { Height = new GridLength (18) },
                    new RowDefinition { Height = new GridLength (18) },
                    new RowDefinition (),
                    new RowDefinition { Height = new GridLength (12) }
                },
                ColumnDefinitions =
                {
                    new ColumnDefinition { Width = new GridLength (15, GridUnitType.Star) },
                    new ColumnDefinition { Width = new GridLength (50, GridUnitType.Star) },
                    new ColumnDefinition { Width = new GridLength (15, GridUnitType.Star) },
                    new ColumnDefinition { Width = new GridLength (20, GridUnitType.Star) }
                }
            };

            var nombreLabel = CreateCellLabel (0, 0, 2, NamedSize.Small, LayoutOptions.Start);
            nombreLabel.TextColor = Color.DarkGreen;
            // The name spans rows 0 and 1 on the left, so the date (row 0) and status (row 1) sit
            // stacked beside it in columns 2-3.
            Grid.SetRowSpan (nombreLabel, 2);
            nombreLabel.SetBinding (Label.TextProperty, "Nombre");
            grid.Children.Add (nombreLabel);

            var fechaLabel = CreateCellLabel (0, 2, 2, NamedSize.Micro, LayoutOptions.End);
            fechaLabel.TextColor = Color.Gray;
            fechaLabel.SetBinding (Label.TextProperty, "FechaText");
            grid.Children.Add (fechaLabel);

            var estadoLabel = CreateCellLabel (1, 2, 2, NamedSize.Micro, LayoutOptions.End);
            estadoLabel.TextColor = Color.Gray;
            estadoLabel.FontAttributes = FontAttributes.Italic;
            estadoLabel.Margin = new Thickness (0, 0, 3, 0);
            estadoLabel.SetBinding (Label.TextProperty, "EstadoText");
            grid.Children.Add (estadoLabel);

            var tipoCaption = CreateCellLabel (2, 0, 1, NamedSize.Small, LayoutOptions.StartAndExpand);
            tipoCaption.Text = AppResources.TipoText;
            tipoCaption.TextColor = darkBlue;
            grid.Children.Add (tipoCaption);

            var tipoLabel = CreateCellLabel (2, 1, 2, NamedSize.Small, LayoutOptions.StartAndExpand);
            tipoLabel.TextColor = darkBlue;
            tipoLabel.SetBinding (Label.TextProperty, "TipoText");
            grid.Children.Add (tipoLabel);

            var fechaCaption = CreateCellLabel (3, 0, 1, NamedSize.Small, LayoutOptions.StartAndExpand);
            fechaCaption.Text = AppResources.FechaText;
            fechaCaption.TextColor = darkBlue;
            grid.Children.Add (fechaCaption);

            var applyDateLabel = CreateCellLabel (3, 1, 2, NamedSize.Small, LayoutOptions.StartAndExpand);
            applyDateLabel.TextColor = darkBlue;
            applyDateLabel.SetBinding (Label.TextProperty, "GetApplyDate");
            grid.Children.Add (applyDateLabel);

            var mensajeLabel = CreateCellLabel (4, 0, 4, NamedSize.Small, LayoutOptions.StartAndExpand);
            mensajeLabel.TextColor = Color.Black;
            mensajeLabel.SetBinding (Label.TextProperty, "Mensaje");
            grid.Children.Add (mensajeLabel);

            var estadoImage = new Image
            {
                HorizontalOptions = LayoutOptions.End,
                VerticalOptions = LayoutOptions.Center,
                Margin = new Thickness (0, 0, 2, 0)
            };
            // The status icon shares rows 2-3 with the type and date lines. It stays in column 3
            // because those labels span only columns 1-2.
            Grid.SetRow (estadoImage, 2);
            Grid.SetColumn (estadoImage, 3);
            Grid.SetRowSpan (estadoImage, 2);
            estadoImage.SetBinding (Image.SourceProperty, "EstadoImageSource");
            grid.Children.Add (estadoImage);

            var cantidadLabel = CreateCellLabel (5, 0, 2, NamedSize.Micro, LayoutOptions.Start);
            cantidadLabel.SetBinding (Label.TextColorProperty, "CantidadElementosColor");
            cantidadLabel.SetBinding (Label.TextProperty, "CantidadElementosText");
            grid.Children.Add (cantidadLabel);

            var diasLabel = CreateCellLabel (5, 2, 2, NamedSize.Micro, LayoutOptions.End);
            diasLabel.SetBinding (Label.TextColorProperty, "DiasFaltanColor");
            diasLabel.SetBinding (Label.TextProperty, "DiasFaltanText");
            grid.Children.Add (diasLabel);

            var frame = new Frame
            {
                CornerRadius = 10,
                HorizontalOptions = LayoutOptions.FillAndExpand,
                HasShadow = true,
                OutlineColor = darkBlue,
                Padding = new Thickness (10),
                Margin = new Thickness (5),
                Content = grid
            };
            // The background is bound per item, so it overrides any fixed card colour.
            frame.SetBinding (VisualElement.BackgroundColorProperty, "ColorFondo");

            var cell = new ViewCell { View = frame };
            // The handler is wired on every cell, so it runs each time the cell is given or reused
            // for an item.
            cell.BindingContextChanged += ViewCell_BindingContextChanged;
            return cell;
        }

        private static Label CreateCellLabel (int row, int column, int columnSpan, NamedSize fontSize, LayoutOptions horizontalOptions)
        {
            var label = new Label
            {
                FontSize = Device.GetNamedSize (fontSize, typeof (Label)),
                HorizontalOptions = horizontalOptions
            };
            Grid.SetRow (label, row);
            Grid.SetColumn (label, column);
            // Grid's default span is 1, so a span is set only when wider.
            if (columnSpan > 1)
                Grid.SetColumnSpan (label, columnSpan);
            return label;
        }

        /// <summary>
        /// Shared by every worker card: used as the frame border and as the text colour of the titles and
        /// the type, date and assignee values.
        /// </summary>
        private static readonly Color TextoColor = Color.FromHex("#023366");

        /// <summary>
        /// Builds one worker card as a template; values come from bindings on the item set as the
        /// cell's binding context, so one method serves every worker row.
        /// </summary>
        private ViewCell CreateSolicitudCellTrabajador()
        {
            var cell = new ViewCell();
            // Subscribed before any binding context is set, so the handler also runs when the cell
            // first receives its item and each time it is reused for another item.
            cell.BindingContextChanged += ViewCell_BindingContextChanged;

            var frame = new Frame
            {
                CornerRadius = 10f,
                HorizontalOptions = LayoutOptions.FillAndExpand,
                HasShadow = true,
                BorderColor = TextoColor,
                Padding = new Thickness(10),
                Margin = new Thickness(5)
            };
            // The background is bound per item rather than fixed, so every card can show its own
            // request colour.
            frame.SetBinding(VisualElement.BackgroundColorProperty, "ColorFondo");

            var grid = new Grid
            {
                HorizontalOptions = LayoutOptions.FillAndExpand,
                RowSpacing = 0
            };
            // Fixed row heights, in order: date, status, type, date, assignee, message, counters.
            // Only row 5 (the message) has auto height, so a long message makes just that card
            // taller.
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(25) });
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(12) });
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(18) });
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(18) });
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(18) });
            grid.RowDefinitions.Add(new RowDefinition());
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(12) });
            // Star widths add up to 100, so the columns take 15%, 50%, 15% and 20% of the card's
            // width.
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(15, GridUnitType.Star) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(50, GridUnitType.Star) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(15, GridUnitType.Star) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(20, GridUnitType.Star) });

            // Named sizes differ by platform, so they are read once here and reused for all the
            // small labels.
            double micro = Device.GetNamedSize(NamedSize.Micro, typeof(Label));
            double small = Device.GetNamedSize(NamedSize.Small, typeof(Label));

            var fechaLabel = new Label
            {
                TextColor = Color.Gray,
                FontSize = micro,
                HorizontalOptions = LayoutOptions.End
            };
            fechaLabel.SetBinding(Label.TextProperty, "FechaText");
            // Columns 2 and 3 together: the date and the status sit right-aligned over the status
            // icon column.
            AddToGrid(grid, fechaLabel, 0, 2, 2);

            var estadoLabel = new Label
            {
                TextColor = Color.Gray,
                FontSize = micro,
                HorizontalOptions = LayoutOptions.End,
                FontAttributes = FontAttributes.Italic,
                Margin = new Thickness(0, 0, 3, 0)
            };
            estadoLabel.SetBinding(Label.TextProperty, "EstadoText");
            AddToGrid(grid, estadoLabel, 1, 2, 2);

            var tipoTitulo = new Label
            {
                Text = AppResources.TipoText,
                TextColor = TextoColor,
                FontSize = small,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            AddToGrid(grid, tipoTitulo, 2, 0, 1);

            var tipoLabel = new Label
            {
                TextColor = TextoColor,
                FontSize = small,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            tipoLabel.SetBinding(Label.TextProperty, "TipoText");
            AddToGrid(grid, tipoLabel, 2, 1, 2);

            var estadoImage = new Image
            {
                HorizontalOptions = LayoutOptions.End,
                VerticalOptions = LayoutOptions.Center,
                Margin = new Thickness(0, 0, 2, 0)
            };
            // Spans rows 2 and 3 in the last column, so the icon sits beside the type and date
            // lines without making those rows taller.
            Grid.SetRow(estadoImage, 2);
            Grid.SetColumn(estadoImage, 3);
            Grid.SetRowSpan(estadoImage, 2);
            estadoImage.SetBinding(Image.SourceProperty, "EstadoImageSource");
            grid.Children.Add(estadoImage);

            var fechaTitulo = new Label
            {
                Text = AppResources.FechaText,
                TextColor = TextoColor,
                FontSize = small,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            AddToGrid(grid, fechaTitulo, 3, 0, 1);

            var fechaSolicitudLabel = new Label
            {
                TextColor = TextoColor,
                FontSize = small,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            fechaSolicitudLabel.SetBinding(Label.TextProperty, "GetApplyDate");
            AddToGrid(grid, fechaSolicitudLabel, 3, 1, 2);

            // A fixed size of 9 rather than a named size, so this row stays within its 18-unit
            // height on every platform.
            var asignadoTitulo = new Label
            {
                Text = AppResources.SOL_AsignadoA,
                TextColor = TextoColor,
                FontSize = 9,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            AddToGrid(grid, asignadoTitulo, 4, 0, 1);

            var asignadoLabel = new Label
            {
                TextColor = TextoColor,
                FontSize = 9,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            asignadoLabel.SetBinding(Label.TextProperty, "AsignadoA");
            AddToGrid(grid, asignadoLabel, 4, 1, 2);

            var mensajeLabel = new Label
            {
                TextColor = Color.Black,
                FontSize = small,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            mensajeLabel.SetBinding(Label.TextProperty, "Mensaje");
            // Spans all four columns, so the message uses the full width of the card.
            AddToGrid(grid, mensajeLabel, 5, 0, 4);

            var cantidadLabel = new Label
            {
                HorizontalOptions = LayoutOptions.Start,
                FontSize = micro
            };
            cantidadLabel.SetBinding(Label.TextColorProperty, "CantidadElementosColor");
            cantidadLabel.SetBinding(Label.TextProperty, "CantidadElementosText");
            // The item count starts at the left and the days remaining (columns 2 and 3) end at
            // the right of the same bottom row.
            AddToGrid(grid, cantidadLabel, 6, 0, 2);

            var diasLabel = new Label
            {
                HorizontalOptions = LayoutOptions.End,
                FontSize = micro
            };
            diasLabel.SetBinding(Label.TextColorProperty, "DiasFaltanColor");
            diasLabel.SetBinding(Label.TextProperty, "DiasFaltanText");
            AddToGrid(grid, diasLabel, 6, 2, 2);

            frame.Content = grid;
            cell.View = frame;
            return cell;
        }

        /// <summary>
        /// Sets a span only when it is greater than 1, since a single column is already the grid
        /// default.
        /// </summary>
        private static void AddToGrid(Grid grid, View view, int row, int column, int columnSpan)
        {
            Grid.SetRow(view, row);
            Grid.SetColumn(view, column);
            if (columnSpan > 1)
                Grid.SetColumnSpan(view, columnSpan);
            grid.Children.Add(view);
        }
    }
}
