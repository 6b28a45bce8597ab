/*
 * Picks the data template for a Solicitud by its Vista value: 0 selects the supervisor template
 * and any other value the worker template. Any item that is not a Solicitud gets null.
 */
using ObleVex.UtilitiesLayer.Structures;
using Xamarin.Forms;

namespace ObleVex.ViewModels.Solicitudes
{
    class RespuestasTemplateSelector : DataTemplateSelector
    {
        public DataTemplate SupervisorDataTemplate { get; set; }
        public DataTemplate TrabajadorDataTemplate { get; set; }

        protected override DataTemplate OnSelectTemplate(object item, BindableObject container)
        {
            var solicitud = item as Solicitud;
            if (solicitud == null)
                return null;

            if (solicitud.Vista == 0)
                return SupervisorDataTemplate;
            else
                return TrabajadorDataTemplate;

            
        }

    }

}
