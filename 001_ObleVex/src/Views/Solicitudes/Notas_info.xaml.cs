/*
 * Shows one request on a page: Frm_load copies its fields into labels, then asks the web service
 * for its replies, marks it as read and fills the list through the view model's RespuestasList.
 * The reply button sends a reply through AppUtilities and reloads the list when that succeeds.
 * Both paths do nothing while viewModel._solicitud is null.
 */
using ObleVex.Code;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Structures;
using ObleVex.ViewModels;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading.Tasks;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Solicitudes
{
	[DesignTimeVisible(false)]
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class Notas_info : ContentPage
	{
		private readonly Notas_infoVM viewModel;

		public Notas_info (Notas_infoVM vm)
		{
			InitializeComponent ();
			viewModel = vm;
			BindingContext = viewModel;
		}

        /// <summary>
        /// Being async void, callers cannot await it, and the reply button's visibility and
        /// IsSuperVisor are set only after the replies have loaded.
        /// </summary>
        public async void Frm_load(Solicitud solicitud, bool modo_supervisor)
		{
			viewModel._solicitud = solicitud;
			this.lblNombre.Text = viewModel._solicitud.Nombre;
			this.lblFechaText.Text = viewModel._solicitud.FechaText;
			this.lblMensaje.Text = viewModel._solicitud.Mensaje;
			this.lblCantidadElementosText.TextColor = viewModel._solicitud.CantidadElementosColor;
			this.lblCantidadElementosText.Text = viewModel._solicitud.CantidadElementosText;
			this.lblDiasFaltan.TextColor = viewModel._solicitud.DiasFaltanColor;
			this.lblDiasFaltan.Text = viewModel._solicitud.DiasFaltanText;
			await GetRespuestasSolicitudes();
			this.btnReplicarSolicitud.IsVisible = viewModel._solicitud.MostrarRespuestaNotas;
			viewModel.IsSuperVisor = modo_supervisor;
		}

		private async Task<bool> GetRespuestasSolicitudes()
		{
			if (this.viewModel._solicitud == null)
				return false;
			// Declared outside the try so the finally block can still disconnect when a call
			// fails.
			IxtaTec selnoviaWSManager = null;
			List<Solicitud> respuestasSolicitudes = null;
			try
			{
				selnoviaWSManager = AppUtilities.GetConnectedWS();
				try
				{
					respuestasSolicitudes = await selnoviaWSManager.Notes_GetPropuestas(viewModel._solicitud.Id);
					await selnoviaWSManager.Notes_ChangeLeidosTrabajador(viewModel._solicitud.Id, "Leído"); 
				}
				catch (Exception ex)
				{
					// Service errors get an E01 prefix and reach the outer catch, which shows them
					// in an alert, so the method still returns true; only a null request returns
					// false.
					throw new Exception("E01" + ex.Message);
				}
				finally
				{
					if (selnoviaWSManager != null)
						selnoviaWSManager.DesConectar();
				}

				// A new collection replaces the old one on each load, so reloading after a reply
				// adds no duplicates, and a null result leaves the list empty.
				viewModel.RespuestasList = new System.Collections.ObjectModel.ObservableCollection<Solicitud>();
				if (respuestasSolicitudes != null)
				{
					foreach (Solicitud respuestaSolicitud in respuestasSolicitudes)
					{
						viewModel.RespuestasList.Add(respuestaSolicitud);
					}
				}
				this.lstSolicitudes.ItemsSource = viewModel.RespuestasList;
			}
			catch (Exception ex)
			{
				await DisplayAlert("Información de la solicitud", ex.Message, "Ok");
			}
			return true;
		}

        private async void BtnReplicarSolicitud_Tapped(object sender, EventArgs e)
		{
            try
            {
				if(viewModel._solicitud != null)
                {
					// Passes the supervisor flag stored by the last Frm_load.
					if (await AppUtilities.Notas_Replicar(viewModel._solicitud, viewModel.IsSuperVisor))
					{
						await DisplayAlert("Añadir Respuesta", "Respuesta agregada correctamente.", "OK");
						await this.GetRespuestasSolicitudes();
					}
				}

			}
            catch (Exception ex)
            {
				await DisplayAlert("Enviar Réplica", ex.Message, "Aceptar");
			}
		}
	}
}
