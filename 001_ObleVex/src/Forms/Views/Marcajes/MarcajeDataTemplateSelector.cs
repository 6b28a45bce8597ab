/*
 * Picks one row template for every item from a single app-wide check: SolicitudesTemplate if the
 * loaded module list contains "$SOL$", otherwise NotSolicitudesTemplate. The item itself is never
 * inspected.
 */
using System;
using ObleVex.UtilitiesLayer.Code;
using Xamarin.Forms;

namespace ObleVex.Forms.Views.Marcajes
{
    class MarcajeDataTemplateSelector : DataTemplateSelector
    {
        public DataTemplate SolicitudesTemplate { get; set; }
        public DataTemplate NotSolicitudesTemplate { get; set; }

        protected override DataTemplate OnSelectTemplate(object item, BindableObject container)
        {
            return AppBase.Modulos.Contains("$SOL$") ? SolicitudesTemplate : NotSolicitudesTemplate;
        }
    }
}
