/*
 * Collects the choices for a new resource booking and submits it. GetDatos must run first: it
 * fills the time slots, zones, types and resources, from built-in test data when isDemo is set or
 * from the web service for the selected resource group otherwise. Filtrar narrows the resource
 * list by the chosen type and zone, and GetZonasAforos labels each zone with its occupancy for the
 * chosen type. AddReserva checks the selection and sends the booking with start and end times
 * taken from the chosen slot. Selection properties raise no change events themselves, so the
 * clearing methods raise them by hand.
 */
using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Structures;
using ObleVex.UtilitiesLayer.Structures.Reservas;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;

namespace ObleVex.ViewModels
{
    public class NuevaReservaVM : BaseViewModel
    {
        /// <summary>
        /// Only the year, month and day are used when building the booking times.
        /// </summary>
        public DateTime FechaSelected { get; set; }
        public string Matricula { get; set; }

        public bool isDemo { get; set; }

        /// <summary>
        /// Selection and list properties are plain auto-properties, so assigning them raises no
        /// change notification.
        /// </summary>
        public KeyValueDato FranjaSelected { get; set; }
        public Recurso_Zona ZonaSelected { get; set; }
        public Recurso_Tipo TipoSelected { get; set; }
        public Recurso RecursoSelected { get; set; }

        Reserva _reservaactual;
        public Reserva ReservaActual { get { return _reservaactual; } set { _reservaactual = value; OnPropertyChanged("ReservaActual"); } }

        public ObservableCollection<KeyValueDato> Franjas { get; set; }
        public ObservableCollection<Recurso_Zona> Zonas { get; set; }
        public ObservableCollection<Recurso_Tipo> Tipos { get; set; }
        public ObservableCollection<Recurso> Recursos { get; set; }
        public ObservableCollection<Recurso> RecursosFiltered { get; set; }

        public NuevaReservaVM() : base()
        {
            Title = AppResources.Res_NuevaReserva;

            SelectPlazaCommand = new Command(async () => await cmd_SelectPlaza());
            AddReservaCommand = new Command(async () => await AddReserva());
        }

        public async Task GetZonasAforos()
        {
            // In non-demo mode TipoSelected must be set, since its TipoId is read for the service
            // call; Zonas must already be loaded by GetDatos.
            ObservableCollection<Recurso_TipoPlazaAforo> Lista;
            if (isDemo)
            {
                Lista = Recurso_TipoPlazaAforo.TEST();
            }
            else
            {
                Lista = await Code.AppUtilities.GetConnectedWS().Reservas_GetAforosBytipo(UtilitiesLayer.Code.AppBase.gUsuario.Empresa,
                                                                                          UtilitiesLayer.Code.AppBase.gUsuario.Trabajador,
                                                                                          UtilitiesLayer.Code.AppBase.RecursoGrupoSelected.RecursoGrupoId,
                                                                                          TipoSelected.TipoId);
            }
            foreach (Recurso_Zona item in Zonas)
            {
                // The first occupancy row with the same ZonaId labels the zone, e.g. 3 taken of 10
                // gives "(3 / 10)"; zones without a row get an empty label.
                Recurso_TipoPlazaAforo ap = Lista.Where(x => x.ZonaId == item.ZonaId).FirstOrDefault();
                if (ap == null)
                {
                    item.ExtraInfo = "";
                }
                else
                {
                    item.ExtraInfo = string.Format("({0} / {1})", ap.NumPlazasOcupadas, ap.NumPlazasMax);
                }
            }
            // Raised by hand after the labels change, so bindings on Zonas re-read them.
            OnPropertyChanged("Zonas");
        }

        public async Task GetDatos()
        {
            // Slot keys "0", "1" and "2" are what AddReserva matches to pick the booking hours.
            Franjas = new ObservableCollection<KeyValueDato>() {
                    new KeyValueDato ("0", "Todo el día"),
                    new KeyValueDato ("1", "Mañana"),
                    new KeyValueDato ("2", "Tardes")
            };

            if (isDemo)
            {
                Zonas = Recurso_Zona.TEST();
                Tipos = Recurso_Tipo.TEST();
                Recursos = Recurso.TEST();
                RecursosFiltered = Recurso.TEST();
            }
            else
            {
                // The resources come from the combined bookings call, as in ReservasVM.
                IxtaTec ws = Code.AppUtilities.GetConnectedWS();
                Zonas = await ws.Reservas_GetRecursoZonas(UtilitiesLayer.Code.AppBase.RecursoGrupoSelected.RecursoGrupoId);
                Tipos = await ws.Reservas_GetRecursoTipo(UtilitiesLayer.Code.AppBase.RecursoGrupoSelected.RecursoGrupoId);
                Recursos = (await ws.Reservas_GetReservasInfoAll(UtilitiesLayer.Code.AppBase.gUsuario.Empresa, UtilitiesLayer.Code.AppBase.gUsuario.Trabajador,
                                                                 UtilitiesLayer.Code.AppBase.RecursoGrupoSelected.RecursoGrupoId)).oLista_Recursos;
                // A separate collection, so Filtrar can clear and refill the filtered list without
                // touching Recursos.
                RecursosFiltered = new ObservableCollection<Recurso>(Recursos);
            }
            // Defaults the booking date to today.
            FechaSelected = DateTime.Now;
        }

