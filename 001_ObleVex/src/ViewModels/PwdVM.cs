/*
 * Changes the logged-in user's password. The command checks that the two new entries match and are
 * not blank. It then calls ChangePWD with the current user's identity and, on success, shows a
 * confirmation and opens form 100. Validation and service errors appear as message boxes, and the
 * method still returns true.
 */
using ObleVex.Code;
using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Code;
using System;
using System.Windows.Input;
using Xamarin.Forms;

namespace ObleVex.ViewModels
{
    public class PwdVM : BaseViewModel
    {
        
        public string PwdActual { get; set; }
        public string PwdNew { get; set; }
        public string PwdNew2 { get; set; }

        

        public PwdVM()
        {
            Title = AppResources.TIT_PasswordChange;
            ChangePwdCommand = new Command(async () => await BtnChangePWD_Clicked());
        }

       

        public ICommand ChangePwdCommand { get; }
        public ICommand CancelCommand { get; }

        private async System.Threading.Tasks.Task<bool> BtnChangePWD_Clicked()
        {
            string PWD_Actual = this.PwdActual;
            string pwd_new = this.PwdNew;
            string pwd_new2 = this.PwdNew2;
            // The match is checked first, so two null or two equal blank entries pass it and are
            // stopped by the blank check.
            if (!string.Equals(pwd_new, pwd_new2))
                AppUtilities.Mensajes_Error(AppResources.PasswordNoCoincide, "Error");
            else if (string.IsNullOrWhiteSpace(pwd_new))
                AppUtilities.Mensajes_Error(AppResources.EscribaPassword, "Error");
            else
            {
                var ws = AppUtilities.GetConnectedWS();
                try
                {
                    // Example: Empresa 2 and not a supervisor gives true; Empresa -1 gives false
                    // unless AppType is 11, which forces true.
                    bool IsTrab = (AppBase.gUsuario.Empresa >= 0 && !AppBase.gUsuario.IsSupervisor) || AppBase.AppType == 11;
                    int? EmpresaId = null;
                    // Example: Empresa -1 is still passed as -1, while -2 passes null.
                    if (AppBase.gUsuario.Empresa >= -1)
                        EmpresaId = AppBase.gUsuario.Empresa;

                    // The verification code argument is empty here, because this path supplies the
                    // current password instead.
                    await ws.ChangePWD(IsTrab, PWD_Actual, pwd_new, AppBase.gUsuario.UserId, EmpresaId,  AppBase.gUsuario.Trabajador,AppBase.gUsuario.EssentialsId, "");
                    AppUtilities.Mensajes_Info(AppResources.PasswordChangedOK, "Info");
                    Code.Principal_controllers.OpenFormInMainFromId(100, "");
                }
                catch (Exception ex)
                {
                    AppUtilities.Mensajes_Error(ex.Message, "Aceptar");
                }
            }
            return true;
        }



        /// <summary>
        /// Returns to form 100 without calling the service.
        /// </summary>
        void BtnCancel_Clicked(object sender, EventArgs e)
        {
            Code.Principal_controllers.OpenFormInMainFromId(100, "");
        }
    }

}
