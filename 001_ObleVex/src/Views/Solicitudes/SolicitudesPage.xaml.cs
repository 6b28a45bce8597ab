using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using ObleVex.Code;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures;
using ObleVex.UtilitiesLayer.Structures.Solicitudes;
using ObleVex.ViewModels;
using Plugin.Fingerprint.Abstractions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Xamarin.Essentials;

namespace ObleVex.Views.Solicitudes
{
    [DesignTimeVisible(false)]
    public partial class SolicitudesPage : ContentPage
    {
        // ===================  OBJETOS PRIVADOS ==============================

        readonly SolicitudesVM viewModel;
        //-----------------------------MENÚ CONTEXTUAL
        MenuItem mnuActionCancelar;
        MenuItem mnuActionRespuestas;
        MenuItem mnuActionReplicar;


        // ===================  EVENTOS DEL FORMULARIO =========================
        //-------------------------------------------------------------
        public SolicitudesPage(SolicitudesVM vm)
        {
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
                    vcell.ContextActions.Add(mnuActionRespuestas);
                // Cancel is offered while a request is CREADA, or while it is PROGRAMADA and
                // starts after today. A PROGRAMADA request that starts today or earlier, or has no
                // start date, cannot be cancelled. BtnCancelarSolicitud's visibility in
                // LstSolicitudes_ItemSelected uses the same rule, so the two must change together.
                if (current_sol.Estado == Solicitud.Estado_Solicitud.CREADA ||
                    (current_sol.Estado == Solicitud.Estado_Solicitud.PROGRAMADA &&
                     current_sol.ApplyDateStart.HasValue && current_sol.ApplyDateStart.Value > DateTime.Now.Date))
                {
                    vcell.ContextActions.Add(mnuActionCancelar);
                }
            }
        }

        //----------------------------------------------------------
        public void Frm_load(bool isSupervisor)
        {
            viewModel.IsSuperVisor = isSupervisor;
            if (viewModel.isRevision)
            {
                Title = "Revisión Solicitudes";
            }

            // The menu items are created here, not in the constructor. Frm_load must run before
            // any cell binds, or null actions reach ContextActions.Add. IsDestructive gives the
            // item its red style.
            mnuActionCancelar = new MenuItem { Text = "Cancelar", IsDestructive = true };   // red background
            mnuActionCancelar.Clicked += MnuCancelar_Clicked;

            mnuActionRespuestas = new MenuItem { Text = "Respuestas", IsDestructive = false };  // gray background
            mnuActionRespuestas.Clicked += MnuRespuestas_Clicked;

            mnuActionReplicar = new MenuItem { Text = "Replicar", IsDestructive = false };  // gray background
            mnuActionReplicar.Clicked += MnuActionReplicar_Clicked;


            // The start-date filter defaults to the first day of the current month.
            fechaIni.Date = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
        }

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
            SolicitudesList = null;
        }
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
        //-------------------------------------------------------------
        private void BtnRespuestasSolicitud_Tapped(object sender, EventArgs e)
        {
            if (viewModel.SolicitudSelected != null)
            {
                Respuestas(viewModel.SolicitudSelected);
            }
        }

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
                    btnCancelarSolicitud.IsVisible = (objSolicitud.Estado == Solicitud.Estado_Solicitud.CREADA) ||
                        (objSolicitud.Estado == Solicitud.Estado_Solicitud.PROGRAMADA &&
                         objSolicitud.ApplyDateStart.HasValue && objSolicitud.ApplyDateStart.Value > DateTime.Now.Date);
                    // Accept shows once a supervisor has confirmed, or for a CREADA request that
                    // needs a document.
                    btnAceptarSolicitud.IsVisible = objSolicitud.Estado == Solicitud.Estado_Solicitud.CONFIRMADA_SUPER || (objSolicitud.RequiereDoc &&
                        objSolicitud.Estado == Solicitud.Estado_Solicitud.CREADA);
                    btnRespuestasSolicitud.IsVisible = ((objSolicitud.Count > 0) || (objSolicitud.PorRevisar));
                    btnReplicarSolicitud.IsVisible = (objSolicitud.Estado == Solicitud.Estado_Solicitud.NO_PROCEDE_RRHH);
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
    }
}
