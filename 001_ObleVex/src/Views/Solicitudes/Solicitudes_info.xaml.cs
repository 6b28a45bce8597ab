/*
 * Shows one request's details on a Xamarin.Forms page and offers accept, cancel and reply actions
 * for it. Frm_load copies the request's display fields into labels, chooses which action buttons
 * are visible from supervisor mode and the request's state, then has the view model load the
 * responses. Each button handler passes the current request and the supervisor flag to an
 * AppUtilities action. When that action returns true, the handler shows an alert and RefreshAll
 * reloads the request by Id from the web service and applies the same visibility rules again. The
 * view model carries the state shared by these steps, and the handlers do nothing while its
 * request is null.
 */
using ObleVex.Code;
using ObleVex.ViewModels;
using ObleVex.UtilitiesLayer.Structures;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using System;
using System.ComponentModel;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Solicitudes
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    [DesignTimeVisible(false)]
    public partial class Solicitudes_info : ContentPage
    {
        /// <summary>
        /// Supplied by the constructor and used as binding context; it holds the current request
        /// and the supervisor flag that the handlers and RefreshAll read later.
        /// </summary>
        private readonly Solicitudes_infoVM viewModel;
        public Solicitudes_info(Solicitudes_infoVM vm)
        {
            InitializeComponent();
            this.viewModel = vm;
            BindingContext = viewModel;
        }

        /// <summary>
        /// Being async void, callers cannot await it: control returns to them at the response load
        /// at the end, and an exception from that load is not passed back to the caller.
        /// </summary>
        public async void Frm_load(Solicitud solicitud, bool modo_supervisor)
        {

            viewModel._solicitud = solicitud;

            // The requester's name is shown only for items flagged IsItemSupervisor; otherwise the
            // label is cleared.
            this.lblNombre.Text = this.viewModel._solicitud.IsItemSupervisor ?
                this.viewModel._solicitud.Nombre : string.Empty;

            this.lblFechaText.Text = viewModel._solicitud.FechaText;
            this.lblEstadoText.Text = viewModel._solicitud.EstadoText;
            this.lblTipoText.Text = viewModel._solicitud.TipoText;
            this.lblGetApplyDate.Text = viewModel._solicitud.GetApplyDate;

            this.lblTipoText.Text = viewModel._solicitud.TipoText;
            this.lblMensaje.Text = viewModel._solicitud.Mensaje;

            this.imgEstado.Source = viewModel._solicitud.EstadoImageSource;
            this.lblDiasFaltan.TextColor = viewModel._solicitud.DiasFaltanColor;
            this.lblDiasFaltan.Text = viewModel._solicitud.DiasFaltanText;

            // Stored so the button handlers and RefreshAll can later pick the same branch as this
            // method.
            viewModel.IsSuperVisor = modo_supervisor;

            // A supervisor's accept and cancel buttons follow the request's own flags, and reply
            // is never offered to a supervisor.
            if (modo_supervisor)
            {
                this.btnAceptarSolicitud.IsVisible = viewModel._solicitud.MostrarRespuestaOk;
                this.btnCancelarSolicitud.IsVisible = viewModel._solicitud.MostrarRespuestaCancel;
                this.btnReplicarSolicitud.IsVisible = false;
            }
            else
            {
                // Cancel is offered while waiting, or after acceptance if the start date is later
                // than today; a start of tomorrow shows it, a start of today does not, because the
                // comparison is strictly greater.
                this.btnCancelarSolicitud.IsVisible = viewModel._solicitud.Estado == Solicitud.Estado_Solicitud.Espera 
                    || (viewModel._solicitud.Estado == Solicitud.Estado_Solicitud.Aceptada &&
                        viewModel._solicitud.ApplyDateStart.HasValue &&
                        viewModel._solicitud.ApplyDateStart.Value > DateTime.Now.Date);
                this.btnAceptarSolicitud.IsVisible = false;
                // Reply is offered only for rejected requests.
                this.btnReplicarSolicitud.IsVisible = viewModel._solicitud.Estado == Solicitud.Estado_Solicitud.Rechazada;
            }
            await viewModel.GetRespuestasSolicitudes();

        }

        private async void BtnReplicarSolicitud_Tapped(object sender, System.EventArgs e)
        {
            try 
            {
                if (this.viewModel._solicitud != null)
                {
                    // A false result skips both the alert and the refresh, so the page keeps its
                    // current state.
                    var result = await AppUtilities.Solicitud_Replicar(this.viewModel._solicitud, this.viewModel.IsSuperVisor);
                    if (result)
                    {
                        await this.DisplayAlert("Responder solicitud", "Respuesta agregada correctamente", "OK");
                        // An exception from the refresh is caught below and shown as an error
                        // alert under this title.
                        await this.RefreshAll();
                    }
                }
            }
            catch (Exception ex)
            {
                await this.DisplayAlert("Responder solicitud", $"ERROR: {ex.Message}", "OK");
            }
        }

        private async void BtnAceptarSolicitud_Tapped(object sender, System.EventArgs e)
        {
            try
            {
                if (this.viewModel._solicitud != null)
                {
                    var result = await AppUtilities.Solicitud_Aceptar(this.viewModel._solicitud, this.viewModel.IsSuperVisor);
                    if (result)
                    {
                        await this.DisplayAlert("Aceptar solicitud", "Solicitud aceptada correctamente", "OK");
                        await this.RefreshAll();
                    }
                }
            }
            catch (Exception ex)
            {
                await this.DisplayAlert("Aceptar solicitud", $"Error: {ex.Message}", "Aceptar");
            }
        }

        private async void BtnCancelarSolicitud_Tapped(object sender, System.EventArgs e)
        {
            try
            {
                if (this.viewModel._solicitud != null)
                {
                    var result = await AppUtilities.Solicitud_Cancelar(this.viewModel._solicitud, this.viewModel.IsSuperVisor);
                    if (result)
                    {
                        await this.DisplayAlert("Cancelar solicitud", "Solicitud cancelada correctamente", "OK");
                        await this.RefreshAll();
                    }
                }
            }
            catch (Exception ex)
            {
                await this.DisplayAlert("Cancelar solicitud", $"Error: {ex.Message}", "Aceptar");
            }
        }

        async System.Threading.Tasks.Task<bool> RefreshAll()
        {
            // The connection is opened before the try, so the finally block closes it whether or
            // not the fetch succeeds; the null check covers a missing connection.
            var ws = AppUtilities.GetConnectedWS();
            try
            {
                // Replaces the request with the server's copy so the button rules below see its
                // new state.
                this.viewModel._solicitud = await ws.Propuestas_GetFromId(this.viewModel._solicitud.Id);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                ws?.DesConectar();
            }

            // These rules repeat those in Frm_load, so a change in one place must also be made in
            // the other.
            if (this.viewModel.IsSuperVisor)
            {
                this.btnAceptarSolicitud.IsVisible = this.viewModel._solicitud.MostrarRespuestaOk;
                this.btnCancelarSolicitud.IsVisible = this.viewModel._solicitud.MostrarRespuestaCancel;
                this.btnReplicarSolicitud.IsVisible = false;
            }
            else
            {
                this.btnCancelarSolicitud.IsVisible = this.viewModel._solicitud.Estado == Solicitud.Estado_Solicitud.Espera
                    || (this.viewModel._solicitud.Estado == Solicitud.Estado_Solicitud.Aceptada &&
                        this.viewModel._solicitud.ApplyDateStart.HasValue &&
                        this.viewModel._solicitud.ApplyDateStart.Value > DateTime.Now.Date);
                this.btnAceptarSolicitud.IsVisible = false;
                this.btnReplicarSolicitud.IsVisible = this.viewModel._solicitud.Estado == Solicitud.Estado_Solicitud.Rechazada;
            }
            await this.viewModel.GetRespuestasSolicitudes();
            // The method returns true whenever it gets this far; failures surface only as
            // exceptions.
            return true;
        }
    }
}
