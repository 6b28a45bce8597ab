/*
 * Wraps a Marcaje record for display, copying its fields in the constructor and adding read-only
 * properties for bindings. The state code EstadoPropuesta becomes localized text and a background
 * colour. The type of the edit request in MarcajeEdicion chooses a border colour and a multi-line
 * summary. TextoEstado reuses EstadoPropuestaDesc, so adding a state code there also changes the
 * summary.
 */
using ObleVex.UtilitiesLayer.Structures;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;

namespace ObleVex.Forms.Models
{
    public class MarcajeSol : Marcaje
    {
        public MarcajeSol(Marcaje m)
        {
            // Copies the listed properties one by one; any Marcaje property not assigned here
            // keeps its default value in the wrapper.
            this.Id = m.Id;
            this.Empresa = m.Empresa;
            this.Trabajador = m.Trabajador;
            this.Nombre = m.Nombre;
            this.TipoMov = m.TipoMov;
            this.TerminalId = m.TerminalId;
            this.FHLocal = m.FHLocal;
            this.IncidenciaId = m.IncidenciaId;
            this.Incidencia = m.Incidencia;
            this.Latitud = m.Latitud;
            this.Longitud = m.Longitud;
            this.MarcajeEdicion = m.MarcajeEdicion;

        }

        public bool HasEstado => MarcajeEdicion != null;

        public string EstadoPropuestaDesc
        {
            get
            {
                // Only codes 0, 1, 9 and 10 have text; any other code gives an empty string, which
                // then also appears as an empty state in TextoEstado.
                switch (this.EstadoPropuesta)
                {
                    case 0:
                        return ObleVex.Forms.Resx.AppResources.Sol_Est_Espera;
                    case 1:
                        return ObleVex.Forms.Resx.AppResources.Sol_Est_Anulada;
                    case 9:
                        return ObleVex.Forms.Resx.AppResources.Sol_Est_Aceptada;
                    case 10:
                        return ObleVex.Forms.Resx.AppResources.Sol_Est_Denegada;
                    default:
                        return string.Empty;
                }
            }
        }

        public Color EstadoPropuestaColorFondo
        {
            get
            {
                // Codes 1 and 10 share Coral, and unknown codes fall back to white.
                switch (this.EstadoPropuesta)
                {
                    case 0:
                        return Color.Orange;
                    case 1:
                        return Color.Coral;
                    case 9:
                        return Color.LightGreen;
                    case 10:
                        return Color.Coral;
                    default:
                        return Color.White;
                }
            }
        }

        public Color ColorBordeEstado
        {
            get
            {
                if (MarcajeEdicion == null)
                {
                    return Color.White;
                }

                // Any request type other than Add or Edit is shown red, not only a deletion.
                switch (this.MarcajeEdicion.TipoSolMarcaje)
                {

                    case TipoMarcajeEnum.Add:
                        return Color.Green;
                    case TipoMarcajeEnum.Edit:
                        return Color.Orange;
                    default://Baja
                        return Color.Red;
                }
            }
        }

        public string TextoEstado
        {
            get {
                if (MarcajeEdicion == null)
                {
                    return string.Empty;
                }

                switch (this.MarcajeEdicion.TipoSolMarcaje) {

                    case TipoMarcajeEnum.Add:
                        return ObleVex.Forms.Resx.AppResources.MarcajeSolicitudEdit + "\n" + ObleVex.Forms.Resx.AppResources.MarcajeAdd  + "\n\n" + ObleVex.Forms.Resx.AppResources.Estado + ": " + this.EstadoPropuestaDesc;                             
                    case TipoMarcajeEnum.Edit:
                        // Argument 0 is the newline separator, so the result is the title, a blank
                        // line, then four "label: value" lines for date and time, direction,
                        // incident and state. The date uses a day-first pattern with 24-hour time.
                        return string.Format("{1}{0}{0}{2}: {3}{0}{4}: {5}{0}{6}: {7}{0}{8}: {9}",
                        "\n",ObleVex.Forms.Resx.AppResources.MarcajeSolicitudEdit,
                        ObleVex.Forms.Resx.AppResources.FechaHora ,MarcajeEdicion.FechaHora.ToString("dd/MM/yyyy HH:mm"),
                        ObleVex.Forms.Resx.AppResources.SentidoDePaso, MarcajeEdicion.TipoMov,
                        ObleVex.Forms.Resx.AppResources.Incidencia, MarcajeEdicion.Incidencia,
                        ObleVex.Forms.Resx.AppResources.Estado, this.EstadoPropuestaDesc);
                    default://Baja
                        return ObleVex.Forms.Resx.AppResources.MarcajeSolicitudEdit + "\n" + ObleVex.Forms.Resx.AppResources.MarcajeDelete + "\n\n" + ObleVex.Forms.Resx.AppResources.Estado + ": " + this.EstadoPropuestaDesc;
                }

            }
        }
    }
   
}
