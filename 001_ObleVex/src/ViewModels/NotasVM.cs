/*
 * Loads the notes (Solicitud items) for the signed-in user from the web service and exposes them
 * to a bound list. GetSolicitudes chooses the supervisor query or the worker query from
 * IsSuperVisor. It stamps each item with its position and the supervisor flag, fills NotasAll, and
 * then points NotasList at that same collection so the view sees it. FechaIni must be set before
 * the call, since both queries take it as the start date. The two button-visibility flags are
 * reset to hidden after every load that gets past the user check.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;
using Acr.UserDialogs;
using Xamarin.Essentials;

using ObleVex.Forms.Resx;
using ObleVex.Code;

using ObleVex.UtilitiesLayer.Structures;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using System.Collections.ObjectModel;


namespace ObleVex.ViewModels
{
    public class NotasVM : BaseViewModelSup
    {
        public MenuItem mnuActionRespuestas;
        public MenuItem mnuActionReplicar;

        #region Propiedades
        public Solicitud NotaSelected
        {
            get { return this._selNota; }
            set { this._selNota = value; OnPropertyChanged(nameof(NotaSelected)); }
        }
        private Solicitud _selNota;
        private ObservableCollection<Solicitud> _notasList;
        public ObservableCollection<Solicitud> NotasAll { get; set; }
        private DateTime _fi;
        private bool _btnRespuestaVisible;
        private bool _btnReplicarVisible;
        #endregion
        #region Constructores
        public NotasVM()
        {
            Title = AppResources.TIT_ListadoMensajes;
        }
        #endregion
        #region Metodos a nivel de clase
        /// <summary>
        /// Returns false only when no user is set. A web-service failure shows its message and the
        /// method still returns true. The finally block hides the loading indicator on every path,
        /// including the early return.
        /// </summary>
        public async Task<bool> GetSolicitudes()
        {
            try
            {
                AppUtilities.Mensajes_LoadingShow(AppResources.LoadingData);
                IxtaTec ws = AppUtilities.GetConnectedWS();

                List<Solicitud> l;
                if (AppBase.gUsuario == null)
                {
                    await AppUtilities.Mensajes_ErrorAsync("No se ha definido el usuario. Por favor, desconecte y vuelva a conectar al sistema.", "Error");
                    return false;
                }


                // IsSuperVisor is inherited. A supervisor's notes are queried by user id, and a
                // worker's by company and worker code, both from FechaIni onward.
                if (this.IsSuperVisor)
                {
                    l = await ws.Notes_GetFromSupervisor(AppBase.gUsuario.UserId, this.FechaIni);
                }
                else
                {
                    l = await ws.Notes_GetFromTrabajador(AppBase.gUsuario.Empresa, AppBase.gUsuario.Trabajador, this.FechaIni);
                }

                // Both collections are replaced with new empty ones before filling, so a repeated
                // call does not append to the previous result.
                this.NotasList = new ObservableCollection<Solicitud>();
                this.NotasAll = new ObservableCollection<Solicitud>();
                if (l != null)
                {
                    int cont = 0;
                    foreach (Solicitud i in l)
                    {
                        // Orden records each item's position in the order the service returned it.
                        // Three notes get 0, 1 and 2.
                        i.Orden = cont;
                        i.IsItemSupervisor = this.IsSuperVisor;
                        this.NotasAll.Add(i);
                        cont++;
                    }
                }

                // Reached only when the query succeeds; an exception jumps straight to the catch
                // block.
                ws.DesConectar();

            }
            catch (Exception c)
            {
                await AppUtilities.Mensajes_ErrorAsync(c.Message, "Error");
            }
            finally
            {
                UserDialogs.Instance.HideLoading();
            }
            // NotasAll is null here only when no call has yet reached the line that creates it.
            // Otherwise NotasList is pointed at the same instance, so both names share one
            // collection.
            if (this.NotasAll == null)
            {
                await AppUtilities.Mensajes_ErrorAsync(AppResources.NotDataFound, "Error");
            }
            else
            {
                this.NotasList = this.NotasAll;
            }

            // Both action buttons are hidden after every load that passed the user check, even one
            // that ended in an error.
            this.BtnRespuestaVisible = false;
            this.BtnReplicarVisible = false;
            return true;
        }
        #endregion
        #region FuturePropiedades
        public DateTime FechaIni
        {
            get { return _fi; }
            set { _fi = value; OnPropertyChanged(nameof(FechaIni)); }
        }
        /// <summary>
        /// Raises PropertyChanged only when the value really changes, unlike FechaIni, which raises
        /// it on every set.
        /// </summary>
        public bool BtnRespuestaVisible
        {
            get { return _btnRespuestaVisible; }
            set
            {
                if (_btnRespuestaVisible != value)
                {
                    _btnRespuestaVisible = value;
                    OnPropertyChanged(nameof(BtnRespuestaVisible));
                }
            }
        }
        public bool BtnReplicarVisible
        {
            get { return _btnReplicarVisible; }
            set
            {
                if (_btnReplicarVisible != value)
                {
                    _btnReplicarVisible = value;
                    OnPropertyChanged(nameof(BtnReplicarVisible));
                }
            }
        }
        /// <summary>
        /// Compared by reference, so assigning the same collection raises no notification. Changes
        /// inside it reach the view only through the collection's own change events.
        /// </summary>
        public ObservableCollection<Solicitud> NotasList
        {
            get { return _notasList; }
            set
            {
                if (_notasList != value)
                {
                    _notasList = value;
                    OnPropertyChanged(nameof(NotasList));
                }
            }
        }
        #endregion
        #region FutureMetodos
        #endregion
        #region Comandos
        #endregion
    }

}
