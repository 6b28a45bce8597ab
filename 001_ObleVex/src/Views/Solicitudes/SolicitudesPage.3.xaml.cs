using System;
using System.Linq;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using ObleVex.Code;
using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Structures;
using ObleVex.ViewModels.Principal;

namespace ObleVex.Views.Solicitudes
{
  public partial class SolicitudesPage : ContentPage
  {

    /// <summary>
    /// Does nothing when no request is selected.
    /// </summary>
    private async void ON_AceptarSolicitudClicked(object sender, EventArgs e)
    {

      if (viewModel.SolicitudSelected != null)
      {
        try
        {
          // Outside review, acceptance continues on the photo page, so no confirmation or list
          // reload happens here.
          if (!viewModel.isRevision)
          {
            var pagePhotos = new Solicitudes_TakePhoto((int)viewModel.SolicitudSelected.Id);
            await Navigation.PushAsync(pagePhotos);
          }
          else
          {
            var okAceptar = await AppUtilities.Solicitud_Aceptar(viewModel.SolicitudSelected, viewModel.IsSuperVisor);
            // A false result shows nothing and keeps the list as it is; only exceptions reach the
            // error alert.
            if (okAceptar)
            {
              await DisplayAlert("Aceptar solicitud", "Solicitud aceptada correctamente", "OK");
              await RefreshLista();
            }
          }
        }
        catch (Exception ex)
        {
          await DisplayAlert("Aceptar solicitud", "Error: " + ex.Message, "Aceptar");
        }
      }
    }

    private async void ON_CancelarSolicitudClicked(object sender, EventArgs e)
    {
      if (viewModel.SolicitudSelected != null){
        try
        {

        // Only a pending request offers the choice between cancelling it and rejecting its
        // document; any other state goes straight to cancellation.
        if (viewModel.SolicitudSelected.Estado != Solicitud.Estado_Solicitud.Pendiente){
            var okCancelar = await AppUtilities.Solicitud_Cancelar(viewModel.SolicitudSelected, viewModel.IsSuperVisor);
            if (okCancelar){
              await DisplayAlert("Cancelar solicitud", "Solicitud cancelada correctamente", "OK");
              await RefreshLista();
            }
        }
        else{
          string action = "";
          // The action sheet returns the cancel-button text (Volver) when dismissed, which matches
          // neither option, so nothing happens.
          action = await DisplayActionSheet("Seleccione una de las dos opciones disponibles", AppResources.Volver, null, AppResources.Cancelarsolicitud, AppResources.RechazarDocumento);
          if (action == AppResources.Cancelarsolicitud){
            var okCancelar = await AppUtilities.Solicitud_Cancelar(viewModel.SolicitudSelected, viewModel.IsSuperVisor);
            if (okCancelar){
              await DisplayAlert("Cancelar solicitud", "Solicitud cancelada correctamente", "OK");
              await RefreshLista();
            }
          }
          else if (action == AppResources.RechazarDocumento){
            // Rejecting the document reuses the cancellation title and message in its
            // confirmation.
            var okCancelar = await AppUtilities.Solicitud_RechazarDocumento(viewModel.SolicitudSelected);
            if (okCancelar){
              await DisplayAlert("Cancelar solicitud", "Solicitud cancelada correctamente", "OK");
              await RefreshLista();
            }
          }

        }
        }
        catch (Exception ex)
        {
          await DisplayAlert("Cancelar solicitud", "Error: " + ex.Message, "Aceptar");
        }
      }
    }

    private async void ON_NuevaSolicitudClicked(object sender, EventArgs e)
    {
      // In review mode this button opens the attached proof instead of starting a new request;
      // with no selection or no document it does nothing.
      if (viewModel.isRevision)
      {
          if (viewModel.SolicitudSelected != null && viewModel.SolicitudSelected.ExisteDocumento)
          {
              try
              {

            FilePicked result = await AppUtilities.GetConnectedWS().PropuestasGetJustificante(viewModel.SolicitudSelected.Id);
            if (result != null)
                {
                    var pageVP = new Solicitudes_ViewPhoto(result.ImageBase64);
                    await Navigation.PushAsync(pageVP);
                }
            }
              catch (Exception)
              {
              // Any failure fetching the proof is reported with a fixed message instead of the
              // exception text.
              AppUtilities.Mensajes_Error(AppResources.CannotViewDocument, "Error");
            }
          }
      }
      else
      { 
        await Principal_controllers.OpenSolicitudes_nueva(Navigation, viewModel);
      }
    }

    private async void ON_ReplicarSolicitudClicked(object sender, EventArgs e)
    {
      if (viewModel.SolicitudSelected != null) {
        try {
          var okReplicar = await AppUtilities.Solicitud_Replicar(viewModel.SolicitudSelected, viewModel.IsSuperVisor);
          if (okReplicar) {
            await DisplayAlert("Responder solicitud", "Respuesta agregada correctamente", "OK");
            await RefreshLista();
          }
        }
        catch (Exception ex){
          await DisplayAlert("Responder solicitud", "Error: " + ex.Message, "Aceptar");
        }
      }
    }

    private void ON_MenuItemClicked(object sender, EventArgs e)
    {

      MenuItem mi = (MenuItem)sender;

      // Matching is on the menu text itself, so these labels must stay identical to the menu
      // items' Text values.
      switch (mi.Text)
      {

        case "Aceptar":

          // CommandParameter must convert to a number; if no item has that Id, the selection
          // becomes null and the action buttons do nothing.
          viewModel.SolicitudSelected = viewModel.SolicitudesLista.FirstOrDefault(itm => itm.Id == Convert.ToInt64(mi.CommandParameter));

          break;

        case "Cancelar":

          viewModel.SolicitudSelected = viewModel.SolicitudesLista.FirstOrDefault(itm => itm.Id == Convert.ToInt64(mi.CommandParameter));

          break;

        case "Replicar":
          viewModel.SolicitudSelected = viewModel.SolicitudesLista.FirstOrDefault(itm => itm.Id == Convert.ToInt64(mi.CommandParameter));

          break;

        default:
          break;
      }
    }
  }
}
