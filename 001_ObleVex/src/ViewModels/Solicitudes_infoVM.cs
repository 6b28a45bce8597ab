/*
 * Loads the replies to one request from the web service and exposes them as a bindable list.
 * GetRespuestasSolicitudes needs _solicitud to be set first: it fetches the replies by that
 * request's Id, then marks them as read, and then closes the connection. After that it rebuilds
 * SolicitudesList from the result. Any failure is shown in an error dialog and reported as false.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using ObleVex.Code;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Structures;
using Acr.UserDialogs;
using System.Windows.Input;

namespace ObleVex.ViewModels
{
    public class Solicitudes_infoVM : BaseViewModelSup
    {
       public ICommand BtnReplicarSolicitud_Tapped { get; }

        /// <summary>
        /// The request shown; the page sets it before loading its replies.
        /// </summary>
        public Solicitud _solicitud;
        private ObservableCollection<Solicitud> _solicitudesList;

        public Solicitudes_infoVM()
        {
            Title = ObleVex.Forms.Resx.AppResources.TIT_ListadoSolicitudes;
        }

        public ObservableCollection<Solicitud> SolicitudesList
        {
            get { return _solicitudesList; }
            set
            {
                // Only a different instance raises the change notification, so assigning the same
                // collection again does not refresh the binding.
                if (_solicitudesList != value)
                {
                    _solicitudesList = value;
                    OnPropertyChanged("SolicitudesList");
                }
            }
        }

        public async Task<Boolean> GetRespuestasSolicitudes()
        {
            List<Solicitud> respuestas = null;
            // With no request selected, nothing is fetched and SolicitudesList keeps its previous
            // value.
            if (_solicitud == null)
                return false;
            try
            {
                IxtaTec ws = AppUtilities.GetConnectedWS();
                try
                {
                    respuestas = await ws.Propuestas_GetPropuesta(_solicitud.Id);
                    // The replies are marked read only after they have been fetched, so a failed
                    // fetch leaves them unread.
                    await ws.Propuestas_ChangeLeidos(_solicitud.Id);
                }
                finally
                {
                    // Runs even when either call throws, so the connection is always closed before
                    // the error reaches the outer catch.
                    if (ws != null)
                        ws.DesConectar();
                }
                // A new collection is assigned even when the service returned null, so the view
                // then shows an empty list.
                SolicitudesList = new ObservableCollection<Solicitud>();
                if (respuestas != null)
                    foreach (var item in respuestas)
                        SolicitudesList.Add(item);
                ws = null;
            }
            catch (Exception ex)
            {
                await AppUtilities.Mensajes_ErrorAsync(ex.Message, "Error");
                return false;
            }

            return true;
        }
    }
}
