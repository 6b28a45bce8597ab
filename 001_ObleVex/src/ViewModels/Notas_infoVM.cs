using System.Windows.Input;
using Xamarin.Forms;
using ObleVex.Forms.Resx;

namespace ObleVex.ViewModels
{
    /// <summary>
    /// Uses the messages title; BuscarCommand has no setter and is never assigned, so it stays
    /// null.
    /// </summary>
    public class Notas_infoVM : BaseViewModelSup
    {
        #region Propiedades
        #endregion
        #region Constructores
        public Notas_infoVM()
        {
            Title = AppResources.TIT_ListadoMensajes;
        }
        #endregion
        #region Comandos
        public ICommand BuscarCommand { get; }
        #endregion
    }

}
