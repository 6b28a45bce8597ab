/*
 * Gates entry with a second verification code. Both constructors bind a pwdRecoveryVM, and the
 * second also seeds its user name. Once eight or more characters are typed, the view model checks
 * the code. On success, a flag is set and a main page is built, stored and pushed modally; Cancel
 * routes to logout.
 */
using ObleVex.ViewModels;
using ObleVex.UtilitiesLayer.Code;
using Xamarin.Forms;
namespace ObleVex.Views.General
{
    public partial class frmDobleFactor : ContentPage
    {
        readonly pwdRecoveryVM viewModel;
        public frmDobleFactor()
        {
            InitializeComponent();
            viewModel = new pwdRecoveryVM();
            BindingContext = viewModel;
        }
        public frmDobleFactor(string usuario)
        {
            InitializeComponent();
            viewModel = new pwdRecoveryVM();
            // The user name is set before binding, so the bound view model already has it.
            viewModel.Usuario = usuario;
            BindingContext = viewModel;
        }

        private void BtnCancel_Clicked(object sender, System.EventArgs e)
        {
            Code.Principal_controllers.OpenFormInMainFromId(Code.Principal_controllers.LOGOUT, "");
        }

        private async void txtCodigo_TextChanged(object sender, TextChangedEventArgs e)
        {
            // This runs on every edit once the length reaches 8, so each further keystroke repeats
            // the check.
            if (txtCodigo.Text.Length >= 8)
            {
                bool validado = await viewModel.Check_Code();
                if (validado)
                {
                    AppBase.DobleFactorPassed = true;
                    MainPage mainPage = new MainPage();
                    PrincipalPage principalPage = new PrincipalPage { Title = "Contoso Mobile" };
                    mainPage.Detail = new NavigationPage(principalPage);
                    // The toolbar is filled before the page is stored and shown.
                    Code.AppUtilities.FillToolbar(principalPage);
                    Code.Principal_controllers.PaginaMain = mainPage;
                    await Navigation.PushModalAsync(mainPage);
                }
            }
            else
            {
                // Under eight characters the text turns maroon.
                txtCodigo.TextColor = Color.Maroon;
            }
        }
    }
}
