/*
 * Drives a page that lists notes (Solicitud items) held by a NotasVM, and lets the user open a
 * note's replies, replicate a predefined message on it, or add a new note. The constructor sets
 * the view model once, and Frm_load then configures the page; it must run before rows are bound,
 * because the per-row context menus are copied from the menu items it creates. Selecting a row
 * stores that note in the view model as NotaSelected and sets which action buttons show, and the
 * button handlers then act on that stored note. The context menu handlers instead look the note up
 * again by the Id each row's menu item carries. After a successful add or a button-driven
 * replicate, RefreshLista clears the list and reloads it through the view model.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using ObleVex.Code;
using ObleVex.Forms.Resx;
using ObleVex.ViewModels;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures;

namespace ObleVex.Views.Solicitudes
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    [DesignTimeVisible(false)]    
    public partial class NotasPage : ContentPage
    {
        /// <summary>
        /// Assigned only in the constructor; every handler reads and writes the page's state
        /// through this instance.
        /// </summary>
        NotasVM viewModel;
        /// <summary>
        /// Stays null until Frm_load runs, and RowAction reads its Text and IsDestructive, so
        /// Frm_load has to run before any row with replies is bound.
        /// </summary>
        MenuItem mnuActionRespuestas;
        MenuItem mnuActionReplicar;

        /// <summary>
        /// The page cannot be built without a view model, since every handler dereferences it.
        /// </summary>
        public NotasPage(NotasVM vm)
        {
            InitializeComponent();

            viewModel = vm;
            // XAML bindings on the page resolve against the same view model the handlers update.
            BindingContext = viewModel;
        }

        public void Frm_load(Boolean isSupervisor)
        {
            // The flag is later passed to the replies page and to Notas_Replicar, and it picks
            // which path BtnNuevaSolicitud_Tapped takes.
            viewModel.IsSuperVisor = isSupervisor;
            btnNuevaSolicitud.IsVisible = true;
            if (viewModel.IsSuperVisor)
            {
                this.Title = "Revisión de Mensajes";
            }

            // Templates for the items each cell copies with its own note's Id (RowAction).
            mnuActionRespuestas = new MenuItem() { Text = "Respuestas", IsDestructive = false };
            mnuActionRespuestas.Clicked += MnuRespuestas_Clicked;
            mnuActionReplicar = new MenuItem() { Text = "Replicar", IsDestructive = false };
            mnuActionReplicar.Clicked += MnuActionReplicar_Clicked;
            // The start date defaults to the first day of the current month: a run on the 17th
            // gives the 1st of that month at 00:00.
            viewModel.FechaIni = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
        }

        async void BtnTodas_Clicked(object sender, EventArgs e)
        {
            // Loads the notes through the view model; its Boolean result is not used here.
            await viewModel.GetSolicitudes();
        }

        void ViewCell_BindingContextChanged(object sender, EventArgs e)
        {
            var viewCell = (ViewCell)sender;
            // A cell with no context gets nothing rebuilt.
            if (viewCell.BindingContext == null) return;
            // Cells are rebound as the list changes, so clearing first keeps actions from piling
            // up on a reused cell.
            viewCell.ContextActions.Clear();

            // A context of any other type ends up with no actions at all.
            var solI = viewCell.BindingContext as UtilitiesLayer.Structures.Solicitud;
            if (solI != null)
            {
                // Same rule as BtnRespuestaVisible in LstSolicitudes_ItemSelected: the replies
                // action appears only when Count is above zero.
                if (solI.Count > 0)
                {
                    viewCell.ContextActions.Add(RowAction(mnuActionRespuestas, MnuRespuestas_Clicked, solI));
                }
                // Replicar follows btnReplicarSolicitud: a conversation that is not closed.
                if (solI.MostrarRespuestaNotas)
                    viewCell.ContextActions.Add(RowAction(mnuActionReplicar, MnuActionReplicar_Clicked, solI));
            }
        }

        /// <summary>
        /// Each cell gets its own copy of the menu item, carrying its note's Id as CommandParameter.
        /// </summary>
        MenuItem RowAction(MenuItem item, EventHandler action, Solicitud sol)
        {
            // The click handlers read this Id back with Convert.ToInt64 and search NotasList for
            // the matching note.
            var mnu = new MenuItem { Text = item.Text, IsDestructive = item.IsDestructive, CommandParameter = sol.Id };
            mnu.Clicked += action;
            return mnu;
        }

        /// <summary>
        /// Deselection raises this event with a null item, which changes nothing.
        /// </summary>
        void LstSolicitudes_ItemSelected(object sender, SelectedItemChangedEventArgs e)
        {
            if (e.SelectedItem == null) return;
            try
            {
                // The cast throws if the item is not a Solicitud, and the catch below turns that
                // into an alert.
                Solicitud sol = (Solicitud)e.SelectedItem;
                // The Respuestas and Replicar buttons act on this stored note rather than looking
                // it up again.
                viewModel.NotaSelected = sol;
                if (viewModel.IsSuperVisor)
                {
                  // Both branches apply the same rule: the replies button shows when Count is
                  // above zero, and the replicate button shows when MostrarRespuestaNotas is true.
                  viewModel.BtnRespuestaVisible= sol.Count > 0;
                  viewModel.BtnReplicarVisible = sol.MostrarRespuestaNotas;
                }
                else
                {
                    viewModel.BtnRespuestaVisible = sol.Count > 0;
                    viewModel.BtnReplicarVisible = sol.MostrarRespuestaNotas;
                }
            }
            catch (Exception exj)
            {

                // Not awaited, because this handler is synchronous.
                DisplayAlert("Selected Item Action", "ERROR: " + exj.Message, "OK");
            }
        }
          
        /// <summary>
        /// Muestra el listado de todas las respuestas de la solicitud.
        /// </summary>
        void MnuRespuestas_Clicked(object sender, EventArgs e)
        {
            try
            {
                var mi = ((MenuItem)sender);
                // An Id with no match gives null and the click is ignored; if NotasList is null,
                // Where throws and the catch reports it.
                var sol = viewModel.NotasList.Where(itm => itm.Id == (Convert.ToInt64(mi.CommandParameter))).FirstOrDefault();

                if (sol != null)
                {
                    Respuestas(sol);
                }
            }
            catch (Exception exj)
            {

                DisplayAlert("Respuestas " + "Action", "ERROR: " + exj.Message, "OK");
            }
        }
        /// <summary>
        /// Envía notificación prediseñada sobre la nota indicada en el menú contextual.
        /// </summary>
        async void MnuActionReplicar_Clicked(object sender, EventArgs e)
        {
            try
            {
                var mi = ((MenuItem)sender);
                var sol = viewModel.NotasList.Where(itm => itm.Id == (Convert.ToInt64(mi.CommandParameter))).FirstOrDefault();
                if (sol != null)
                {
                    // The result is not checked here and the list is not reloaded, unlike
                    // BtnReplicarSolicitud_Tapped.
                    await AppUtilities.Notas_Replicar(sol, viewModel.IsSuperVisor);
                }
            }
            catch (Exception exj)
            {

                await DisplayAlert("Replicar " + "Action", "ERROR: " + exj.Message, "OK");
            }

        }

        /// <summary>
        /// Replica mensaje predefinido sobre la nota seleccionada.
        /// </summary>
        async void BtnReplicarSolicitud_Tapped(object sender, EventArgs e)
        {
            try
            {
                if (viewModel.NotaSelected != null)
                {
                    // Only a true result shows the confirmation and reloads the list; false shows
                    // nothing.
                    var ok = await AppUtilities.Notas_Replicar(viewModel.NotaSelected, viewModel.IsSuperVisor);
                    if (ok)
                    {
                        await DisplayAlert("Añadir Respuesta", "Respuesta agregada correctamente.", "OK");
                        await RefreshLista();
                    }
                }
            }
            catch (Exception exj)
            {

                await DisplayAlert("Replicar " + "Action", "ERROR: " + exj.Message, "OK");
            }
        }

        /// <summary>
        /// muestra el listado de todas las respuestas de la solicitud seleccionada.
        /// </summary>
        void BtnRespuestasSolicitud_Tapped(object sender, EventArgs e)
        {
            try
            {
                if (viewModel.NotaSelected != null)
                {
                    Respuestas(viewModel.NotaSelected);
                }
            }
            catch (Exception exj)
            {

                DisplayAlert("Replicar " + "Action", "ERROR: " + exj.Message, "OK");
            }
        }

        async void BtnNuevaSolicitud_Tapped(object sender, EventArgs e)
        {
            try
            {
                if (viewModel.IsSuperVisor)
                {
                    // Supervisors compose on a separate page, and the list is reloaded once the
                    // awaited navigation call returns.
                    await Principal_controllers.OpenNotas_Nueva(this.Navigation);
                    await RefreshLista();
                }
                else
                {
                    // Other users type the message in an input box, and only a Yes result goes on
                    // to send it.
                    var d = await AppPopups.InputBox_stringSiNo("Por favor, escriba el mensaje  y presione 'Enviar'", "Enviar", "Cancelar", "El campo es obligatorio.", "Escriba aquí el mensaje.", "", false);

                    if (d.Resultado == DialogResult.Yes)
                    {
                        bool boolResul = false;
                        // The connection is opened before the user check, so the finally block
                        // closes it on every path.
                        var selnoVia = AppUtilities.GetConnectedWS();
                        try
                        {
                            if (AppBase.gUsuario != null)
                            {
                                // The note is dated today as dd/MM/yyyy, with state Nota and
                                // idSolicitud -1, and is addressed to the user's SupervisoresOf.
                                boolResul = await selnoVia.Notes_AddNew(AppBase.gUsuario.Empresa, AppBase.gUsuario.Trabajador, d.Texto, DateTime.Now.ToString("dd/MM/yyyy"), iDEstado: Solicitud.Estado_Solicitud.Nota, idSolicitud: -1, Supervisores: AppBase.gUsuario.SupervisoresOf);

                                if (boolResul)
                                {
                                    await DisplayAlert("Añadir Nota", "Nota agregada correctamente.", "OK");
                                    await RefreshLista();
                                }
                                else
                                {
                                    await DisplayAlert("Añadir Nota", "Se produjo un error al agregar la Nota. Por favor, póngase en contacto con su distribuidor.", "OK");
                                }
                            }
                            else
                            {
                                await DisplayAlert("Notas", "No se ha definido el usuario. Por favor, desconecte y vuelva a conectar al sistema.", "Ok");
                            }
                        }
                        catch (System.Exception ex)
                        {

                            // Rethrown with the N01 prefix; the finally block disconnects first,
                            // then the outer catch shows the message as an alert.
                            throw new Exception("N01 - " + ex.Message, ex);
                        }
                        finally
                        {
                            if (selnoVia != null) selnoVia.DesConectar();
                        }
                    }
                }
            }
            catch (Exception exj)
            {
                await DisplayAlert("Replicar " + "Action", "ERROR: " + exj.Message, "OK");
            }
        }

        /// <summary>
        /// Callers do not await this method, so its own catch is the only place navigation errors
        /// are reported.
        /// </summary>
        async void Respuestas(Solicitud sol)
        {
            try
            {
                await Principal_controllers.OpenNotas_Respuestas(this.Navigation, sol, viewModel.IsSuperVisor);
            }
            catch (Exception exj)
            {
                await DisplayAlert("Respuestas " + "Action", "ERROR: " + exj.Message, "OK");
            }

        }

        /// <summary>
        /// Vacía y vuelve a cargar el listado de notas.
        /// </summary>
        async Task<Boolean> RefreshLista()
        {
            // The list is set to null first so it is emptied before GetSolicitudes fills it again,
            // and the load's result is returned.
            viewModel.NotasList = null;
            return await viewModel.GetSolicitudes();
        }

        void FechaIni_DateSelected(object sender, DateChangedEventArgs e)
        {
            // viewModel is assigned only after InitializeComponent, so an event raised while the
            // XAML loads finds it null. Otherwise a date change discards the loaded notes without
            // reloading them.
            if (viewModel != null)
                viewModel.NotasList = null;
        }
    }
}
