/*
 * Password-recovery page whose controls bind to a recovery view model: the second constructor
 * preloads the user and shows only the user panel, and typing a long-enough code asks the view
 * model to verify it before the new-password panel appears.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using System;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.Runtime.CompilerServices;
using System.Runtime.Versioning;
using Xamarin.Forms.Internals;

namespace ObleVex.Views.General
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class frmPWDRecovery : ContentPage
    {
        /// <summary>
        /// One view model per page, created in either constructor before it becomes the
        /// BindingContext.
        /// </summary>
        readonly ViewModels.pwdRecoveryVM viewModel;

        public frmPWDRecovery()
        {
            InitializeComponent();
            viewModel = new ViewModels.pwdRecoveryVM();
            BindingContext = viewModel;
        }

        public frmPWDRecovery(string usuario)
        {
            InitializeComponent();
            viewModel = new ViewModels.pwdRecoveryVM();
            viewModel.Usuario = usuario;
            // Recovery starts by asking the server to send a code to this user.
            viewModel.IsPanelUserVisible = true;
            viewModel.IsPanelCodeVisible = false;
            BindingContext = viewModel;

        }

        void BtnCancel_Clicked(object sender, EventArgs e)
        {
            // Assumes the page was pushed modally.
            Navigation.PopModalAsync();
        }

        async void txtCodigo_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Runs on every keystroke; from the eighth character onward each edit re-checks the
            // code.
            if (txtCodigo.Text.Length >= 8)
            {
                if (await viewModel.Check_Code())
                {
                    // Green marks a verified code; a failed check leaves the current colour.
                    txtCodigo.TextColor = Color.DarkGreen;
                    viewModel.IsPanelPwdChangeVisible = true;
                    txtPassNew.Focus();
                }
            }
            else
            {
                // Maroon marks a code still shorter than eight characters.
                txtCodigo.TextColor = Color.Maroon;
            }

        }
    }
}