        internal async Task<bool> AddReserva()
        {
            try
            {
                // Only acts when no current booking is set; with ReservaActual non-null it returns
                // true without sending anything.
                if (ReservaActual == null)
                {
                    if (RecursoSelected == null)
                    {
                        await Code.AppUtilities.Mensajes_InfoAsync(AppResources.PleaseSelectRecurso, "Info");
                        return false;
                    }
                    if (FranjaSelected == null)
                    {
                        await Code.AppUtilities.Mensajes_InfoAsync(AppResources.PleaseSelectFranja, "Info");
                        return false;
                    }

                    // Demo mode shows a notice and returns true without calling the service.
                    if (isDemo)
                    {
                        await Code.AppUtilities.Mensajes_InfoAsync(AppResources.RecursoAddReservaIsDemo, "Info");
                    }
                    else
                    {
                        IxtaTec ws = Code.AppUtilities.GetConnectedWS();
                        Reserva r = new Reserva
                        {
                            ReservaId = -1,
                            EmpresaId = UtilitiesLayer.Code.AppBase.gUsuario.Empresa,
                            TrabajadorId = UtilitiesLayer.Code.AppBase.gUsuario.Trabajador,
                            Descripcion = string.Format(AppResources.AsuntoReserva, RecursoSelected.RecursoId),
                            RecursoId = RecursoSelected.RecursoId
                        };
                        // Slot hours on the selected day: key "0" books 07:00 to 19:00, "1" 07:00
                        // to 14:00, "2" 14:00 to 19:00; e.g. a date picked at 10:35 with key "2"
                        // becomes 14:00 to 19:00 that day, the time of day being dropped.
                        if (FranjaSelected.key == "0")
                        {
                            r.FechaHoraIni = new DateTime(FechaSelected.Year, FechaSelected.Month, FechaSelected.Day, 07, 00, 00);
                            r.FechaHoraFin = new DateTime(FechaSelected.Year, FechaSelected.Month, FechaSelected.Day, 19, 00, 00);
                        }
                        else if (FranjaSelected.key == "1")
                        {
                            r.FechaHoraIni = new DateTime(FechaSelected.Year, FechaSelected.Month, FechaSelected.Day, 07, 00, 00);
                            r.FechaHoraFin = new DateTime(FechaSelected.Year, FechaSelected.Month, FechaSelected.Day, 14, 00, 00);
                        }
                        else if (FranjaSelected.key == "2")
                        {
                            r.FechaHoraIni = new DateTime(FechaSelected.Year, FechaSelected.Month, FechaSelected.Day, 14, 00, 00);
                            r.FechaHoraFin = new DateTime(FechaSelected.Year, FechaSelected.Month, FechaSelected.Day, 19, 00, 00);
                        }

                        var result = await ws.AddReserva(r);
                        // The result's Key tells success; either way the method returns true,
                        // giving false only when validation fails or an exception is caught.
                        if (result.Key)
                        {
                            await Code.AppUtilities.Mensajes_InfoAsync(AppResources.ReservaRecursoOk, "Info");
                        }
                        else
                        {
                            await Code.AppUtilities.Mensajes_ErrorAsync(AppResources.ReservaRecursoError, "Error");
                        }
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                Code.AppUtilities.AddLog(ex);
                Code.AppUtilities.Mensajes_Error(ex.Message, "Error");
                return false;
            }
        }

        public ICommand SelectPlazaCommand { get; }
        public ICommand AddReservaCommand { get; }

        /// <summary>
        /// Only shows an informational message.
        /// </summary>
        async Task cmd_SelectPlaza()
        {
            await Code.AppUtilities.Mensajes_InfoAsync("Seleccionar Plaza", "Info");
        }



        public void Filtrar()
        {
            // Filters combine, so with both type and zone selected only resources matching both
            // stay, and with neither every resource is copied. Recursos and RecursosFiltered must
            // be non-null, so GetDatos runs first.
            var rf = Recursos.Select(x => x);
            if (TipoSelected != null)
            {
                rf = rf.Where(x => x.RecursoTipoId == TipoSelected.TipoId);
            }
            if (ZonaSelected != null)
            {
                rf = rf.Where(x => x.ZonaId == ZonaSelected.ZonaId);
            }
            // The same collection is cleared and refilled rather than replaced, so views bound to
            // it receive the clear and add events.
            RecursosFiltered.Clear();
            foreach (var item in rf)
            {
                RecursosFiltered.Add(item);
            }

            OnPropertyChanged("RecursosFiltered");
        }

        /// <summary>
        /// Clears the selection, raises its change by hand since the property does not, and
        /// re-filters; EmptyTipo and EmptyFranja do the same for their selections.
        /// </summary>
        public void EmptyZona()
        {
            ZonaSelected = null;
            OnPropertyChanged("ZonaSelected");
            Filtrar();
        }

        public void EmptyTipo()
        {
            TipoSelected = null;
            OnPropertyChanged("TipoSelected");
            Filtrar();
        }
        public void EmptyFranja()
        {
            FranjaSelected = null;
            OnPropertyChanged("FranjaSelected");
            Filtrar();
        }
    }

}
