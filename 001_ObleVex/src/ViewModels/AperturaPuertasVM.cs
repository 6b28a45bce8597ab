/*
 * Loads the doors the logged-in user can open, with their distance from the device, plus an
 * optional list of zones to filter them. GetData is the entry point. When AppBase.bObligarGPS is
 * set, it first checks that a last known location exists and shows the obtaining label meanwhile.
 * It then starts GetDatos without awaiting it. GetDatos fetches doors and zones from the connected
 * service and computes each door's distance. It fills Puertas and LstPuertasItem with the same
 * collection, and Zonas and LstZonasList with a leading unfiltered entry. The remaining properties
 * drive labels, panel visibility and zone selection.
 */
using ObleVex.Code;
using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures;
using System;
using System.Collections.ObjectModel;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace ObleVex.ViewModels
{
    public class AperturaPuertasVM : BaseViewModelSup
    {
        ObservableCollection<PuertaApertura> _puertas;
        public ObservableCollection<PuertaApertura> Puertas { get { return _puertas; } set { _puertas = value; OnPropertyChanged("Puertas"); } }
        /// <summary>
        /// Plain auto-property, so replacing it raises no change notification; LstZonasList is the
        /// property that notifies.
        /// </summary>
        public ObservableCollection<ZonaRele> Zonas { get; set; }
        bool _lblObteniendoVisible;
        bool _panel_zonasVisible;

        bool _lstPuertasIsRefreshing;
        ObservableCollection<PuertaApertura> _lstPuertasItem;


        ObservableCollection<ZonaRele> _lstZonasList;


        ZonaRele _lstZonaSelected;

        #region Constructor

        public AperturaPuertasVM() : base()
        {
            Title = AppResources.TIT_AperturaPuertas;
        }
        #endregion

        #region Propiedades

        /// <summary>
        /// Each of the three bool setters raises PropertyChanged only when the value actually
        /// changes.
        /// </summary>
        public bool LblObteniendoVisible
        {
            get { return _lblObteniendoVisible; }
            set
            {
                bool oldvalue = _lblObteniendoVisible;
                _lblObteniendoVisible = value;
                if (oldvalue != value)
                {
                    OnPropertyChanged("LblObteniendoVisible");
                }
            }
        }

        public bool Panel_zonasVisible
        {
            get
            {
                return _panel_zonasVisible;
            }
            set
            {
                bool oldValue = _panel_zonasVisible;
                _panel_zonasVisible = value;
                if (oldValue != value)
                {
                    OnPropertyChanged("Panel_zonasVisible");
                }
            }
        }

        public bool LstPuertasIsRefreshing
        {
            get
            {
                return _lstPuertasIsRefreshing;
            }
            set
            {
                bool oldValue = _lstPuertasIsRefreshing;
                _lstPuertasIsRefreshing = value;
                if (oldValue != value)
                {
                    OnPropertyChanged("LstPuertasIsRefreshing");
                }
            }
        }

        /// <summary>
        /// The collection and selection setters compare by reference, so assigning the same
        /// instance again raises nothing even if its contents changed.
        /// </summary>
        public ObservableCollection<PuertaApertura> LstPuertasItem
        {
            get
            {
                return _lstPuertasItem;
            }
            set
            {
                bool oldValue = (_lstPuertasItem == value);

                _lstPuertasItem = value;

                if (oldValue != true)
                {
                    OnPropertyChanged("LstPuertasItem");
                }
            }
        }

        public ObservableCollection<ZonaRele> LstZonasList
        {
            get
            {
                return _lstZonasList;
            }
            set
            {
                bool oldValue = (_lstZonasList == value);

                _lstZonasList = value;

                if (oldValue != true)
                {
                    OnPropertyChanged("LstZonasList");
                }
            }
        }

        public ZonaRele LstZonaSelected
        {
            get
            {
                return _lstZonaSelected;
            }
            set
            {
                bool oldValue = (_lstZonaSelected == value);

                _lstZonaSelected = value;

                if (oldValue != true)
                {
                    OnPropertyChanged("LstZonaSelected");
                }
            }
        }

        #endregion

        #region Métodos

        /// <summary>
        /// Because this is async void, callers cannot await it, and GetDatos is also started
        /// without being awaited. The method therefore returns before the door list is loaded. The
        /// GetPos result is ignored, so loading continues even without a position.
        /// </summary>
        public async void GetData()
        {
            LblObteniendoVisible = true;
            if (AppBase.bObligarGPS)
            {
                await GetPos();
            }
            LblObteniendoVisible = false;
            GetDatos();
        }

        /// <summary>
        /// Only checks for a last known location, without requesting a new fix. Returns false and
        /// shows an error when none is available or the call throws.
        /// </summary>
        private async Task<bool> GetPos()
        {
            bool isError = false;
            string textError = string.Empty;

            try
            {
                Xamarin.Essentials.Location location = await Xamarin.Essentials.Geolocation.GetLastKnownLocationAsync();

                if (location == null)
                {
                    AppUtilities.Mensajes_Error(@"Error al obtener la posición GPS", "Error");
                    isError = true;
                }
            }
            catch (Exception e)
            {
                isError = true;
                textError = e.Message;
            }
            if (isError)
            {
                AppUtilities.Mensajes_Error(string.Format(@"Error al obtener la posición GPS: '{0}'. Comprueba que esté activo el GPS en el dispositivo.", textError), "Error");
            }
            return !isError;

        }


        private async void GetDatos()
        {

            // The company and worker code fall back to 0 and an empty string if reading the
            // logged-in user throws.
            IxtaTec ws = AppUtilities.GetConnectedWS();
            int xEmp = 0;
            string xTrab = "";
            try
            {
                xEmp = AppBase.gUsuario.Empresa;
                xTrab = AppBase.gUsuario.Trabajador;
            }
            catch (Exception) { }

            // limpiar los items de la tabla
            Puertas = new ObservableCollection<PuertaApertura>();

            try
            {
                Acr.UserDialogs.UserDialogs.Instance.ShowLoading(AppResources.LoadingData);

                // The location is read again here, independently of GetPos, and may be null.
                Xamarin.Essentials.Location location = await Xamarin.Essentials.Geolocation.GetLastKnownLocationAsync();

                IxtaTec.GetAperturaPuertasResult res = await ws.GetAperturaPuertas(xEmp, xTrab);
                ws.DesConectar();

                if (res == null || res.Aperturas == null || res.Aperturas.Count == 0)
                {
                    AppUtilities.Mensajes_Error("No hay ninguna apertura de puertas configurada", "Error");
                    return;
                }
                // Distance rule: 0 when GPS is not required, -1 when it is required but no
                // location is known, and otherwise GetDistancia from the door's coordinates to the
                // device.
                foreach (PuertaApertura puerta in res.Aperturas)
                {
                    if (!AppBase.bObligarGPS)
                    {
                        puerta.Distancia = 0;
                    }
                    else if (location == null)
                    {
                        puerta.Distancia = -1;
                    }
                    else
                    {
                        puerta.Distancia = AppUtilities.GetDistancia(puerta.Latitud, puerta.Longitud, location.Latitude, location.Longitude);
                    }
                    Puertas.Add(puerta);
                }

                // With no zones the zone panel is hidden and the method returns early.
                if (res.Zonas == null || res.Zonas.Count == 0)
                {
                    Panel_zonasVisible = false;
                    return;
                }

                Panel_zonasVisible = true;
                // The first entry has zona "-1" and is described as unfiltered; it is always
                // listed before the service's zones.
                Zonas = new ObservableCollection<ZonaRele>()
                {
                    new ZonaRele(){ zona="-1", descripcion="( Sin filtrar )"}
                };
                foreach (ZonaRele zona in res.Zonas)
                {
                    Zonas.Add(zona);
                }
                LstZonasList = Zonas;
            }
            catch (NotLoggedException)
            {
                // Session loss sends the user back to login.
                AppUtilities.GoToLogin(true);
            }
            catch (Exception e)
            {
                AppUtilities.Mensajes_Error("Error al obtener el listado de puertas: " + e.Message, "Error");
            }
            finally
            {
                Acr.UserDialogs.UserDialogs.Instance.HideLoading();
            }

            // Reached only when zones were loaded or an exception was caught. The early returns
            // above skip it and leave LstPuertasItem at its previous value.
            LstPuertasItem = Puertas;
        }

        private void BtnCerrar_Clicked(object sender, EventArgs e)
        {
        }

        #endregion
    }
}
