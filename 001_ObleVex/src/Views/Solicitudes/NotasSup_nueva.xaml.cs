/*
 * Lets a logged-in supervisor add a note for one of their workers, or for the placeholder entry
 * labelled as all of them. Frm_load must run before the user can pick a worker: it fetches the
 * supervisor's workers from the web service and fills the picker. The accept handler checks the
 * session, the selection and a confirmation. It then sends the note through a new web-service
 * connection, which the finally block closes, and hides the loading indicator, whatever the
 * result.
 */
using ObleVex.Code;
using ObleVex.ViewModels;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Structures;
using System;
using System.ComponentModel;
using Acr.UserDialogs;
using ObleVex.Forms.Resx;

namespace ObleVex.Views.Solicitudes
{
    [DesignTimeVisible(false)]
    public partial class NotasSup_nueva
    {
        private readonly NotasSup_nuevaVM viewModel;

        public NotasSup_nueva(NotasSup_nuevaVM vm)
        {
            InitializeComponent();

            viewModel = vm;
            BindingContext = viewModel;
        }

        public async System.Threading.Tasks.Task<bool> Frm_load()
        {
            IxtaTec ws = AppUtilities.GetConnectedWS();
            try
            {
                var trabajadores = await ws.GetTrabajadoresOfSup();
                ws.DesConectar();
                // The entry with Empresa -1 and Trabajador "-1" is inserted first, so index 0 is
                // the all-workers choice; it is sent to Notes_AddNew like any real worker.
                trabajadores.Insert(0, new Trabajador { Empresa = -1, Trabajador = "-1", TrabajadorName = "( TODOS )" });
                cboTrabajadores.ItemsSource = trabajadores;
            }
            catch (Exception ex)
            {
                await DisplayAlert("Agregar nueva nota", $"Error al importar datos de los trabajadores: {ex.Message}", "Aceptar");
            }
            // Returns true even when loading fails; the error is only shown in the alert, and the
            // picker is left without items.
            return true;
        }

        private async void BtnCancelar_Clicked(object sender, EventArgs e)
        {
            await Navigation.PopAsync();
        }

        private async void BtnAceptar_Clicked(object sender, EventArgs e)
        {
            if (UtilitiesLayer.Code.AppBase.gUsuario != null)
            {
                // SelectedIndex is -1 when nothing is chosen, so no note is sent until a worker or
                // the placeholder is picked.
                if (cboTrabajadores.SelectedIndex < 0)
                {
                    await DisplayAlert("Agregar nueva nota", "Por favor, seleccione un trabajador de la lista.", "Aceptar");
                }
                else
                {
                    if (await DisplayAlert("Agregar nueva nota", "¿ Desea añadir una nota con los datos seleccionados ?", "Sí", "No"))
                    {
                        //Envía la solicitud
                        IxtaTec ws = AppUtilities.GetConnectedWS();
                        try
                        {
                            UserDialogs.Instance.ShowLoading(AppResources.LoadingData);
                            var trabajador = (Trabajador)cboTrabajadores.SelectedItem;
                            // The date goes as a zero-padded day/month/four-digit-year string, and
                            // the state is fixed to Nota.
                            if (await ws.Notes_AddNew(trabajador.Empresa, trabajador.Trabajador, this.txtMensaje.Text, this.fecha.Date.ToString("dd/MM/yyyy"), Solicitud.Estado_Solicitud.Nota, -1, UtilitiesLayer.Code.AppBase.gUsuario.SupervisoresOf))
                            {
                                await DisplayAlert("Agregar nueva nota", "Nota añadida correctamente", "Aceptar");
                                // The page is closed only on success; on failure it stays open so
                                // the user can retry.
                                await Navigation.PopAsync();
                            }
                            else
                            {
                                await DisplayAlert("Agregar nueva nota", "No se pudo añadir la nueva solicitud.", "Aceptar");
                            }
                        }
                        catch (Exception ex)
                        {
                            await DisplayAlert("Agregar nueva nota", "No se pudo añadir la nueva solicitud. " + ex.Message, "Aceptar");
                        }
                        finally
                        {
                            ws.DesConectar();
                            UserDialogs.Instance.HideLoading();
                        }
                    }
                }
            }
            else
            {
                // With no session user, nothing is sent and the app returns to the login screen.
                AppUtilities.GoToLogin(true);
            }
        }
    }
}
