/*
 * A Xamarin.Forms page that collects a new Solicitud from a reason picker, date pickers, time
 * pickers and a message, then passes it to the injected view model. The page works in one of two
 * modes: a whole-day date range, or a single date with start and end times. chkPorHoras switches
 * between them and keeps viewModel._por_horas in step. On accept, the page needs a logged-in user
 * and a selected reason, asks for confirmation, and closes only if AddSolicitud succeeds.
 */
namespace ObleVex.Views.Solicitudes {
    using System;
    using ObleVex.ViewModels;
    using ObleVex.UtilitiesLayer.Structures;
    using global::Xamarin.Forms;
    using global::Xamarin.Forms.Xaml;
    
    [global::System.ComponentModel.DesignTimeVisibleAttribute(false)]
    public partial class Solicitudes_nueva : ContentPage {
        
        private readonly Solicitudes_nuevaVM viewModel;
        
        /// <summary>
        /// Sets up whole-day mode, the same state ChkPorHoras_Toggled sets for false, so the view
        /// and view model agree before the switch is touched.
        /// </summary>
        public Solicitudes_nueva(Solicitudes_nuevaVM vm) {
            this.InitializeComponent();
            this.viewModel = vm;
            this.BindingContext = viewModel;
            fechaFin.IsVisible = true;
            txtFechaSeparador.IsVisible = true;
            HoraIni.IsEnabled = false;
            HoraFin.IsEnabled = false;
            viewModel._por_horas = false;
        }
        
        /// <summary>
        /// Moves the end date up to the start date when start goes past it. For example, start 10
        /// and end 8 gives end 10. Each date handler acts only when the order is broken, so the two
        /// never undo each other.
        /// </summary>
        private void FechaIni_DateSelected(object sender, DateChangedEventArgs e) {
            if ((fechaFin.Date < fechaIni.Date)) {
                fechaFin.Date = fechaIni.Date;
            }
        }
        
        private void FechaFin_DateSelected(object sender, DateChangedEventArgs e) {
            if ((fechaIni.Date > fechaFin.Date)) {
                fechaIni.Date = fechaFin.Date;
            }
        }
        
        /// <summary>
        /// In by-hours mode the end date and separator are hidden and the time pickers become
        /// active.
        /// </summary>
        private void ChkPorHoras_Toggled(object sender, ToggledEventArgs e) {
            fechaFin.IsVisible = (e.Value == false);
            txtFechaSeparador.IsVisible = (e.Value == false);
            HoraIni.IsEnabled = e.Value;
            HoraFin.IsEnabled = e.Value;
            viewModel._por_horas = e.Value;
        }
        
        private async void BtnCancelar_Clicked(object sender, EventArgs e) {
            await Navigation.PopAsync();
        }
        
        private async void BtnAceptar_Clicked(object sender, EventArgs e) {
            Solicitud solicitud = new Solicitud();
            // With no logged-in user, the app returns to login and the request is dropped.
            if (ObleVex.UtilitiesLayer.Code.AppBase.gUsuario == null) {
                ObleVex.Code.AppUtilities.GoToLogin(true);
                return;
            }
            else {
                solicitud.Empresa = ObleVex.UtilitiesLayer.Code.AppBase.gUsuario.Empresa;
                solicitud.Productor = ObleVex.UtilitiesLayer.Code.AppBase.gUsuario.Trabajador;
            }
            if ((cboMotivos.SelectedItem == null)) {
                ObleVex.Code.AppUtilities.Mensajes_Error("Seleccione un motivo de solicitud", "Datos incorrectos");
                return;
            }
            solicitud.Id = -1;
            solicitud.Tipo = ((ObleVex.UtilitiesLayer.Structures.Propuestas_Motivos)(cboMotivos.SelectedItem)).MotivoId;
            solicitud.ApplyDateStart = fechaIni.Date;
            solicitud.ApplyDateEnd = fechaFin.Date;
            solicitud.ByHours = viewModel._por_horas;
            // By-hours requests drop the end date and keep only the hours and minutes from the
            // time pickers, placed on today's date with zero seconds. For example, 09:30 becomes
            // today at 09:30:00. Whole-day requests use today at midnight for both times.
            if (viewModel._por_horas) {
                solicitud.ApplyDateEnd = null;
                solicitud.HoraIni = new System.DateTime(System.DateTime.Now.Year, System.DateTime.Now.Month, System.DateTime.Now.Day, HoraIni.Time.Hours, HoraIni.Time.Minutes, 0);
                solicitud.HoraFin = new System.DateTime(System.DateTime.Now.Year, System.DateTime.Now.Month, System.DateTime.Now.Day, HoraFin.Time.Hours, HoraFin.Time.Minutes, 0);
            }
            else {
                solicitud.HoraIni = new System.DateTime(System.DateTime.Now.Year, System.DateTime.Now.Month, System.DateTime.Now.Day, 0, 0, 0);
                solicitud.HoraFin = new System.DateTime(System.DateTime.Now.Year, System.DateTime.Now.Month, System.DateTime.Now.Day, 0, 0, 0);
            }
            solicitud.Mensaje = txtMensaje.Text;
            solicitud.NextSupervisor = ObleVex.UtilitiesLayer.Code.AppBase.gUsuario.SupervisoresOf;
            // Nothing is saved without confirmation. If AddSolicitud returns false, the page stays
            // open with its data.
            bool answer = await DisplayAlert("Agregar nueva solicitud", "¿ Desea añadir una solicitud con los datos actuales ?", "Sí", "No");
            if (answer) {
                if ((await viewModel.AddSolicitud(solicitud))) {
                    await Navigation.PopAsync();
                }
            }
        }
        
        /// <summary>
        /// Reads the view model's _motivo_select instead of the picker, so it depends on the
        /// binding having updated it. A reason that doesn't allow hours hides the hour panel and
        /// turns off chkPorHoras, which returns the page to whole-day mode through
        /// ChkPorHoras_Toggled.
        /// </summary>
        private void cboMotivos_SelectedIndexChanged(object sender, System.EventArgs e) {
            try {
                if (viewModel._motivo_select != null) {
                    this.panel_horas.IsVisible = viewModel._motivo_select.Mostrar_PorHoras;
                    if (!viewModel._motivo_select.Mostrar_PorHoras) {
                        chkPorHoras.IsToggled = false;
                    }
                }
            }
            catch (System.Exception ex) {
            }
        }
    }
}
