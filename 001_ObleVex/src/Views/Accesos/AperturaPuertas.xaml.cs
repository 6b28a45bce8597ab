/*
 * Shows a Xamarin.Forms list of doors from the view model, filters it by the selected zone,
 * reloads it on pull-to-refresh, and sends an open command for a door through a connected web
 * service. The view model passed to the constructor becomes the binding context. Both Frm_load and
 * the refresh handler call GetData to fill Puertas, which the zone filter and the open button then
 * read.
 */
using System;
using System.ComponentModel;
using Xamarin.Forms;
using ObleVex.ViewModels;
using ObleVex.UtilitiesLayer;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.Code;
using ObleVex.Forms.Resx;
using System.Linq;
using System.Collections.ObjectModel;
using System.Threading.Tasks;

namespace ObleVex.Views.Accesos
{
    [DesignTimeVisible(false)]
    public partial class AperturaPuertas : ContentPage
    {
        private readonly AperturaPuertasVM viewModel;

        public AperturaPuertas(AperturaPuertasVM vm)
        {
            this.InitializeComponent();

            viewModel = vm;
            this.BindingContext = viewModel;

            // Each tap clears SelectedItem, so no row stays highlighted. Taps with a null item are
            // ignored.
            lstPuertas.ItemTapped += (sender, e) =>
            {
                if (e.Item == null)
                    return;

                if (sender is ListView list)
                    list.SelectedItem = null;
            };
        }

        public void Frm_load()
        {
            viewModel.GetData();
        }

        public async void CboZonas_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            // With no zone selected, the list shows every door.
            if (cboZonas.SelectedItem == null)
            {
                this.lstPuertas.ItemsSource = viewModel.Puertas;
                return;
            }

            var z = (ZonaRele)cboZonas.SelectedItem;
            // The "-1" zone also shows the unfiltered list, the same as having no selection.
            if (z.zona == "-1")
                this.lstPuertas.ItemsSource = viewModel.Puertas;
            else
            {
                var lst = new ObservableCollection<PuertaApertura>();
                // Both sides are trimmed before comparing, so a zone of "A1 " matches "A1".
                foreach (var itm in viewModel.Puertas.Where(itm => itm.Zona.Trim().Equals(z.zona.Trim())).ToList())
                {
                    lst.Add(itm);
                }
                this.lstPuertas.ItemsSource = lst;

                // An empty result still replaces the list's items, and then a not-found message is
                // shown.
                if (lst == null || lst.Count == 0)
                    await AppUtilities.Mensajes_ErrorAsync(AppResources.NotDataFound, "Error");
            }
        }

        private async void LstPuertas_Refreshing(object sender, EventArgs e)
        {
            // The flag is cleared after the try block, so the refresh indicator stops even when
            // GetData throws. Errors are only logged.
            viewModel.LstPuertasIsRefreshing = true;
            try
            {
                viewModel.GetData();
            }
            catch (Exception ee)
            {
                await AppUtilities.AddLog(ee);
            }            
            viewModel.LstPuertasIsRefreshing = false;
        }

        private async void BtnAbrir_Clicked(object sender, EventArgs e)
        {
            Button but = null;
            PuertaApertura pa = null;
            try
            {
                but = (Button)sender;
                // CommandParameter carries the door id, which is converted to int and looked up in
                // Puertas.
                int id = Convert.ToInt32(but.CommandParameter);

                pa = viewModel.Puertas.Where(p1 => p1.IdPuerta.Equals(id)).FirstOrDefault();                

                // When ButtonVisible is false, no request is sent and a maximum-distance message
                // is shown instead.
                if (pa.ButtonVisible)
                {
                    int xEmp = 0; string xTrab = "";
                    var ws = AppUtilities.GetConnectedWS();
                    try
                    {
                        // If the user data can't be read, the call falls back to company 0 and an
                        // empty worker.
                        xEmp = AppBase.gUsuario.Empresa;
                        xTrab = AppBase.gUsuario.Trabajador;
                    }
                    catch (Exception) { }

                    //Botón Animación
                    but.ImageSource = "acc_open.png";
                    if (Device.RuntimePlatform == Device.iOS) //Neccesary
                        await Task.Delay(100);

                    // Action code 1 is sent with the door and user, and the connection is closed
                    // once the reply arrives.
                    var r = await ws.AccionPuerta(pa, 1, xEmp, xTrab);
                    ws.DesConectar();

                    if (!r.IsError)
                        AppUtilities.Mensajes_Info("Operación realizada correctamente", "Info");
                    else
                        AppUtilities.Mensajes_Error("Error en Apertura de puerta", "Error");
                }
                else
                {
                    AppUtilities.Mensajes_Error("Acceso desactivado por superar la distancia máxima permitida", "Error");
                }
            }
            catch (NotLoggedException)
            {
                // A NotLoggedException sends the user to the login page instead of showing an
                // error.
                AppUtilities.GoToLogin(true);
            }
            catch (Exception ex)
            {
                await AppUtilities.AddLog(ex);
                AppUtilities.Mensajes_Error("Error genérico al abrir la puerta: " + ex.Message, "Error");
            }            
            finally
            {
                // The closed image is restored only when the open image was set, which means the
                // door was found and enabled.
                if (pa != null && but != null && pa.ButtonVisible)
                    but.ImageSource = "acc_closed.png";
            }
        }
    }
}
