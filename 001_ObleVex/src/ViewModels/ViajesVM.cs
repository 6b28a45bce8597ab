/*
 * Loads the current user's notes starting at FechaIni and exposes them for binding. The query
 * depends on IsSuperVisor: supervisors are looked up by user id, and workers by company and
 * worker. Each note is numbered in arrival order and flagged with the supervisor state. The notes
 * go into NotasAll, and NotasList is then set to that same collection. Both action buttons are
 * hidden after every load.
 */
using System;
using System.Collections.ObjectModel;
using System.Collections.Generic;
using System.Threading.Tasks;
using ObleVex.Code;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Structures;
using Acr.UserDialogs;
using Xamarin.Forms;

namespace ObleVex.ViewModels
{
    public class ViajesVM : BaseViewModelSup
    {

        public MenuItem mnuActionRespuestas;
        public MenuItem mnuActionReplicar;

        public Solicitud NotaSelected
        {
            get { return _selNota; }
            set { _selNota = value;
                OnPropertyChanged("NotaSelected");
            }
        }

        private Solicitud _selNota;
        private ObservableCollection<Solicitud> _notasList;
        /// <summary>
        /// This holds the full result but raises no change notification, and after a load NotasList
        /// points to this same instance.
        /// </summary>
        public ObservableCollection<Solicitud> NotasAll { get; set; }
        private DateTime _fi;

        public ViajesVM()
        {
            Title = ObleVex.Forms.Resx.AppResources.TIT_ListadoMensajes;
        }

        public DateTime FechaIni
        {
            get { return _fi; }
            set { _fi = value;
                OnPropertyChanged("FechaIni");
            }
        }

        private bool _btnRespuestaVisible;
        public bool BtnRespuestaVisible
        {
            get { return _btnRespuestaVisible; }
            set
            {
                if (_btnRespuestaVisible != value)
                {
                    _btnRespuestaVisible = value;
                    OnPropertyChanged("BtnRespuestaVisible");
                }
            }
        }

        private bool _btnReplicarVisible;
        public bool BtnReplicarVisible
        {
            get { return _btnReplicarVisible; }
            set
            {
                if (_btnReplicarVisible != value)
                {
                    _btnReplicarVisible = value;
                    OnPropertyChanged("BtnReplicarVisible");
                }
            }
        }

        public ObservableCollection<Solicitud> NotasList
        {
            get { return _notasList; }
            set
            {
                if (_notasList != value)
                {
                    _notasList = value;
                    OnPropertyChanged("NotasList");
                }
            }
        }


    /// <summary>
    /// Always returns true. Errors and empty results are only reported through dialogs.
    /// </summary>
    public async Task<Boolean> GetSolicitudes()
        {
            try
            {
                // The loading indicator is hidden in the outer finally, so it is dismissed even
                // when the call throws.
                AppUtilities.Mensajes_LoadingShow(ObleVex.Forms.Resx.AppResources.LoadingData);
                IxtaTec ws = AppUtilities.GetConnectedWS();
                List<Solicitud> lstNotas = null;
                try
                {
                    // With no user, only a message is shown and no query runs. lstNotas stays
                    // null, and the result is two empty collections.
                    if (AppBase.gUsuario == null)
                        await AppUtilities.Mensajes_ErrorAsync("No se ha definido el usuario. Por favor, desconecte y vuelva a conectar al sistema.", "Error");
                    else if (IsSuperVisor)
                        lstNotas = await ws.Notes_GetFromSupervisor(AppBase.gUsuario.UserId, FechaIni);
                    else
                        lstNotas = await ws.Notes_GetFromTrabajador(AppBase.gUsuario.Empresa,AppBase.gUsuario.Trabajador, FechaIni);
                }
                finally
                {
                    if (ws != null)
                        ws.DesConectar();
                }
                ws = null;

                // This is reached only after the calls succeed. If an exception occurs earlier,
                // NotasAll keeps its previous value. On the first load that value is null, which
                // leads to the not-found message below.
                NotasList = new ObservableCollection<Solicitud>();
                NotasAll = new ObservableCollection<Solicitud>();
                if (lstNotas != null)
                {
                    // Orden records each note's position in the service result. For example, three
                    // notes get 0, 1 and 2.
                    int orden = 0;
                    foreach (var item in lstNotas)
                    {
                        item.Orden = orden;
                        item.IsItemSupervisor = IsSuperVisor;
                        NotasAll.Add(item);
                        orden++;
                    }
                }
            }
            catch (Exception ex)
            {
                await AppUtilities.Mensajes_ErrorAsync(ex.Message, "Error");
            }
            finally
            {
                UserDialogs.Instance.HideLoading();
            }

            // A new empty collection is not null, so the not-found message appears only when the
            // load failed before any collection was created. Otherwise NotasList is set to the
            // NotasAll instance, and because that instance differs from the one created above, the
            // change is raised.
            if (NotasAll == null)
                await AppUtilities.Mensajes_ErrorAsync(ObleVex.Forms.Resx.AppResources.NotDataFound, "Error");
            else
                NotasList = NotasAll;

            // Both buttons are hidden after every load, whatever its outcome.
            BtnRespuestaVisible = false;
            BtnReplicarVisible = false;
            return true;
        }

    }
}
