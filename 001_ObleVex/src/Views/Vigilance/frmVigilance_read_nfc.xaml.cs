/*
 * Shows an NFC reading page that passes each scanned tag code to subscribers of OnNFCRead and lets
 * the user retry or cancel. frm_load either polls in a loop until the leer flag is cleared, by
 * cancel or by a read error, or makes a single read. The chosen mode is kept in continua so that
 * retry repeats it. The host calls set_texto_acceso to show an accepted worker's name.
 */
using System;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Vigilance
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class frmVigilance_read_nfc : ContentPage
    {
        public event EventHandler OnNFCRead;
        public event EventHandler OnCancel;
        private bool leer = false;
        private bool continua = false;
        public frmVigilance_read_nfc()
        {
            InitializeComponent();
        }

        public async Task<bool> frm_load(bool lectura_continua)
        {
            try
            {
                continua = lectura_continua;
                btnRetry.IsVisible = false;
                lblInfo.IsVisible = true;
                if (Code.NFCManager.IsNFCEnabled())
                {
                    lblEnabled.Text = "El NFC está habilitado";
                }
                else
                {
                    lblEnabled.Text = "El NFC NO está habilitado";
                }

                if (lectura_continua)
                {
                    leer = true;
                    // Cancel only clears the flag, so it takes effect once the pending read
                    // returns.
                    while(leer)
                    {
                        try
                        {
                            string nfcCode = await Code.NFCManager.GetNFCTag(10);
                            // A "noTAG" result is not forwarded, so the loop simply polls again.
                            if (nfcCode != "noTAG")
                            { OnNFCRead.Invoke(nfcCode, new EventArgs()); }
                        }
                        catch (Exception)
                        {
                            lblCorrecto.IsVisible = false;
                            lblTrabajador.IsVisible = false;
                            leer = false;
                            // Rethrown so the outer catch shows the alert and the code below
                            // restores the retry button.
                            throw;
                        }
                    }
                }
                else
                {
                    string nfcCode = await Code.NFCManager.GetNFCTag(30);
                    // Unlike continuous mode, the result is forwarded without the "noTAG" check.
                    OnNFCRead.Invoke(nfcCode, new EventArgs());
                    leer = false;
                }
            }
            catch (Exception ex)
            {
                await DisplayAlert("Error en la Lectura", "No se pudo leer el TAG. " + ex.Message, "Aceptar");
            }

            // Reached after success or a caught error, so the user can always start another read.
            btnRetry.IsVisible = true;
            lblInfo.IsVisible = false;
            return true;
        }
        private async void btnRetry_Clicked(object sender, EventArgs e)
        {
            await frm_load(continua);
        }
        private void btnCancelar_Clicked(object sender, EventArgs e)
        {
            leer = false;
            OnCancel.Invoke(null, new EventArgs());
        }

        public void set_texto_acceso(string trabajador_name)
        {
            lblCorrecto.IsVisible = true;
            lblTrabajador.Text = trabajador_name;
            lblTrabajador.IsVisible = true;
        }
    }
}
