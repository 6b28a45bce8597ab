using ObleVex.Code;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures.Vigilance;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Vigilance
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class frmVigMarcajes : ContentPage
    {
        public ObservableCollection<MarcajesReales> marcajes { get; set; }

        public frmVigMarcajes()
        {
            InitializeComponent();
        }

        //Carga de la pantalla
        public async void frm_load()
        {
            try
            {
                // Any error while filling is swallowed, leaving the list as it was.
                await FillDatos();
            }
            catch { }
        }

        //Rellena la información de los marcajes de la ronda
        private Task<bool> FillDatos()
        {
            var lst = new System.Collections.Generic.List<MarcajesReales>();
            var HorasPaso = AppBase.VIG_RondasInfo.HorasDePaso;
            var Marcajes = AdvConfig.VIG_Marcajes;
            var Puntos = AppBase.VIG_RondasInfo.Puntos;
            // With no schedule or no points the list stays empty and the page shows no rows.
            if (HorasPaso != null && Puntos != null)
            {
                if (Marcajes == null) Marcajes = new System.Collections.Generic.List<Marcaje>();
                //Vamos a preparar la info para volcar en la tabla mixta
                foreach (var itm in HorasPaso)
                {
                    MarcajesReales mr = new MarcajesReales();
                    mr.HoraTeo = itm.HoraPaso.ToString("HH:mm");

                    //Buscamos la descripción que corresponda con el punto
                    var pto = Puntos.Where(x => x.Punto == itm.Punto).FirstOrDefault();
                    if (pto == null)
                        mr.Punto = itm.Punto;
                    else
                        mr.Punto = pto.Descripcion;

                    //Buscamos el marcaje que corresponda teniendo en cuenta el orden
                    var mrc = Marcajes.Where(x => x.Orden == itm.Orden).FirstOrDefault();
                    // MARCAJE_NO_REALIZADO is the plain "not yet checked in" marker; the loop below
                    // compares against this exact text, so both must stay in step.
                    if (mrc == null)
                        mr.HoraReal = MarcajesReales.MARCAJE_NO_REALIZADO;
                    else
                        mr.HoraReal = mrc.Hora.ToString("HH:mm");
                    lst.Add(mr);
                }
            }

            //Busca el último marcaje para indicar que el siguiente es el punto que toca
            bool siguienteMarcado = false;
            // Stops at index 1 because slot 0 is taken as always checked in, so it never gets a
            // marker and is only compared as lst[n - 1].
            for (var n = lst.Count - 1; n >= 1; n--) //Siempre el primer punto esta marcado aunque no haya marcaje en el Marcajes
            {
                // Walking back from the end, a slot with no check-in right after a checked-in slot
                // starts a gap. The first such gap found (the latest one) becomes SIGUIENTE_MARCAJE,
                // the checkpoint now due; any earlier gap becomes MARCAJE_ERROR, a missed point.
                if (lst[n].HoraReal == MarcajesReales.MARCAJE_NO_REALIZADO && (n == 1 || lst[n - 1].HoraReal != MarcajesReales.MARCAJE_NO_REALIZADO))
                {
                    if (siguienteMarcado)
                    {
                        lst[n].HoraReal = MarcajesReales.MARCAJE_ERROR;
                    }
                    else
                    {
                        lst[n].HoraReal = MarcajesReales.SIGUIENTE_MARCAJE;
                        siguienteMarcado = true;
                    }
                }
            }

            marcajes = new ObservableCollection<MarcajesReales>();
            foreach (var item in lst)
            {
                marcajes.Add(item);
            }

            lstMarcajes.ItemsSource = marcajes;
            return Task.FromResult(true);
        }

        private void btnCerrar_Clicked(object sender, EventArgs e)
        {
            Navigation.PopAsync();
        }
    }
}
