/*
 * Holds a note and its replies for display. Nothing here loads them, so the page must set
 * _solicitud and RespuestasList, while the constructor only sets the title. BuscarCommand is
 * read-only and is not assigned in this class.
 */
using System.Collections.ObjectModel;
using System.Windows.Input;
using Xamarin.Forms;
using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Structures;

namespace ObleVex.ViewModels
{
    public class Notas_infoVM : BaseViewModelSup
    {
        #region Propiedades
        /// <summary>
        /// The note shown; the page sets it before loading its replies.
        /// </summary>
        public Solicitud _solicitud;
        public ObservableCollection<Solicitud> RespuestasList { get; set; }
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
