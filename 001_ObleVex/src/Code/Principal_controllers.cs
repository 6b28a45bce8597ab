/*
 * Maps integer form ids to pages and puts them on screen inside the flyout page held in
 * PaginaMain. OpenFormInMainFromId picks a builder for the id. Each builder creates a view model
 * from the logged-in user in AppBase, the enabled module codes in AppBase.Modulos and, for many
 * pages, data from the connected web service. ShowPage then makes the page the only one above the
 * root of the detail navigation stack. The Open… helpers and config_clicked instead push onto a
 * caller's INavigation and keep its back stack. PaginaMain must be assigned before the main, popup
 * or menu paths run, because those paths read it.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures;
using ObleVex.ViewModels;
using ObleVex.Views;
using ObleVex.Views.Accesos;
using ObleVex.Views.Config;
using ObleVex.Views.General;
using ObleVex.Views.Marcajes;
using ObleVex.Views.MediosAcceso;
using ObleVex.Views.Project;
using ObleVex.Views.Reservas;
using ObleVex.Views.Solicitudes;
using ObleVex.Views.Transito;
using ObleVex.Views.Vigilance;
using Xamarin.Forms;

namespace ObleVex.Code
{
    /// <summary>
    /// Only static members: every caller shares the one PaginaMain reference and the AppBase state
    /// that the builders read.
    /// </summary>
    class Principal_controllers
    {
        /// <summary>
        /// Named ids for the first switch cases in OpenFormInMainFromId; the other pages use
        /// literal ids such as 5 and 100 to 998 directly in that switch.
        /// </summary>
        public const int FORM_LOGIN = 0;
        public const int FORM_PRINCIPAL = 1;
        public const int FORM_CHANGE_PWD = 2;
        public const int FORM_ABOUT = 3;
        public const int FORM_CONFIG = 4;

        /// <summary>
        /// Routed to Logout, which clears the current user and then comes back through
        /// OpenFormInMainFromId with FORM_LOGIN.
        /// </summary>
        public const int LOGOUT = -1;

        //Guardamos la página que se muestra para poderla referenciar y saber si hay que hacer una carga
        public static MainPage PaginaMain { get; set; }

        /// <summary>
        /// Makes p the only page above the root of the detail stack. If p is null or is the same
        /// reference as PaginaMain.Detail, nothing happens. PaginaMain.Detail must be a
        /// NavigationPage, because it is cast to one three times.
        /// </summary>
        private static async Task ShowPage(Page p)
        {
            if (p != null && PaginaMain.Detail != p)  //Si no hemos iniciado sesión no hay que reemplazar la página, 
            {                                           //  ya que hay una página que hace de login solamente
                // Each shown page gets a NavigationPage of its own, which is the thing pushed onto
                // the detail stack; on Android that wrapper's bar is hidden.
                NavigationPage np = new NavigationPage(p);
                if (Device.RuntimePlatform == Device.Android)
                    NavigationPage.SetHasNavigationBar(np, false);

                //* elimino log in del stack */
                int contador = ((NavigationPage)PaginaMain.Detail).Navigation.NavigationStack.Count;

                // The count is read once before popping. With 3 pages on the stack the loop pops
                // twice and leaves only the root, so a repeat visit never piles up earlier pages.
                for (int i = contador; i > 1; i--)
                {
                    await ((NavigationPage)PaginaMain.Detail).PopAsync();
                }

                // After this push the detail stack holds the root plus the new wrapper, so Back
                // leads to the root.
                await ((NavigationPage)PaginaMain.Detail).PushAsync(np);  //Aqui es donde carga la página

                //Sleep para que puedan pararse los servicios de localización (que si se abren en puntos diferentes 
                //la app se cuelga!). Siempre en Android
                if (Device.RuntimePlatform == Device.Android)
                    await Task.Delay(100);

                // Closes the flyout menu after the page change, whether the change came from the
                // menu or from code.
                PaginaMain.IsPresented = false;   //Esto es para que se oculte el menú. Si no se oculta hay que usar trucos con los iconos del menú
            }
        }

        /// <summary>
        /// Pushes p itself onto the given navigation, with no wrapper and without popping, so the
        /// user can go back to the page that opened it. It has the same null and same-page guard as
        /// ShowPage, and it fills the toolbar only after the push.
        /// </summary>
        private static async Task ShowPagePopUp(INavigation nav, Page p)
        {
            if (p != null && PaginaMain.Detail != p)  //Si no hemos iniciado sesión no hay que reemplazar la página, 
            {                                           //  ya que hay una página que hace de login solamente
                await nav.PushAsync(p);  //Aqui es donde carga la página
                AppUtilities.FillToolbar(p);
                //Sleep para que puedan pararse los servicios de localización (que si se abren en puntos diferentes 
                //la app se cuelga!). Siempre en Android
                if (Device.RuntimePlatform == Device.Android)
                    await Task.Delay(100);

                PaginaMain.IsPresented = false;   //Esto es para que se oculte el menú. Si no se oculta hay que usar trucos con los iconos del menú
            }
        }

        /// <summary>
        /// Signature matches an event handler so that it can be attached to a menu button; each
        /// call flips the flyout between open and closed.
        /// </summary>
        public static void ToggleMenu(object sender, EventArgs e)
        {
            PaginaMain.IsPresented = !PaginaMain.IsPresented;
        }

        /// <summary>
        /// async void, so callers cannot await it and the page appears after the call returns. Only
        /// the cases that set pPage reach ShowPage. Logout, login, password recovery, an unknown id
        /// and the access-module refusal show their result some other way. arg is used only by case
        /// 5.
        /// </summary>
        public static async void OpenFormInMainFromId(int id, string arg = "")
        {
            Page pPage = null;

            AppUtilities.CultureCheck();

            switch (id)
            {
                // Logout calls this same method again with FORM_LOGIN, so culture is checked a
                // second time before the login page is set.
                case LOGOUT:
                    Logout();
                    break;
                case FORM_LOGIN:
                    // Login replaces App.Current.MainPage entirely instead of changing the detail,
                    // so no flyout menu is present while logging in.
                    BtnLoginPage_Click();
                    break;
                case FORM_PRINCIPAL: //Vuelta al principio
                    pPage = GetPage_Principal();
                    // Only the principal page gets its toolbar here; pages shown through ShowPage
                    // get no FillToolbar call in this method.
                    AppUtilities.FillToolbar(pPage);    //Needs also Tool bar creation
                    break;
                case FORM_ABOUT:
                    pPage = GetPage_About();
                    break;
                case FORM_CONFIG:
                    pPage = GetPage_Config();
                    break;
                case 5:
                    // Asked for on the login page, where no menu exists yet: shown over that page.
                    await Application.Current.MainPage.Navigation.PushModalAsync(await GetPage_PWDRecovery(arg));
                    break;

                case 100:
                    pPage = await GetPage_Info();
                    break;
                case 101:
                    pPage = await GetPage_MarcajesList();
                    break;
                case 102:
                    pPage = await GetPage_MSEI();
                    break;
                case 103:
                    pPage = await GetPage_EmergenciaList();
                    break;
                case 104:
                    pPage = GetPage_RegistroHuellas();
                    break;
                case 110:
                    pPage = GetPage_Solicitudes();
                    break;
                case 111:
                    pPage = GetPage_SolicitudesRevision();
                    break;
                case 112:
                    pPage = GetPage_Notas();
                    break;
                case 113:
                    pPage = GetPage_NotasSup();
                    break;
                case 150:
                    // Can return null when the GPS check fails; pPage then stays null and nothing
                    // is shown.
                    pPage = await GetPage_IntroMarcajes();
                    break;
                case 151:
                    pPage = await GetPage_IntroAccesos();
                    break;
                case 152:
                    pPage = await GetPage_IntroMarcajes_term();
                    break;
                case 200:
                    // Module codes are matched as substrings of AppBase.Modulos. Without "$ACC$"
                    // the error is shown, pPage stays null and no page opens.
                    if (AppBase.Modulos.Contains("$ACC$"))
                        pPage = GetPage_Aperturas();
                    else
                    {
                        AppUtilities.Mensajes_Error("Módulo de Control de\n Accesos no activado.\nConsulte con su comercial", "Error");
                    }
                    break;
                case 201:
                    pPage = await GetPage_AccesosList();
                    break;
                case 300:
                    pPage = GetPage_VigMarcajes();
                    break;
                case 400:
                    pPage = GetPage_Aforo();
                    break;
                case 405:
                    pPage = await GetPage_GestionTareas();
                    break;
                case 406:
                    pPage = await GetPage_TareasList();
                    break;
                case 990:
                    pPage = await GetPage_AgendaMes();
                    break;
                case 996:
                    pPage = await GetPage_ReservasMain();
                    break;
                case 997:
                    pPage = await GetPage_ReservasGroups();
                    break;
                case 998:
                    pPage = await GetPage_TransitoMain();
                    break;
                // An unmapped id shows an error that names it; for example, id 7 gives "Button id
                // incorrecto: 7".
                default:
                    AppUtilities.Mensajes_Error("Button id incorrecto: " + id.ToString(), "Error");
                    break;
            }

            // Skips display for every case above that left pPage null.
            if (pPage != null)
                await ShowPage(pPage);
        }
        /// <summary>
        /// The "$AFORO$" module code chooses between the full page and the DEMO page; both get the
        /// supervisor flag. gUsuario must be set, as it is read without a null check.
        /// </summary>
        private static Page GetPage_Aforo()
        {
            Page p;
            if (AppBase.Modulos.Contains("$AFORO$"))
                p = new AforoPage(new AforoPageVM
                {
                    IsSuperVisor = AppBase.gUsuario.IsSupervisor,
                });
            else
                p = new AforoPageDEMO(new AforoPageDEMOVM
                {
                    IsSuperVisor = AppBase.gUsuario.IsSupervisor,
                });
            return p;
        }

        /// <summary>
        /// Event-handler signature. It opens the capacity configuration page as a popup over the
        /// current detail page's navigation, with a new view model that carries the supervisor
        /// flag.
        /// </summary>
        public static async void config_clicked(object sender, EventArgs e)
        {

            Page p = new AforoPageConfig(new AforoPageVM()
            {
                IsSuperVisor = AppBase.gUsuario.IsSupervisor
            });
            await ShowPagePopUp(PaginaMain.Detail.Navigation, p);
        }

    
        private static Page GetPage_Config()
        {
            return new FrmConfig();
        }

        /// <summary>
        /// Marked async but contains no await, so it finishes synchronously. The wrapper gives the
        /// modally pushed page its own navigation stack, because case 5 runs when no menu exists
        /// yet.
        /// </summary>
        public static async Task<Page> GetPage_PWDRecovery(string userstr)
        {
            return new NavigationPage(new frmPWDRecovery(userstr));
        }
        /// <summary>
        /// Muestra la página "Acerca de" que tiene que ver con la aplicación en si y no con los datos del trabajador en curso
        /// </summary>
        private static Page GetPage_About()
        {
            return new AboutPage();
        }

        /// <summary>
        /// Cierra la sesión y muestra el formulario de login
        /// </summary>
        private static void Logout()
        {
            // The user is cleared before the login page is shown, so builders that check gUsuario
            // for null see no session from here on.
            AppBase.gUsuario = null;
            OpenFormInMainFromId(FORM_LOGIN);
        }

        private static void BtnLoginPage_Click()
        {
            LoginPage pagLogin = new LoginPage()
            {
                Title = "Northwind Systems"
            };
            // Assigning MainPage replaces the flyout page, so the page object held in PaginaMain
            // is no longer on screen.
            App.Current.MainPage = pagLogin;
        }

        /// <summary>
        /// Gets the main page on which are located all the icons
        /// </summary>
        /// <returns></returns>
        private static Page GetPage_Principal()
        {
            // Culture is checked here as well as in OpenFormInMainFromId, so a direct call to this
            // builder gets the check too.
            AppUtilities.CultureCheck();
            return new PrincipalPage()
            {
                Title = "Northwind Systems"
            };
        }

        #region Solicitudes

        /// <summary>
        /// GetDatos loads the data first. With no logged-in user, a placeholder worker (company 0,
        /// worker "0") is shown instead. Any exception is logged and the page is still returned
        /// with whatever the model holds.
        /// </summary>
        private static async Task<Page> GetPage_Info()
        {
            InfoViewModel vM = new InfoViewModel()
            {
                Title = Forms.Resx.AppResources.TIT_InfoUser
            };
            try
            {
                vM.GetDatos();

                if (AppBase.gUsuario == null)
                {
                    vM.Trabajador = new Trabajador()
                    {
                        Empresa = 0,
                        Trabajador = "0",
                        TrabajadorName = "<< Información no encontrada >>"
                    };
                }
            }
            catch (Exception ex)
            {
                await AppUtilities.AddLog(ex);
            }

            return new InfoPage(vM);
        }

        /// <summary>
        /// Gets the imput parameters page
        /// </summary>
        /// <returns>Page to display</returns>
        private static async Task<Page> GetPage_IntroMarcajes()
        {
            // Dates default to today, the movement to "E" and the kind to "PRE".
            // GetPage_IntroAccesos builds the same form with kind "ACC", so this field decides
            // which of the two behaviours the form has.
            var model = new IntroMarcajesVM
            {
                FechaIni = DateTime.Now.Date,
                FechaFin = DateTime.Now.Date,
                tipoMov = "E",
                tipo_marcaje = "PRE",
                Title = Forms.Resx.AppResources.TIT_IntroMarcajes,
                IncidenciaVisible = true,
                TextoButtonEnviar = Forms.Resx.AppResources.EnviarMarcaje
            };
            //Añadimos el nombre del trabajador
            try
            {
                // The catch only rethrows, so a missing user or name aborts the build and the
                // exception leaves this method.
                model.NombreTrabajador = AppBase.gUsuario.Nombre.ToUpper();
            }
            catch (Exception ex)
            {
                throw;
            }
            //Añadimos la lista de incidencias
            try
            {
                var ws = AppUtilities.GetConnectedWS();
                // With no user the incidents are requested for company 0.
                int _empresa = 0;

                if (AppBase.gUsuario != null)
                    _empresa = AppBase.gUsuario.Empresa;

                // The collection is assigned before the service call, so a failing call leaves it
                // empty rather than null. The null fallback below only applies when an exception
                // happens before this line.
                model.Incidencias = new System.Collections.ObjectModel.ObservableCollection<Incidencia>();
                foreach (var item in await ws.GetIncidencias(_empresa, true))
                    model.Incidencias.Add(item);
            }
            
            catch (UtilitiesLayer.Lordanix.UtilitiesMobile.WS.NotLoggedException ex) //No nos hemos logado o se ha perdido la sesión
            {
                AppUtilities.GoToLogin(true);
            }
            catch (Exception ex)
            {
                AppUtilities.AddLog(ex);
            }

            if (model.Incidencias == null)
            {
                model.Incidencias = new System.Collections.ObjectModel.ObservableCollection<Incidencia>
                {
                    new Incidencia
                    {
                        Incidencia = 0,
                        Nombre = "Sin Incidencia",
                    }
                };
            }

            var rPage = new FrmIntroMarcajes(model);
            // The page is discarded when check_gps returns false, so the caller gets null and
            // shows nothing.
            if (!await rPage.check_gps())
                rPage = null;

            return rPage;
        }

        private static async Task<Page> GetPage_IntroAccesos()
        {
            var model = new IntroMarcajesVM
            {
                FechaIni = DateTime.Now.Date,
                FechaFin = DateTime.Now.Date,
                tipoMov = "E",
                tipo_marcaje = "ACC",
                Title = Forms.Resx.AppResources.TIT_IntroAccesos,
                IncidenciaVisible = true,
                TextoButtonEnviar = Forms.Resx.AppResources.EnviarAcceso
            };

            // Service errors are logged and a lost session sends the user to login; a null or
            // empty list falls back to a single "no incident" entry.
            List<Incidencia> lInci = null;
            try
            {
                // gUsuario is read inside the try, so a missing user raises an exception that the
                // general catch logs, and the "no incident" fallback is used.
                lInci = await AppUtilities.GetConnectedWS().GetIncidencias(AppBase.gUsuario.Empresa, true);
            }
            catch (UtilitiesLayer.Lordanix.UtilitiesMobile.WS.NotLoggedException) //No nos hemos logado o se ha perdido la sesión
            {
                AppUtilities.GoToLogin(true);
            }
            catch (Exception ex)
            {
                await AppUtilities.AddLog(ex);
            }
            if (lInci == null || lInci.Count == 0)
            {
                model.Incidencias = new System.Collections.ObjectModel.ObservableCollection<Incidencia>
                {
                    new Incidencia
                    {
                        Incidencia = 0,
                        Nombre = Forms.Resx.AppResources.SinIncidencia,
                    }
                };
            }
            else
            {
                // The service list is copied item by item into an observable collection, keeping
                // its order.
                model.Incidencias = new System.Collections.ObjectModel.ObservableCollection<Incidencia>();
                foreach (var item in lInci)
                    model.Incidencias.Add(item);
            }

            return new FrmIntroMarcajes(model);
        }

        /// <summary>
        /// Gets the terminal imput parameters page
        /// </summary>
        /// <returns>Page to display</returns>
        private static async Task<Page> GetPage_IntroMarcajes_term()
        {
            // frm_load is awaited before the page is returned, so its data is loaded before
            // ShowPage displays it.
            var rPage = new frmIntroMarcajesTerm();
            await rPage.frm_load();

            return rPage;
        }

        /// <summary>
        /// Gets the page to list the clockings of an employee
        /// </summary>
        /// <returns>Page to display</returns>
        private static async Task<Page> GetPage_MarcajesList()
        {
            // Same setup as the access, MSEI and task lists: today for both dates, and a worker
            // list only for supervisors (it is left null otherwise).
            var model = new MarcajesListVM
            {
                FechaIni = DateTime.Now.Date,
                FechaFin = DateTime.Now.Date,
                Trabajadores = null
            };

            if (AppBase.gUsuario != null)
            {
                model.IsSuperVisor = AppBase.gUsuario.IsSupervisor;
                if (model.IsSuperVisor)
                    model.Trabajadores = await GetTrabajadoresOfCurrentSup();
            }

            // Requests are enabled only when the "$SOL$" module is present and
            // AppBase.Solicitudes_HasEditMarcs is true; either one missing turns them off.
            model.ModSolicitudes = AppBase.Modulos.Contains("$SOL$") && AppBase.Solicitudes_HasEditMarcs;

            return new MarcajesListPage(model);
        }

        /// <summary>
        /// Uses the same view model type and setup as GetPage_GestionTareas, but returns a
        /// different page.
        /// </summary>
        public static async Task<Page> GetPage_TareasList()
        {
            MarcajesProjectListVM vM = new MarcajesProjectListVM()
            {
                FechaIni = DateTime.Now.Date,
                FechaFin = DateTime.Now.Date,
                Trabajadores = null
            };


            if (AppBase.gUsuario != null)
            {
                vM.IsSuperVisor = AppBase.gUsuario.IsSupervisor;
                if (vM.IsSuperVisor)
                    vM.Trabajadores = await GetTrabajadoresOfCurrentSup();
            }

            return new MarcajesProjectListPage(vM);
        }

       
        

        private static async Task<Page> GetPage_AccesosList()
        {
            var model = new AccesosListVM
            {
                FechaIni = DateTime.Now.Date,
                FechaFin = DateTime.Now.Date,
                Trabajadores = null
            };

            if (AppBase.gUsuario != null)
            {
                model.IsSuperVisor = AppBase.gUsuario.IsSupervisor;
                if (model.IsSuperVisor)
                    model.Trabajadores = await GetTrabajadoresOfCurrentSup();
            }

            return new AccesosListPage(model);
        }

        /// <summary>
        /// Frm_load runs before the page is returned; gUsuario must be set for the supervisor flag.
        /// </summary>
        private static Page GetPage_Aperturas()
        {
            AperturaPuertas acceso = new AperturaPuertas(new AperturaPuertasVM
            {
                IsSuperVisor = AppBase.gUsuario.IsSupervisor
            });
            acceso.Frm_load();

            return acceso;
        }

        private static async Task<Page> GetPage_MSEI()
        {
            var model = new MSEIVM
            {
                FechaIni = DateTime.Now.Date,
                FechaFin = DateTime.Now.Date,
                Trabajadores = null
            };

            if (AppBase.gUsuario != null)
            {
                model.IsSuperVisor = AppBase.gUsuario.IsSupervisor;
                if (model.IsSuperVisor)
                    model.Trabajadores = await GetTrabajadoresOfCurrentSup();
            }

            return new MSEIPage(model);
        }

        /// <summary>
        /// In both option lists the key "T" stands for all. The evacuation groups come from the
        /// service, and the program choice is then read from AdvConfig.
        /// </summary>
        private static async Task<Page> GetPage_EmergenciaList()
        {
            var model = new MarcajesEmergVM
            {
                Programas = new List<KeyValuePair<string, string>> {
                    new KeyValuePair<string, string>("P","Advanced Press"),
                    new KeyValuePair<string, string>("A","Advanced Access"),
                    new KeyValuePair<string, string>("V","Advanced Visit"),
                    new KeyValuePair<string, string>("T",Forms.Resx.AppResources.Todos)
                }
                ,
                Tipos = new List<KeyValuePair<string, string>> {
                    new KeyValuePair<string, string>("T", Forms.Resx.AppResources.Todos),
                    new KeyValuePair<string, string>("M", Forms.Resx.AppResources.Marcados),
                    new KeyValuePair<string, string>("N", Forms.Resx.AppResources.NoMarcados) }
            };

            //Descarga datos necesarios
            try
            {
                var ws = AppUtilities.GetConnectedWS();
                model.GruposEvacuacion = await ws.GetGruposEvacuacion();
                ws.DesConectar(); //Importante para el siguiente WS!!!
            }
            catch (UtilitiesLayer.Lordanix.UtilitiesMobile.WS.NotLoggedException) //No nos hemos logado o se ha perdido la sesión
            {
                AppUtilities.GoToLogin(true);
            }
            catch (Exception ex)
            {
                await AppUtilities.AddLog(ex);
            }

            // A null result becomes an empty list, so the "all" entry with key -1 can always go
            // first. For example, [(3,"X")] becomes [(-1,all),(3,"X")], and a failed download
            // gives just [(-1,all)].
            if (model.GruposEvacuacion == null)
                model.GruposEvacuacion = new List<KeyValuePair<int, string>>();

            model.GruposEvacuacion.Insert(0, new KeyValuePair<int, string>(-1, Forms.Resx.AppResources.Todos));

            //Configura el programa seleccionado (siempre debe ser despues de descargar los datos):
            string vPro = AdvConfig.EMER_Aplicacion;
            // Blank or unknown values fall back to "A", so "Z" becomes "A". First() below
            // therefore always finds a match, since vPro is now one of the four keys in Programas.
            if (String.IsNullOrWhiteSpace(vPro))
                vPro = "A";
            if (!new[] { "A", "V", "T", "P" }.Contains(vPro))
                vPro = "A";
            model.ProgramaSelected = model.Programas.Where(x => x.Key == vPro).First();
            // The type filter starts on "T", the all entry.
            model.TipoSelected = model.Tipos.Where(x => x.Key == "T").First();

            model.PanelBotonFiltroVisible = false;
            model.PanelFiltroVisible = true;

            Page p = new MarcajesEmergenciaPage(model);
            // Runs on every Disappearing of the page, including when another page is pushed over
            // it. Save_marcados is called only while AppBase.ModoEvacuacionOnline is false.
            p.Disappearing += (sender2, e2) =>
             {
                 if (!AppBase.ModoEvacuacionOnline)
                 {
                     model.Save_marcados();
                 }
             };

            return p;
        }

        private static Page GetPage_VigMarcajes()
        {
            // frm_load is called on the new page before it is returned.
            frmVigilance pag = new frmVigilance();
            pag.frm_load();
            return pag;
        }

        /// <summary>
        /// Shown as a popup on the caller's navigation, so Back returns to the page that asked for
        /// it.
        /// </summary>
        public static async Task OpenForm_ChangePWD(INavigation nav)
        {
            FrmPWD pag = new FrmPWD();
            await ShowPagePopUp(nav, pag);
        }

        /// <summary>
        /// The constructor argument false, a supervisor flag forced to false and a hidden worker
        /// filter distinguish this from the review variant below. FechaIni keeps the time of day,
        /// unlike the date-only defaults elsewhere.
        /// </summary>
        private static Page GetPage_Solicitudes()
        {
            SolicitudesVM vM = new SolicitudesVM(false)
            {
                IsSuperVisor = false,
                FechaIni = DateTime.Now,
                FiltroTrabVisible = false
            };

            SolicitudesPage pPage = new SolicitudesPage(vM);
            pPage.Frm_load(vM.IsSuperVisor);
            return pPage;
        }

        /// <summary>
        /// The review variant passes true, takes the supervisor flag from the user and shows the
        /// worker filter; Frm_load gets the same flag.
        /// </summary>
        private static Page GetPage_SolicitudesRevision()
        {
            SolicitudesVM vM = new SolicitudesVM(true)
            {
                IsSuperVisor = AppBase.gUsuario.IsSupervisor,
                FechaIni = DateTime.Now,
                FiltroTrabVisible = true
            };

            SolicitudesPage pPage = new SolicitudesPage(vM);
            pPage.Frm_load(vM.IsSuperVisor);
            return pPage;
        }

        /// <summary>
        /// Pushed directly without animation instead of through ShowPagePopUp, so there is no
        /// toolbar fill, no Android delay and no menu close. vMSol links the new page to the
        /// calling list's view model, and the reasons are loaded before the page is built.
        /// </summary>
        public static async Task OpenSolicitudes_nueva(INavigation nav, SolicitudesVM vM)
        {
            var model = new Solicitudes_nuevaVM()
            {
                IsSuperVisor = AppBase.gUsuario.IsSupervisor
            };
            model.vMSol = vM;
            await model.GetMotius();

            Solicitudes_nueva p = new Solicitudes_nueva(model);

            await nav.PushAsync(p, false);
        }

        /// <summary>
        /// The view model's supervisor flag comes from the user, while Frm_load gets
        /// modo_supervisor from the caller, so the two can differ.
        /// </summary>
        public static async Task OpenSolicitudes_respuestas(INavigation nav, Solicitud solicitud, bool modo_supervisor)
        {
            //2021-03-12: Create the view model in here:
            Solicitudes_info p = new Solicitudes_info(new Solicitudes_infoVM
            {
                IsSuperVisor = AppBase.gUsuario.IsSupervisor,
            });
            p.Frm_load(solicitud, modo_supervisor);

            await ShowPagePopUp(nav, p);
        }

        /// <summary>
        /// Notes for the user's own view: the supervisor flag is forced to false both in the view
        /// model and in Frm_load.
        /// </summary>
        public static Page GetPage_Notas()
        {
            //2021-03-12: Create the view model in here:
            NotasPage p = new NotasPage(new NotasVM
            {
                IsSuperVisor = false,
            });
            p.Frm_load(false);
            return p;
        }

        /// <summary>
        /// Same page as GetPage_Notas, but the user's supervisor flag goes to both the view model
        /// and Frm_load.
        /// </summary>
        public static Page GetPage_NotasSup()
        {
            //2021-03-12: Create the view model in here:
            NotasPage p = new NotasPage(new NotasVM
            {
                IsSuperVisor = AppBase.gUsuario.IsSupervisor,
            });
            p.Frm_load(AppBase.gUsuario.IsSupervisor);
            return p;
        }



        #endregion

        #region Control Proyectos/Tareas


        /// <summary>
        /// Same setup as GetPage_TareasList, but ends on the project list page.
        /// </summary>
        public static async Task<Page> GetPage_GestionTareas()
        {
            MarcajesProjectListVM vM = new MarcajesProjectListVM()
            {
                FechaIni = DateTime.Now.Date,
                FechaFin = DateTime.Now.Date,
                Trabajadores = null
            };


            if (AppBase.gUsuario != null)
            {
                vM.IsSuperVisor = AppBase.gUsuario.IsSupervisor;
                if (vM.IsSuperVisor)
                    vM.Trabajadores = await GetTrabajadoresOfCurrentSup();
            }

            return new ProjectListPage(vM); 
        }

        /// <summary>
        /// Opens the task entry page (used to be for project management)
        /// </summary>
        /// <returns>The form.</returns>
        public static async Task<Page> GetPage_EntradaTareas()
        {
            // Without the "$PROJECT$" module the model starts in demo mode. A non-demo load that
            // leaves iniList null is retried once in demo mode. Field 1 must be in iniList,
            // because its values are read outside any try.
            EntradaTareasVM vM = new EntradaTareasVM();

            vM.isDemo = !AppBase.Modulos.Contains("$PROJECT$");

            await vM.GetDatosIni();
            if (!vM.isDemo && vM.iniList == null)
            {
                vM.isDemo = true;
                await vM.GetDatosIni();
            }

            int ind = 1;
            Project_Ini ini = vM.iniList.FirstOrDefault(x => x.Numero == ind);
            ObservableCollection<Project_Field> L = new ObservableCollection<Project_Field>();
            vM.fieldList.Where(x => x.Campo == ind).ToList().ForEach(x => L.Add(x));
            vM.SetDatosCampo(ind, true, ini.Descripcion, ini.Mantenimiento, ini.NumDigitos, L);

            // Stops once ini is null, which happens when no later field sets Mantenimiento.
            while (ini != null && !ini.Mantenimiento)
            {
                // Enables consecutive fields until one has Mantenimiento set; that field is
                // enabled too. For example, with Mantenimiento false, false, true for fields 1 to
                // 3, the loop ends with ind 3.
                ind++;
                try
                {
                    ini = vM.iniList.FirstOrDefault(x => x.Numero == ind);
                    L = new ObservableCollection<Project_Field>();
                    vM.fieldList.Where(x => x.Campo == ind).ToList().ForEach(x => L.Add(x));
                    vM.SetDatosCampo(ind, true, ini.Descripcion, ini.Mantenimiento, ini.NumDigitos, L);
                }
                catch { }
            }

            //Clear remaining type lines for fields
            for (int i = ind + 1; i <= 10; i++)
            {
                // Continuing that example, fields 4 to 10 are set as not visible with an empty
                // description, passing the last found field's Mantenimiento; 10 is the highest
                // field number handled.
                try
                {
                    vM.SetDatosCampo(i, false, "", ini.Mantenimiento, 0);
                }
                catch { }
            }


            return new EntradaTareasPage(vM);
        }

        

        #endregion

        #region Notas

        /// <summary>
        /// Same pattern as OpenSolicitudes_respuestas: the supervisor flag comes from the user and
        /// the mode from the caller, and the page is shown as a popup.
        /// </summary>
        public static async Task OpenNotas_Respuestas(INavigation nav, Solicitud nota, bool modo_supervisor)
        {
            Notas_info p = new Notas_info(new Notas_infoVM
            {
                IsSuperVisor = AppBase.gUsuario.IsSupervisor,
            });
            p.Frm_load(nota, modo_supervisor);

            await ShowPagePopUp(nav, p);
        }

        /// <summary>
        /// Shown only when Frm_load returns true; otherwise nothing is pushed.
        /// </summary>
        public static async Task OpenNotas_Nueva(INavigation nav)
        {
            NotasSup_nuevaVM vM = new NotasSup_nuevaVM
            {
                IsSuperVisor = AppBase.gUsuario.IsSupervisor
            };

            NotasSup_nueva p = new NotasSup_nueva(vM);

            if (await p.Frm_load())
                await ShowPagePopUp(nav, p);
        }

        #endregion

        #region Registro Huellas

        private static Page GetPage_RegistroHuellas()
        {
            return new frmMediosAcceso();
        }
        #endregion

        #region Reservas

        /// <summary>
        /// The booking, new-booking and transit builders all force demo mode and await their data
        /// load before creating the page.
        /// </summary>
        public static async Task<Page> GetPage_ReservasGroups()
        {
            var model = new ReservasGruposVM
            {
                isDemo = true
            };
            await model.GetDatosIni();

            return new ReservasSelectGroup(model);
        }

        public static async Task<Page> GetPage_ReservasMain()
        {
            var model = new ReservasVM
            {
                isDemo = true
            };
            await model.GetDatosIni();

            return new ReservasListPage(model);
        }

        /// <summary>
        /// Data is loaded before the page is pushed as a popup on the caller's navigation.
        /// </summary>
        public static async Task OpenForm_NuevaReserva(INavigation nav)
        {
            var model = new NuevaReservaVM
            {
                isDemo = true
            };
            await model.GetDatos();

            NuevaReservaPage pag = new NuevaReservaPage(model);
            await ShowPagePopUp(nav, pag);
        }
        #endregion

        #region Tránsito

        public static async Task<Page> GetPage_TransitoMain()
        {
            var model = new TransitoVM()
            {
                IsDemo = true
            };
            await model.GetDatosIni();

            return new TransitoListPage(model);
        }
        #endregion

        #region Gestion de Marcajes (Agenda)

        /// <summary>
        /// Edit mode needs both SoloEditar and a clocking. It takes the date and time of day from
        /// m.FHLocal and m's movement, and leaves FechaFin unset. Otherwise the add defaults are
        /// used, and a non-null m is still stored and used below to preselect its incident.
        /// </summary>
        public static async Task<Page> GetPage_Marcajesedit(bool SoloEditar, Marcaje m = null)
        {
            IntroMarcajesVM model;
            if (SoloEditar && m != null)
            {
                model = new IntroMarcajesVM
                {
                    FechaIni = m.FHLocal,
                    HoraIni = m.FHLocal.TimeOfDay,
                    tipoMov = m.TipoMov,
                    tipo_marcaje = "PRE",
                    IncidenciaVisible = true,
                    TextoButtonEnviar = Forms.Resx.AppResources.btnOK,
                    Title = Forms.Resx.AppResources.TIT_MarcajeEdit,
                    MarcajeSoloEdit = SoloEditar,
                    MarcajeToEdit = m
                };
            }
            else
            {
                model = new IntroMarcajesVM
                {
                    FechaIni = DateTime.Now.Date,
                    FechaFin = DateTime.Now.Date,
                    tipoMov = "E",
                    tipo_marcaje = "PRE",
                    IncidenciaVisible = true,
                    TextoButtonEnviar = Forms.Resx.AppResources.btnOK,
                    Title = Forms.Resx.AppResources.TIT_MarcajeAdd,
                    MarcajeSoloEdit = SoloEditar,
                    MarcajeToEdit = m
                };
            }


            //Añadimos la lista de incidencias
            try
            {
                var ws = AppUtilities.GetConnectedWS();
                int _empresa = 0;

                if (AppBase.gUsuario != null)
                    _empresa = AppBase.gUsuario.Empresa;

                model.Incidencias = new System.Collections.ObjectModel.ObservableCollection<Incidencia>();
                // Each incident whose id equals m.IncidenciaId becomes the selection, so the last
                // match wins; with no match the selection is left untouched.
                foreach (var item in await ws.GetIncidencias(_empresa, true))
                {
                    model.Incidencias.Add(item);
                    if (m != null)
                        if (item.Incidencia == m.IncidenciaId)
                            model.IncidenciaSelected = item;
                }
            }
        
            catch (UtilitiesLayer.Lordanix.UtilitiesMobile.WS.NotLoggedException ex) //No nos hemos logado o se ha perdido la sesión
            {
                AppUtilities.GoToLogin(true);
            }
            catch (Exception ex)
            {
                await AppUtilities.AddLog(ex);
            }

            // Reached only when an exception happened before the collection was created; an empty
            // service list leaves it empty.
            if (model.Incidencias == null)
            {
                model.Incidencias = new System.Collections.ObjectModel.ObservableCollection<Incidencia>
                {
                    new Incidencia
                    {
                        Incidencia = 0,
                        Nombre = "Sin Incidencia",
                    }
                };
            }

            return new frmMarcajeEditAdd(model);
        }



        /// <summary>
        /// No await, so it finishes synchronously.
        /// </summary>
        public static async Task<Page> GetPage_AgendaMes()
        {
            return new frmAgendaMonthView();
        }
        #endregion

        /// <summary>
        /// The returned list always starts with the all entry (worker "-1"), then the current user
        /// in parentheses when missing from the service list, then the service workers. For
        /// example, service [A,B] without the user gives [all,(user),A,B].
        /// AppBase.LastListOfTrabajadores is updated only when the download succeeds.
        /// </summary>
        private static async Task<List<Trabajador>> GetTrabajadoresOfCurrentSup()
        {
            List<Trabajador> L = new List<Trabajador>();
            List<Trabajador> LTraba = new List<Trabajador>();

            L.Add(new Trabajador()
            {
                Empresa = 0,
                Trabajador = "-1",
                TrabajadorName = "<< Todos >>"
            });

            try
            {
                var ws = AppUtilities.GetConnectedWS();
                LTraba = await ws.GetTrabajadoresOfSup();
                ws.DesConectar();

                // The user counts as present only when both the company and the worker string
                // match the same entry.
                if (LTraba.Where(x => x.Empresa == AppBase.gUsuario.Empresa && x.Trabajador.Equals(AppBase.gUsuario.Trabajador)).FirstOrDefault() == null)
                {
                    try
                    {
                        L.Add(new Trabajador()
                        {
                            Empresa = AppBase.gUsuario.Empresa,
                            Trabajador = AppBase.gUsuario.Trabajador,
                            TrabajadorName = "( " + AppBase.gUsuario.Nombre + " )"
                        });
                    }
                    catch (Exception ex)
                    {
                        await AppUtilities.Mensajes_ErrorAsync("No se pudo agregar el usuario actual: " + ex.Message, "Error");
                    }
                }

                foreach (var item in LTraba)
                    L.Add(item);

                AppBase.LastListOfTrabajadores = L;
            }
            catch (Exception ex)
            {
                AppUtilities.AddLog(ex);
            }

            return L;
        }

        /// <summary>
        /// Turns a view model's worker selection into a company and worker pair. Non-supervisors
        /// and an empty selection give the user's own pair. The "-1" all entry gives company -1
        /// with the user id as text. Selection (2,"0045") gives 2 and "0045".
        /// </summary>
        public static void GetCurrentTrabSelected(BaseViewModelSup vm, ref int xEmp, ref string xTrab)
        {
            try
            {
                if (vm.IsSuperVisor)
                {
                    if (vm.TrabajadorSelected == null)
                    {
                        xEmp = AppBase.gUsuario.Empresa;
                        xTrab = AppBase.gUsuario.Trabajador;
                    }
                    else
                    {
                        if (vm.TrabajadorSelected.Trabajador == "-1")
                        {
                            xEmp = -1;
                            xTrab = AppBase.gUsuario.UserId.ToString();
                        }
                        else
                        {
                            xEmp = vm.TrabajadorSelected.Empresa;
                            xTrab = vm.TrabajadorSelected.Trabajador;
                        }
                    }
                }
                else
                {
                    xEmp = AppBase.gUsuario.Empresa;
                    xTrab = AppBase.gUsuario.Trabajador;
                }
            }
            catch(Exception ex)
            {
                // Any exception, for example when no user is logged in, gives company -1 and an
                // empty worker.
                xEmp = -1;
                xTrab = string.Empty;
            }
        }
    }
}
