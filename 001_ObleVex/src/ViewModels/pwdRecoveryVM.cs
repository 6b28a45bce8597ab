/*
 * Runs password recovery in steps. BtnSentToUser_Clicked asks the service to send a code to
 * Usuario and switches the panels to code entry. Check_Code verifies CodigoVerif and records in
 * IsTrab whether the service answered 1. BtnChangePWD_Clicked then sets the new password with the
 * code and a fixed placeholder identity, and opens the logout form. The panel flags change through
 * SetProperty, so bindings update.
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
    public class pwdRecoveryVM : BaseViewModel
    {
        /// <summary>
        /// Panel flags; after a successful send, only the code panel is true.
        /// </summary>
        private bool _ispanel_uservis;
        private bool _ispanel_pwdchgvis;
        private bool _ispanel_codevis;

        public string Usuario { get; set; }
        public string CodigoVerif { get; set; }
        public string PwdNew { get; set; }
        public string PwdNew2 { get; set; }

        public bool IsPanelUserVisible
        {
            get { return _ispanel_uservis; }
            set { SetProperty(ref _ispanel_uservis, value); }
        }

        public bool IsPanelPwdChangeVisible
        {
            get { return _ispanel_pwdchgvis; }
            set { SetProperty(ref _ispanel_pwdchgvis, value); }
        }

        public bool IsPanelCodeVisible
        {
            get { return _ispanel_codevis; }
            set { SetProperty(ref _ispanel_codevis, value); }
        }

        public pwdRecoveryVM()
        {
            Title = AppResources.TIT_PasswordRecovery;
            ChangePwdCommand = new Command(async () => await BtnChangePWD_Clicked());
            ChangeSendToUser = new Command(async () => await BtnSentToUser_Clicked());
            _ispanel_uservis = false;
            _ispanel_pwdchgvis = false;
            // Starts on the code panel, as the two-factor page needs; the recovery page shows the
            // user panel first.
            _ispanel_codevis = true;
        }

        private async System.Threading.Tasks.Task BtnSentToUser_Clicked()
        {
            try
            {
                // When the service returns false, the panels stay as they were and only the
                // not-sent message appears.
                if (await AppUtilities.GetConnectedWS().Recovery_SendToUser(Usuario))
                {
                    await AppUtilities.Mensajes_InfoAsync(string.Format(AppResources.PWD_MessageSent, Usuario), "Info");
                    IsPanelUserVisible = false;
                    IsPanelCodeVisible = true;
                    IsPanelPwdChangeVisible = false;
                }
                else
                {
                    await AppUtilities.Mensajes_InfoAsync(string.Format(AppResources.PWD_MessageNotSent, Usuario), "Info");
                }
            }
            catch (Exception ex)
            {
                // The exception text is appended after ". " to the same not-sent message.
                await AppUtilities.Mensajes_InfoAsync(string.Format(AppResources.PWD_MessageNotSent, Usuario) + ". " + ex.Message, "Info");
            }
        }

        //
        // NUEVO MÉTODO PARA COMPROBAR EL CÓDIGO RECIBIDO POR CORREO.
        //
        private bool? IsTrab;

        /// <summary>
        /// Returns true whenever the service call completes, whatever code it answers; only an
        /// exception returns false.
        /// </summary>
        public async System.Threading.Tasks.Task<bool> Check_Code()
        {
            try

            {
                int response = await AppUtilities.GetConnectedWS().Recovery_CheckCode(CodigoVerif);
                // Example: a response of 1 gives true, and 0, 2 or any other value gives false.
                IsTrab = response == 1 ? true : false; //Para saber si es trabajador o usuario el que está realizando la comprobación y realizar así después el cambio.
                
            return true;
               
            }
            catch (Exception ex)
            {
                // The message uses the not-sent template with Usuario, even at this code-checking
                // step.
                await AppUtilities.Mensajes_InfoAsync(string.Format(AppResources.PWD_MessageNotSent, Usuario) + ". " + ex.Message, "Info");
                // Null here makes the later password change fall back to treating the account as
                // not a trabajador.
                IsTrab = null;

                return false;
            }
        }


        public ICommand ChangeSendToUser { get; }
        public ICommand ChangePwdCommand { get; }
      


        /// <summary>
        /// Checks the two new passwords, then shows the success message only after the change
        /// was sent.
        /// </summary>
        private async System.Threading.Tasks.Task<bool> BtnChangePWD_Clicked()
        {

            // A fixed text replaces the current password, which the user does not know during
            // recovery; the code is sent as the last argument instead.
            string PWD_Actual = "NotMakeAutoCheck";
            string pwd_new = this.PwdNew;
            string pwd_new2 = this.PwdNew2;
            if (!string.Equals(pwd_new, pwd_new2))
                AppUtilities.Mensajes_Error(AppResources.PasswordNoCoincide, "Error");
            else if (string.IsNullOrWhiteSpace(pwd_new))
                AppUtilities.Mensajes_Error(AppResources.EscribaPassword, "Error");
            else
            {
                var ws = AppUtilities.GetConnectedWS();
                try
                {
                        // If Check_Code never ran or failed, IsTrab is null and is treated as
                        // false.
                        if(IsTrab == null)
                        {
                             IsTrab = false;
                        }
                        // The user id and empresa are -1, the trabajador is "Recovery", and
                        // CodigoVerif is passed as the code.
                        await ws.ChangePWD((bool)IsTrab, PWD_Actual, pwd_new, -1, -1, "Recovery", "", CodigoVerif);
                    AppUtilities.Mensajes_Info(AppResources.PasswordChangedOK, "Info");
                    // After a successful change, the app goes to the logout form instead of form
                    // 100.
                    Code.Principal_controllers.OpenFormInMainFromId(Code.Principal_controllers.LOGOUT, "");
                }
                catch (Exception ex)
                {
                    AppUtilities.Mensajes_Error(ex.Message, "Error");
                }
            }
            return true;
        }


        /// <summary>
        /// Leaves recovery through the same logout form that a successful change uses.
        /// </summary>
        private void BtnCancel_Clicked(object sender, EventArgs e)
        {
            Code.Principal_controllers.OpenFormInMainFromId(Code.Principal_controllers.LOGOUT, "");
        }
    }

}
