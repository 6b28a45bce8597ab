/*
 * Builds the side menu from the app's module and button data, translates group titles and button
 * labels, and opens screens in the main page when items or header buttons are tapped. The
 * constructor fills the shared static PrincipalButtonGroup.All, binds the list to it, and routes
 * each selection through Principal_controllers by button Id.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ObleVex.Code;
using Xamarin.Forms.Internals;
using static ObleVex.Code.AppUtilities;
using ObleVex.UtilitiesLayer.Models;

namespace ObleVex.Views
{
    [DesignTimeVisible(false)]
    public partial class MenuPage : ContentPage
    {
        public MenuPage()
        {
            InitializeComponent();
            try
            {
                // If building the groups throws, All becomes an empty list so the loop and binding
                // below still run, and the error text is shown in an alert that is not awaited.
                PrincipalButtonGroup.All = PrincipalButtonGroup.GetButtonsGroups(UtilitiesLayer.Code.AppBase.Modulos, UtilitiesLayer.Code.AppBase.Botones);
            }
            catch (Exception ex)
            {
                PrincipalButtonGroup.All = new List<PrincipalButtonGroup>();
                DisplayAlert("Error", ex.Message, "Ok");
            }
            
            PrincipalButtonGroup.All.ForEach(g =>
            {
                var text = g.GroupName;
                // The lookup key is "TITMENU_" plus the group id, with the current name as
                // fallback; the check below keeps the old name when nothing comes back.
                text = GetString("TITMENU_" + g.GroupId, g.GroupName);
                if (!string.IsNullOrEmpty(text))
                {
                    g.GroupName = text;
                }
                g.GroupShortName = g.GroupName;

                g.ForEach(x =>
                {
                    // Button labels are looked up by Nombre, falling back to the existing Texto.
                    x.Texto = GetString(x.Nombre, x.Texto);
                });
            });


            ListViewMenu.ItemsSource = PrincipalButtonGroup.All;

            ListViewMenu.ItemSelected += (sender, e) =>
            {
                // Clearing SelectedItem below fires ItemSelected again with null, which this
                // return ignores; clearing it lets the same item be tapped again.
                if (e.SelectedItem == null) return;
                Principal_controllers.OpenFormInMainFromId(((PrincipalButton)e.SelectedItem).Id, "");
                ListViewMenu.SelectedItem = null;
            };
        }

        void Button_Clicked(object sender, System.EventArgs e)
        {
            // Closes the menu pane of the main page.
            Principal_controllers.PaginaMain.IsPresented = false;
        }

        void Home_Clicked(object sender, System.EventArgs e)
        {
            Principal_controllers.OpenFormInMainFromId(Principal_controllers.FORM_PRINCIPAL, ""); return;
        }

        void About_Clicked(object sender, System.EventArgs e)
        {
            Principal_controllers.OpenFormInMainFromId(Principal_controllers.FORM_ABOUT, ""); return;
        }

        void Config_Clicked(object sender, System.EventArgs e)
        {
            Principal_controllers.OpenFormInMainFromId(Principal_controllers.FORM_CONFIG, ""); return;
        }

        void Logout_Clicked(object sender, System.EventArgs e)
        {
            // LOGOUT (-1) is passed for log-off, while the fixed screens use positive ids.
            Principal_controllers.OpenFormInMainFromId(Principal_controllers.LOGOUT, ""); return;
        }
    }
}
