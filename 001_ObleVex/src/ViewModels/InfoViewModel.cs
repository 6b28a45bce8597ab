/*
 * Loads the signed-in worker's record and agenda summary from the web service and exposes the
 * agenda values as read-only string properties for binding. GetDatos first replaces Trabajador and
 * Agenda_Info with placeholder objects. When a user is logged in, it fetches the pair
 * synchronously and overwrites them. Every label getter reads Agenda_Info at the moment it is
 * called, so it reflects whichever object is current. Neither GetDatos nor the property setters in
 * this class raise change notifications.
 */
using ObleVex.Code;
using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures;
using System;

namespace ObleVex.ViewModels
{
    public class InfoViewModel : BaseViewModel
    {
        #region Propiedades
        /// <summary>
        /// Replaced on every GetDatos call, first by a placeholder and then by the object the
        /// service returns.
        /// </summary>
        public Trabajador Trabajador { get; set; }
        /// <summary>
        /// Backing object for every label getter below; if it is set to null through this setter,
        /// each getter throws NullReferenceException.
        /// </summary>
        public AgendaInfo Agenda_Info { get; set; }

        #region Label AgendaInfo1
        /// <summary>
        /// The resource template receives the agenda value as argument {0}; a template that refers
        /// to {1} or higher makes string.Format throw FormatException.
        /// </summary>
        public string lbl00_LimitDiasVac
        {
            get
            {
                return string.Format(AppResources.Info_LimitVacaciones, Agenda_Info.lbl00_LimitDiasVac);
            }
        }
        public string lbl00_LimitDiasDis
        {
            get
            {
                return string.Format(AppResources.Info_LimitDisfrutar, Agenda_Info.lbl00_LimitDiasDis);
            }
        }
        /// <summary>
        /// From here on, each getter passes the agenda value through unchanged, with no formatting
        /// or null handling.
        /// </summary>
        public string lbl01_HorasTeo
        {
            get
            {
                return Agenda_Info.lbl01_HorasTeo;
            }
        }
        public string lbl01_HorasRea
        {
            get
            {
                return Agenda_Info.lbl01_HorasRea;
            }
        }
        public string lbl01_SaldoAct
        {
            get
            {
                return Agenda_Info.lbl01_SaldoAct;
            }
        }
        public string lbl01_FechasAct
        {
            get
            {
                return Agenda_Info.lbl01_FechasAct;
            }
        }
        public string lbl01_HorasAcu
        {
            get
            {
                return Agenda_Info.lbl01_HorasAcu;
            }
        }
        public string lbl01_FechasAcu
        {
            get
            {
                return Agenda_Info.lbl01_FechasAcu;
            }
        }
        public string lbl01_FechaActualizado
        {
            get
            {
                return Agenda_Info.lbl01_FechaActualizado;
            }
        }
        #endregion

        #region Label AgendaInfo2
        public string lbl02_Vac_Act_Act
        {
            get
            {
                return Agenda_Info.lbl02_Vac_Act_Act;
            }
        }
        public string lbl02_Vac_Act_Asig
        {
            get
            {
                return Agenda_Info.lbl02_Vac_Act_Asig;
            }
        }
        public string lbl02_Vac_Act_Resliz
        {
            get
            {
                return Agenda_Info.lbl02_Vac_Act_Resliz;
            }
        }
        public string lbl02_Vac_Act_Pend
        {
            get
            {
                return Agenda_Info.lbl02_Vac_Act_Pend;
            }
        }
        public string lbl02_Vac_Arr_Arr
        {
            get
            {
                return Agenda_Info.lbl02_Vac_Arr_Arr;
            }
        }
        public string lbl02_Vac_Arr_Asig
        {
            get
            {
                return Agenda_Info.lbl02_Vac_Arr_Asig;
            }
        }
        public string lbl02_Vac_Arr_Resliz
        {
            get
            {
                return Agenda_Info.lbl02_Vac_Arr_Resliz;
            }
        }
        public string lbl02_Vac_Arr_Pend
        {
            get
            {
                return Agenda_Info.lbl02_Vac_Arr_Pend;
            }
        }
        #endregion

        #region Label AgendaInfo3
        public string lbl03_Dis_Act_Act
        {
            get
            {
                return Agenda_Info.lbl03_Dis_Act_Act;
            }
        }
        public  string lbl03_Dis_Act_Asig
        {
            get
            {
                return Agenda_Info.lbl03_Dis_Act_Asig;
            }
        }
        public  string lbl03_Dis_Act_Resliz
        {
            get
            {
                return Agenda_Info.lbl03_Dis_Act_Resliz;
            }
        }
        public  string lbl03_Dis_Act_Pend
        {
            get
            {
                return Agenda_Info.lbl03_Dis_Act_Pend;
            }
        }
        public  string lbl03_Dis_Arr_Arr
        {
            get
            {
                return Agenda_Info.lbl03_Dis_Arr_Arr;
            }
        }
        public  string lbl03_Dis_Arr_Asig
        {
            get
            {
                return Agenda_Info.lbl03_Dis_Arr_Asig;
            }
        }
        public  string lbl03_Dis_Arr_Resliz
        {
            get
            {
                return Agenda_Info.lbl03_Dis_Arr_Resliz;
            }
        }
        public  string lbl03_Dis_Arr_Pend
        {
            get
            {
                return Agenda_Info.lbl03_Dis_Arr_Pend;
            }
        }
        #endregion
       

        /// <summary>
        /// Assigned only when a user is logged in; otherwise it keeps whatever value it had before.
        /// </summary>
        public bool trabInfo_visible { get; set; }
        #endregion

        /// <summary>
        /// Starts with empty objects so the label getters do not throw before GetDatos has run.
        /// </summary>
        public InfoViewModel()
        {
            Title = AppResources.TIT_InfoUser;
            Trabajador = new Trabajador();
            Agenda_Info = new AgendaInfo();
        }

        /// <summary>
        /// Runs synchronously and reports failure only through the log; callers cannot tell whether
        /// the placeholder or real data is in place.
        /// </summary>
        public void GetDatos()
        {
            Title = AppResources.TIT_InfoUser;
            try
            {
                // This placeholder, with Empresa 0, Trabajador "0" and the not-found name, is what
                // remains when no user is logged in or when the service call fails before
                // returning.
                Trabajador = new Trabajador() { Empresa = 0, Trabajador = "0", TrabajadorName = "<< Información no encontrada >>" };
                Agenda_Info = new AgendaInfo();

                if (AppBase.gUsuario != null)
                {
                    IxtaTec ws = AppUtilities.GetConnectedWS();
                    // .Result blocks the calling thread until the service replies; a failure
                    // surfaces wrapped in AggregateException and goes to the catch below.
                    var data = ws.GetTrabajadorInfo(AppBase.gUsuario.Empresa, AppBase.gUsuario.Trabajador).Result;
                    ws.DesConectar();
                    Trabajador = data.Key;
                    // A null agenda keeps the empty AgendaInfo, so the label getters still have an
                    // object to read.
                    if (data.Value != null)
                    {
                        Agenda_Info = data.Value;
                    }
                    //trabInfo_visible para gestionar la visibilidad del tab info del modo Jerárquico.
                    trabInfo_visible = (AppBase.ModoIntegrator && AppBase.TrabInfo_Show);
                }
            }
            catch (Exception ex)
            {
                // The exception is logged and swallowed; any assignments made before the failure
                // stay in place.
                AppUtilities.AddLog(ex);
            }
        }
    }

}
