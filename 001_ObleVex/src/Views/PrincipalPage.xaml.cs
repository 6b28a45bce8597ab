/*
 * Builds the main menu page. The constructor shows or hides two info frames, a full one and a
 * reduced one, depending on AppBase flags. It then fills the panel with two-column button grids,
 * one grid per group built from AppBase.Modulos and AppBase.Botones. Each button carries an Id
 * that B_Clicked passes to Principal_controllers to open a form. Tapping an info frame swaps which
 * frame is visible and reloads today's data from the web service, and SetInfotrab rewrites the
 * labels from AppBase state. The entry and exit buttons ask for confirmation, send an "E" or "S"
 * Marcaje, then refresh the info.
 */
using System;
using System.Collections.Generic;
using ObleVex.UtilitiesLayer.Models;
using ObleVex.Code;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Structures;
using ObleVex.Forms.Resx;

namespace ObleVex.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PrincipalPage : ContentPage
	{
		public PrincipalPage()
		{
			InitializeComponent();

            try
            {
				// The info frames are filled only when both flags are set. Otherwise, or if
				// filling throws, both frames are hidden.
				if(AppBase.ModoIntegrator && AppBase.CanShowTrabInfoMainPage)
                {
					SetInfotrab();
                }
                else
                {
					Frame_info.IsVisible = false;
					Frame_info_redu.IsVisible = false;
				}
            }
            catch (Exception)
            {
				Frame_info.IsVisible = false;
				Frame_info_redu.IsVisible = false;
			}

			// Buttons go into the XAML panel, which exists only once InitializeComponent has run.
			SetupGrids(panel);

            try
			{
				// A failure here is swallowed, so AppBase.DeviceId keeps its previous value.
				// generar_marcaje_actual later sends that value as TerminalId.
				AppBase.DeviceId = AppUtilities.GetDeviceId();
			}
			catch (Exception)
			{ }
		}

		async void B_Clicked(System.Object sender, System.EventArgs e)
		{
			Button btn = null;

			try
			{
				// If the cast fails, an alert is shown and btn stays null, so no form is opened.
				btn = (Button)sender;
			}
			catch (Exception ex)
			{
				await DisplayAlert("Contoso Labs", "Not a button. " + ex.Message, AppResources.btnOK);
			}

			// Only a button with a non-blank CommandParameter (item.Id from AddButtonGrid) opens a
			// form.
			if (btn != null && btn.CommandParameter != null && btn.CommandParameter.ToString().Trim().Length > 0)
			{
				try
				{
					// The unboxing cast succeeds only when the boxed value is an int; any other
					// type throws and ends in the alert below.
					Principal_controllers.OpenFormInMainFromId((int)btn.CommandParameter, "");
				}
				catch (Exception ex)
				{
					await DisplayAlert("Contoso Labs", "Se produjo un error al iniciar la pantalla. " + ex.Message, AppResources.btnOK);
				}

			}
		}

		/// <summary>
		/// Appends to pn an optional title label, a two-column grid of buttons and an optional
		/// separator. A null or empty list adds nothing at all, not even the separator.
		/// </summary>
		private void AddButtonGrid(StackLayout pn, string titulo, List<PrincipalButton> list, bool AddSeparator)
		{
			int rowIndex = 0;
			int listIndex = 0;
			if (list == null || list.Count == 0)
                return;

			// SetupGrids passes String.Empty, so it never gets a title label from here.
			if (titulo.Trim().Length > 0)
			{
				Label lbl = new Label
                {
					Text = titulo,
					FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Label))
                };
                lbl.HorizontalOptions = LayoutOptions.FillAndExpand;
                lbl.VerticalOptions = LayoutOptions.StartAndExpand;
                lbl.BackgroundColor = Color.White;
                lbl.TextColor = Color.FromRgb(2, 51, 102);
                lbl.HorizontalTextAlignment = TextAlignment.Center;
				pn.Children.Add(lbl);
			}

			Grid g = new Grid();			
            g.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            g.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            // The first row is always 180 high. Rows added later use buttonDefaultHeight, which is
            // 170 on iOS.
            g.RowDefinitions.Add(new RowDefinition { Height = new GridLength(180) });
            g.ColumnSpacing = 2;
            g.RowSpacing = 2;
			double buttonDefaultHeight = 180;
            if (Device.RuntimePlatform == Device.iOS)
				buttonDefaultHeight = 170;

			foreach (var item in list)
			{
				// Items fill columns 0 and 1, and a new row starts when listIndex reaches 2. Five
				// items land at (0,0), (1,0), (0,1), (1,1) and (0,2), giving three rows.
				if (listIndex == 2)
				{
                    rowIndex++;
                    listIndex = 0;
                    g.RowDefinitions.Add(new RowDefinition { Height = new GridLength(buttonDefaultHeight) });
				}

				var b = new ObleVex.Code.AdvCustomButton();
				b.CornerRadius = 15;
                b.ImageSource = item.Imagen;
                b.Scale = 0.9;
                b.TextColor = Color.White;
				b.Text = AppUtilities.GetString(item.Nombre, item.Texto);
				b.BackgroundColor = item.ColorFondo;
                b.FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Button));
                b.FontAttributes = FontAttributes.Bold;
                if (Device.RuntimePlatform == Device.iOS)
                {
                    b.Margin = new Thickness(5, 5, 5, 2);
					// On iOS this grid-wide spacing is reset on every item, always to the same
					// values.
					g.ColumnSpacing = 5;
					g.RowSpacing = 0;
				}
                // The handler and the CommandParameter together are what B_Clicked relies on to
                // open the matching form.
                b.Clicked += B_Clicked;
				b.CommandParameter = item.Id;
				b.ContentLayout = new Button.ButtonContentLayout(Button.ButtonContentLayout.ImagePosition.Top, 0);
				g.Children.Add(b, listIndex, rowIndex);
				listIndex++;
			}

			pn.Children.Add(g);

            if (AddSeparator)
            {
				StackLayout separatorStack = new StackLayout { Orientation = StackOrientation.Vertical, Spacing = 0 };
				// The five 1-high lines have side margins 10, 9, 8, 9 and 10, so the middle lines
				// are slightly wider.
				BoxView separator1 = new BoxView { HeightRequest = 1, HorizontalOptions = LayoutOptions.FillAndExpand, Color = Color.FromHex("7d7d7d"), Margin = new Thickness(10,0)};
				BoxView separator2 = new BoxView { HeightRequest = 1, HorizontalOptions = LayoutOptions.FillAndExpand, Color = Color.FromHex("7d7d7d"), Margin = new Thickness(9, 0) };
				BoxView separator3 = new BoxView { HeightRequest = 1, HorizontalOptions = LayoutOptions.FillAndExpand, Color = Color.FromHex("7d7d7d"), Margin = new Thickness(8, 0) };
				BoxView separator4 = new BoxView { HeightRequest = 1, HorizontalOptions = LayoutOptions.FillAndExpand, Color = Color.FromHex("7d7d7d"), Margin = new Thickness(9, 0) };
				BoxView separator5 = new BoxView { HeightRequest = 1, HorizontalOptions = LayoutOptions.FillAndExpand, Color = Color.FromHex("7d7d7d"), Margin = new Thickness(10, 0) };
				separatorStack.Children.Add(separator1);
				separatorStack.Children.Add(separator2);
				separatorStack.Children.Add(separator3);
				separatorStack.Children.Add(separator4);
				separatorStack.Children.Add(separator5);
				separatorStack.Margin = new Thickness(40, 5);

				pn.Children.Add(separatorStack);
            }
   }

        private void SetupGrids(StackLayout pn)
        {
			
			List<PrincipalButtonGroup> buttons = PrincipalButtonGroup.GetButtonsGroups(AppBase.Modulos, AppBase.Botones);

			// Seteamos los grupos de botones
			for (int i = 0; i < buttons.Count; i++)
			{
				PrincipalButtonGroup item = buttons[i];
				// A separator follows every group except the last, so a single group gets none.
				AddButtonGrid(pn, String.Empty, item, (i < buttons.Count - 1));
			}
			// The end year of the range comes from the device clock each time the page is built.
			pn.Children.Add(new Label { TextColor = Color.FromRgb(2, 51, 102), FontSize = 9, Text = $"Contoso Labs S.L. © 1995 - {DateTime.Now.Year.ToString()}" });
			pn.Children.Add(new Label { TextColor = Color.Gray, FontSize = 9, Text = $"Versión: " + AppUtilities.GetVersion()});
		}

        private async void Frame_info_redu_Tapped(object sender, EventArgs e)
        {
            // Tapping either frame swaps the visible frame, and both handlers then run the same
            // refresh.
            Frame_info.IsVisible = true;
            Frame_info_redu.IsVisible = false;
			await ActualizarDatosInfo();
        }
		private async void Frame_info_Tapped(object sender, EventArgs e)
		{
			Frame_info.IsVisible = false;
			Frame_info_redu.IsVisible = true;
			await ActualizarDatosInfo();
		}

        private async System.Threading.Tasks.Task ActualizarDatosInfo()
        {
			// When the info display is disabled, the inner panels are hidden and no web call is
			// made.
			if (!AppBase.CanShowTrabInfoMainPage)
			{
				panel_info.IsVisible = false;
				panel_info_redu.IsVisible = false;
				return;
			}

			// Marcajes del día
			try
			{
				IxtaTec ws = AppUtilities.GetConnectedWS();
				// The labels are rewritten only when the call returns true; otherwise they keep
				// their previous values.
				var aResult = await ws.Info_GetMarcajesToday(AppBase.gUsuario.Empresa, AppBase.gUsuario.Trabajador);
				ws.DesConectar();
				if (aResult)
				{
					SetInfotrab();
				}
			}
			catch (NotLoggedException)
			{
				// Only a NotLoggedException sends the user to the login page; any other error is
				// just logged.
				AppUtilities.GoToLogin();
			}
			catch (Exception ex)
			{
				await AppUtilities.AddLog(ex);
			}
		}

        private void SetInfotrab()
        {
			if (!AppBase.CanShowTrabInfoMainPage) return;

			string linea01 = string.Empty;
			var nombre = AppBase.gUsuario.Nombre;

			// The greeting depends on the hour: 6 to 12 morning, 13 to 20 afternoon, anything else
			// night. At 13:30, for example, InfoBuenasTardesX is used.
			if (DateTime.Now.Hour >= 6 && DateTime.Now.Hour < 13)
				linea01 = string.Format(AppResources.InfoBuenosDiasX, nombre);
			else if (DateTime.Now.Hour >= 13 && DateTime.Now.Hour < 21)
				linea01 = string.Format(AppResources.InfoBuenasTardesX, nombre);
			else
				linea01 = string.Format(AppResources.InfoBuenasNochesX, nombre);

            lblInfo01_Titulo.Text = linea01;
			lblInfo01_Titulo_redu.Text = linea01;

			lblInfo02_Empresa.Text = AppBase.info_dep_sec;
			// The hours value goes in a separate label with an asterisk, so the format gets an
			// empty argument. The reduced label joins both parts with a space.
			lblInfo03_HorasRealizadas.Text = string.Format(AppResources.InfoHorasRealizadasHoy, string.Empty);
			lblInfo04_Horas.Text = MyUtilities.MinutosToHMS(AppBase.TrabInfo_Minutos) + "*";
			lblInfo03_HorasRealizadas_redu.Text = string.Format("{0} {1}", lblInfo03_HorasRealizadas.Text, lblInfo04_Horas.Text); 
			lblInfo05_Marcajes.Text = AppBase.TrabInfo_Marcajes.ToString();
        }

        async void btnMarcajeEntrada_Clicked(System.Object sender, System.EventArgs e)
        {
			// The entry is sent only if the user says yes, and the info refresh runs only after
			// the send has finished.
			if (await AppUtilities.Mensajes_PreguntaSiNoAsync(String.Format(AppResources.Marc_WantToCreateMarc, AppResources.Entrada)))
			{
				await generar_marcaje_actual("E");
				await ActualizarDatosInfo();
			}
		}

		async void btnMarcajeSalida_Clicked(System.Object sender, System.EventArgs e)
		{
			if (await AppUtilities.Mensajes_PreguntaSiNoAsync(String.Format(AppResources.Marc_WantToCreateMarc, AppResources.Salida)))
			{
				await generar_marcaje_actual("S");
				await ActualizarDatosInfo();
			}
		}

		private async System.Threading.Tasks.Task generar_marcaje_actual(String TipoMov)
		{
			bool b_gps = AppBase.bObligarGPS;
			bool IsEnvioError = false;
			Marcaje oMarc = new Marcaje();

			// Company and worker are filled only when a user is loaded; otherwise they keep the
			// Marcaje defaults.
			if (AppBase.gUsuario != null)
			{
				oMarc.Empresa = AppBase.gUsuario.Empresa;
				oMarc.Trabajador = AppBase.gUsuario.Trabajador;
			}
            oMarc.FHLocal = DateTime.Now;
            oMarc.TipoMov = TipoMov;
			oMarc.TerminalId = AppBase.DeviceId;
			oMarc.IncidenciaId = 0;

            // When GPS is required and the last position errored, one refresh is tried. If it
            // still fails, an error is shown and nothing is sent.
            if (b_gps && AppBase.bErrorPosicion)
            {
                await AppUtilities.Refresh_posicion();

                if (AppBase.bErrorPosicion)
                {
                    AppUtilities.Mensajes_Error(AppResources.ErrorPosGPS, "Error");
                    IsEnvioError = true;
                    return;
                }
            }

			// On a GPS error the method has already returned above, so no entry is sent.
			if(!IsEnvioError)
            {
				if (b_gps)
				{
					oMarc.Latitud = AppBase.LastLatitud;
					oMarc.Longitud = AppBase.LastLongitud;
				}
				else
				{
					// Without required GPS, both coordinates are 9999, outside any valid latitude
					// or longitude.
					oMarc.Latitud = 9999;
					oMarc.Longitud = 9999;
				}
			}

			try
			{
				IxtaTec ws = AppUtilities.GetConnectedWS();
				// Key tells whether it succeeded, and Value is shown in the success message.
				var respuesta = await ws.UpdateMarcaje(oMarc, "PRE");
                ws.DesConectar();

                if (respuesta.Key)
				{
					AppUtilities.Mensajes_Info(String.Format(AppResources.MarcajeCreadoOk, "marcaje", respuesta.Value));
				}
				else
				{
					AppUtilities.Mensajes_Error(String.Format(AppResources.MarcajeCreadoError, "marcaje"));
				}
			}
			catch (Exception ex)
			{
				// An exception is logged and shows the same error message as a failed response.
				await AppUtilities.AddLog(ex);
				AppUtilities.Mensajes_Error(String.Format(AppResources.MarcajeCreadoError, "marcaje"));
			}
		}
    }
}
