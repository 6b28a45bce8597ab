/*
 * Sets the page title to the message-list resource string and exposes a read-only BuscarCommand.
 * It holds no data and runs no logic of its own.
 */
using System.Windows.Input;
using Xamarin.Forms;
using ObleVex.Forms.Resx;

namespace ObleVex.ViewModels
{
    public class NotasSup_nuevaVM : BaseViewModelSup
    {
        #region Propiedades
        #endregion
        #region Constructores
        public NotasSup_nuevaVM()
        {
            Title = AppResources.TIT_ListadoMensajes;
        }
        #endregion
        #region Comandos
        public ICommand BuscarCommand { get; }
        #endregion
    }

}
