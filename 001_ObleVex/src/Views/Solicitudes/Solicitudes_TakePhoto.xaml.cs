/*
 * Lets the user capture or pick a photo, preview and rotate it, then attach it to the request
 * whose id the constructor receives. Every handler shares the current photo in last. Taking or
 * picking a photo enables OK only when one arrives. OK asks for confirmation, uploads the photo
 * through the web service and closes the page on success.
 */
using System;
using System.ComponentModel;
using System.IO;
using ObleVex.Code;
using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Solicitudes
{
    [DesignTimeVisible(false)]
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class Solicitudes_TakePhoto : ContentPage
    {
        /// <summary>
        /// Holds -1 until the constructor stores the request id that the upload sends.
        /// </summary>
        int _idSol = -1;
        /// <summary>
        /// Current photo. It stays null until a capture or pick returns one, and the OK handler
        /// rejects a null value.
        /// </summary>
        UtilitiesLayer.Structures.FilePicked last = null;

        public Solicitudes_TakePhoto(int idSolicitud)
        {
            InitializeComponent();
            _idSol = idSolicitud;
        }

        async void btnTomarFoto_Clicked(object sender, EventArgs e)
        {
            // OK stays disabled if the capture is cancelled and returns null, although the
            // previous preview stays visible.
            btnOk.IsEnabled = false;
            last = await AppUtilities.TakePhotoAsync();
            if (last != null)
            {
                // The lambda decodes ImageBase64 into a new stream each time the image source asks
                // for one.
                img.Source = ImageSource.FromStream(() => new MemoryStream(Convert.FromBase64String(last.ImageBase64)));
                btnOk.IsEnabled = true;
            }
        }

        async void btnGallery_Clicked(object sender, EventArgs e)
        {
            btnOk.IsEnabled = false;
            last = await AppUtilities.OpenPhotoAsync();
            if (last != null)
            {
                img.Source = ImageSource.FromStream(() => new MemoryStream(Convert.FromBase64String(last.ImageBase64)));
                btnOk.IsEnabled = true;
            }
        }

        async void btnOk_Clicked(object sender, EventArgs e)
        {
            // The check is needed because OK can still be tapped before any photo has been chosen.
            if (last == null)
            {
                await AppUtilities.Mensajes_ErrorAsync("Por favor, selecione o haga una foto para guardarla", "Error");
                return;
            }
            var doList = await AppUtilities.Mensajes_PreguntaSiNoAsync("¿ Desea adjuntar el justificante a la solicitud ?", "Northwind Apps");
            if (doList)
            {
                IxtaTec ws = AppUtilities.GetConnectedWS();
                AppUtilities.Mensajes_LoadingShow(AppResources.LoadingData);
                try
                {
                    // A false result shows the generic failure message, while an exception adds
                    // its message to that text.
                    if (await ws.Propuestas_UpdateJustificante(_idSol, last))
                    {
                        await AppUtilities.Mensajes_InfoAsync(AppResources.OperacionOK, "Info");
                        await Navigation.PopAsync();
                    }
                    else
                    {
                        await AppUtilities.Mensajes_ErrorAsync(AppResources.OperacionNOOk, "Error");
                    }
                }
                catch (Exception ex)
                {
                    await AppUtilities.Mensajes_ErrorAsync(AppResources.OperacionNOOk + "\n" + ex.Message, "Error");
                }
            }
            // This runs whether the user confirmed or declined, so it also runs when no loading
            // indicator was shown.
            AppUtilities.Mensajes_LoadingHide();
        }

        void btnRotar_Clicked(object sender, EventArgs e)
        {
            try
            {
                if (last != null)
                {
                    // The preview is rebuilt from ImageBase64, so it shows whatever Rotar90
                    // produced. Any exception is discarded and the old preview is kept.
                    last.Rotar90();
                    img.Source = ImageSource.FromStream(() => new MemoryStream(Convert.FromBase64String(last.ImageBase64)));
                }
            }
            catch (Exception) { }
        }
    }
}
