/*
 * Picks the data template for a Solicitud by IsItemSupervisor: false selects the worker template
 * and any other value the supervisor template. Any item that is not a Solicitud gets null.
 */
using ObleVex.UtilitiesLayer.Structures;
using Xamarin.Forms;

namespace ObleVex.ViewModels.Solicitudes
{
    class SolicitudesTemplateSelector : DataTemplateSelector
    {
        public DataTemplate SupervisorDataTemplate { get; set; }
        public DataTemplate TrabajadorDataTemplate { get; set; }

        protected override DataTemplate OnSelectTemplate(object item, BindableObject container)
        {
            var solicitud = item as Solicitud;
            if (solicitud == null)
                return null;

            if (solicitud.IsItemSupervisor == false)
                return TrabajadorDataTemplate;
            else
                return SupervisorDataTemplate;
        }
        
    }

}
