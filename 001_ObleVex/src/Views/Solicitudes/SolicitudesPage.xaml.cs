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


        // ===================  EVENTOS DEL FORMULARIO =========================
        //-------------------------------------------------------------
        /// <summary>
        /// Layout and controls come from the page's XAML; only construction logic lives in this
        /// code-behind.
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

            // The start-date filter defaults to the first day of the current month.
            fechaIni.Date = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
        }
        //-------------------------------------------------------------
        private void MnuRespuestas_Clicked(object sender, EventArgs e)
        {
            try
            {
                var itm = ((MenuItem)sender).CommandParameter;
                var sol = viewModel.SolicitudesList.Cast<Solicitud>().Where(itm_ => itm_.Id == Convert.ToInt64(itm)).FirstOrDefault();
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
        //-------------------------------------------------------------
        private void BtnRespuestasSolicitud_Tapped(object sender, EventArgs e)
        {
            if (viewModel.SolicitudSelected != null)
            {
                Respuestas(viewModel.SolicitudSelected);
            }
        }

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
        //-------------------------------------------------------------
        private void LstSolicitudes_ItemSelected(object sender, SelectedItemChangedEventArgs e)
        {
            try
            {
                // The cast assumes that the selected item is a Solicitud. A null selection leads
                // to a NullReferenceException, which the catch shows as an alert.
                var objSolicitud = (Solicitud)e.SelectedItem;
                viewModel.SolicitudSelected = objSolicitud;
                // Review mode drives the buttons from the request's own flags, and copying is
                // never offered there. Outside review mode the buttons follow the request's state
                // and the user's supervisor link.
                if (viewModel.isRevision)
                {
                    btnNuevaSolicitud.IsVisible = objSolicitud.ExisteDocumento;
                    btnAceptarSolicitud.IsVisible = objSolicitud.MostrarRespuestaOk;
                    btnCancelarSolicitud.IsVisible = objSolicitud.MostrarRespuestaCancel;
                    btnRespuestasSolicitud.IsVisible = (objSolicitud.Count > 0);
                    btnReplicarSolicitud.IsVisible = false;
                }
                else
                {
                    // This button opens the attached document. Outside review mode it shows only
                    // for users with a non-empty SupervisoresOf.
                    btnNuevaSolicitud.IsVisible = !(string.IsNullOrEmpty(AppBase.gUsuario.SupervisoresOf));
                    btnCancelarSolicitud.IsVisible = (objSolicitud.Estado == Solicitud.Estado_Solicitud.Espera) ||
                        (objSolicitud.Estado == Solicitud.Estado_Solicitud.Aceptada &&
                         objSolicitud.ApplyDateStart.HasValue && objSolicitud.ApplyDateStart.Value > DateTime.Now.Date);
                    // Accept shows once a supervisor has confirmed, or for an Espera request that
                    // needs a document.
                    btnAceptarSolicitud.IsVisible = objSolicitud.Estado == Solicitud.Estado_Solicitud.Aceptada || (objSolicitud.RequiereDoc &&
                        objSolicitud.Estado == Solicitud.Estado_Solicitud.Espera);
                    btnRespuestasSolicitud.IsVisible = ((objSolicitud.Count > 0) || (objSolicitud.PorRevisar));
                    btnReplicarSolicitud.IsVisible = (objSolicitud.Estado == Solicitud.Estado_Solicitud.Rechazada);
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
            btnAceptarSolicitud.IsVisible = false;
            btnCancelarSolicitud.IsVisible = false;
            btnReplicarSolicitud.IsVisible = false;
            btnRespuestasSolicitud.IsVisible = false;
        }
        //-------------------------------------------------------------
        private void txtTrabajador_TextChanged(object sender, TextChangedEventArgs e)
        {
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
                Solicitud sol = viewModel.SolicitudesList.Cast<Solicitud>().Where(x => x.Id == Convert.ToInt64(mi.CommandParameter)).FirstOrDefault();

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
                Solicitud sol = viewModel.SolicitudesList.Cast<Solicitud>().Where(x => x.Id == Convert.ToInt64(mi.CommandParameter)).FirstOrDefault();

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
                Solicitud sol = viewModel.SolicitudesList.Cast<Solicitud>().Where(x => x.Id == Convert.ToInt64(mi.CommandParameter)).FirstOrDefault();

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
    }
}
