/*
 * Shows occupancy data for every zone and lets the user change a zone's maximum or current
 * occupancy. GetAforoAll reloads AforoItems from the connected service and flags each item with
 * the user's supervisor status. ChangeAforoMax and ChangeAforoAct share one flow. Each asks for a
 * value in a required input box and parses it as an integer. The value is sent for the given zone
 * with the logged-in user's company and worker code, and the outcome is reported. The two methods
 * differ only in the value type sent.
 */
using ObleVex.Code;
using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures;
using System;
using System.Collections.ObjectModel;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace ObleVex.ViewModels
{
    public class AforoPageVM : BaseViewModelSup
    {
        ObservableCollection<Aforo> _aforo;
        public ObservableCollection<Aforo> AforoItems
        {
            get { return _aforo; }
            set { _aforo = value; OnPropertyChanged("AforoItems"); }
        }

        public AforoPageVM() : base()
        {
            Title = AppResources.TIT_Aforo;
        }

        /// <summary>
        /// Only a Yes answer continues; cancelling does nothing and shows no message. The reply
        /// follows SetAforoValue: true shows OperacionOK, false shows OperacionNOOk.
        /// </summary>
        public async Task ChangeAforoMax(int ZonaId)
        {
            DialogResultClass res = await AppPopups.InputBox_stringSiNo(string.Format(AppResources.AforoIntroduceValor, AppResources.AforoMax, AppResources.btnOK), AppResources.btnOK, "Cancelar", "El campo es obligatorio.", AppResources.AforoMax, "", true);
            if (res.Resultado == DialogResult.Yes)
            {
                // A blank, non-numeric or out-of-range entry is reported as no change and nothing
                // is sent.
                if (!int.TryParse(res.Texto, out int xVal))
                {
                    AppUtilities.Mensajes_Info("No se ha realizado el cambio.", "Info");
                }
                else
                {
                    bool isOk = await AppUtilities.GetConnectedWS().SetAforoValue(AppBase.gUsuario.Empresa, AppBase.gUsuario.Trabajador, ZonaId, IxtaTec.AforoValueTypes.AforoMax, xVal);

                    if (isOk)
                    {
                        AppUtilities.Mensajes_Info(AppResources.OperacionOK, "Info");
                    }
                    else
                    {
                        AppUtilities.Mensajes_Info(AppResources.OperacionNOOk, "Info");
                    }
                }
            }
        }
        /// <summary>
        /// Same flow as ChangeAforoMax, but the parsed value is sent as AforoActual instead of
        /// AforoMax.
        /// </summary>
        public async Task ChangeAforoAct(int ZonaId)
        {
            DialogResultClass res = await AppPopups.InputBox_stringSiNo(string.Format(AppResources.AforoIntroduceValor, AppResources.AforoActual, AppResources.btnOK), AppResources.btnOK, "Cancelar", "El campo es obligatorio.", AppResources.AforoActual, "", true);
            if (res.Resultado == DialogResult.Yes)
            {
                if (!int.TryParse(res.Texto, out int xVal))
                {
                    AppUtilities.Mensajes_Info("No se ha realizado el cambio.", "Info");
                }
                else
                {
                    bool isOk = await AppUtilities.GetConnectedWS().SetAforoValue(AppBase.gUsuario.Empresa, AppBase.gUsuario.Trabajador, ZonaId, IxtaTec.AforoValueTypes.AforoActual, xVal);

                    if (isOk)
                    {
                        AppUtilities.Mensajes_Info(AppResources.OperacionOK, "Info");
                    }
                    else
                    {
                        AppUtilities.Mensajes_Info(AppResources.OperacionNOOk, "Info");
                    }
                }
            }
        }

        /// <summary>
        /// AforoItems is replaced with a fresh empty collection before loading, so a failed or
        /// empty load leaves the page empty. Always returns true; errors are logged and shown
        /// instead of thrown.
        /// </summary>
        public async Task<bool> GetAforoAll()
        {
            // limpiar los items de la tabla
            AforoItems = new ObservableCollection<Aforo>();

            try
            {
                AppUtilities.Mensajes_LoadingShow(AppResources.LoadingData);

                var lst = await AppUtilities.GetConnectedWS().GetAforoAllZones();

                if (lst == null || lst.Count == 0)
                {
                    await AppUtilities.Mensajes_ErrorAsync(AppResources.NotDataFound, "Error");
                    return true;
                }

                foreach (Aforo itm in lst)
                {
                    // IsAdmin on each item mirrors the logged-in user's supervisor flag, not
                    // anything the service sent.
                    itm.IsAdmin = AppBase.gUsuario.IsSupervisor;
                    AforoItems.Add(itm);
                }
                // Items were added to the already published collection; this extra notification
                // makes bindings re-read the property.
                OnPropertyChanged("AforoItems");
            }
            catch (Exception e)
            {
                AppUtilities.AddLog(e);
                AppUtilities.Mensajes_Error(e.Message, "Error");
            }
            finally
            {
                // Runs on every path, including the early no-data return and after an exception.
                Acr.UserDialogs.UserDialogs.Instance.HideLoading();
            }
            return true;

        }
    }
}
