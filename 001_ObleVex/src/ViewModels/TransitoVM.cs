/*
 * View model for a list of Transito entries that the user narrows by phase and by place.
 * GetDatosIni loads the data, taking TEST collections in demo mode or calling a web service
 * otherwise, and then sets FechaSelected to now. Filtrar rebuilds TransitosFiltered from Transitos
 * using whichever of FaseSelected and AlmacenSelected is set. EmptyFase and EmptyAlmacen each
 * clear one filter and run Filtrar again.
 */
using ObleVex.Code;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures.Transito;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;

namespace ObleVex.ViewModels
{
    public class TransitoVM : BaseViewModel
    {

        #region Propiedades

        ObservableCollection<Marcaje> _marc;
        ObservableCollection<Fase> _fase;
        ObservableCollection<Trabajo> _trabajo;
        Transito _selTransito;

        public DateTime FechaSelected { get; set; }
        public Fase FaseSelected { get; set; }
        public string AlmacenSelected { get; set; }
        public string Matricula { get; set; }
        public ObservableCollection<Transito> Transitos { get; set; }
        public ObservableCollection<Transito> TransitosFiltered { get; set; }


        #endregion

        #region Constructor

        public TransitoVM()
        {
            this.Title = Forms.Resx.AppResources.TIT_Transito;
        }

        #endregion


        #region Metodos


        public bool IsDemo { get; set; }

        public ObservableCollection<Marcaje> Marcajes { get { return _marc; } set { _marc = value; OnPropertyChanged("Marcajes"); } }
        public ObservableCollection<Fase> Fases_Tipo { get { return _fase; } set { _fase = value; OnPropertyChanged("Fases_Tipo"); } }
        public ObservableCollection<Trabajo> Trabajos { get { return _trabajo; } set { _trabajo = value; OnPropertyChanged("Trabajos"); } }


        /// <summary>
        /// A new collection is built on every read, holding each distinct Lugar of Trabajos. While
        /// Trabajos is null, the exception is caught and an empty list is returned.
        /// </summary>
        public ObservableCollection<string> Almacenes
        { get { var lista = new ObservableCollection<string>();
                try { _trabajo.Select(x => x.Lugar).Distinct().ToList().ForEach(x => { lista.Add(x); }); } catch {; } return lista; } }


        public Transito TransitoSelected { get { return _selTransito; } set { _selTransito = value; OnPropertyChanged("TransitoSelected");  } }


        /// <summary>
        /// In demo mode all collections come from TEST data. Otherwise the service call's result is
        /// not assigned here. On any exception the error is logged and Transitos and
        /// TransitosFiltered are reset to empty lists.
        /// </summary>
        public async Task GetDatosIni()
        {
            try
            {
                if (IsDemo == true)
                {
                    this.Transitos = Transito.TEST();
                    this.TransitosFiltered = Transito.TEST();
                    this.Fases_Tipo = Fase.TEST();
                    this.Trabajos = Trabajo.TEST();
                }
                else
                {
                    // Uses the logged-in user's company and worker and the selected resource
                    // group. Any failure here, including a missing user or selection, is handled
                    // by the catch below.
                    await AppUtilities.GetConnectedWS().Reservas_GetReservasInfoAll(AppBase.gUsuario.Empresa, AppBase.gUsuario.Trabajador, AppBase.RecursoGrupoSelected.RecursoGrupoId);
                }
            }
            catch (Exception ex)
            {
                // The error is logged first, then empty lists are assigned so that the view and
                // Filtrar have collections to work on.
                await AppUtilities.AddLog(ex);
                Transitos = new ObservableCollection<Transito>();
                TransitosFiltered = new ObservableCollection<Transito>();
            }

            // Runs after both a successful load and a failed one.
            this.FechaSelected = DateTime.Now;

           
        }

        public void Filtrar()
        {
            // The Where clauses chain, so both filters apply together, and a null selection leaves
            // that filter off.
            var lst = Transitos.Select(x => x);
            
            if (this.FaseSelected!=null)
            lst = lst.Where(x => x.FaseId == this.FaseSelected.FaseId);
            if(this.AlmacenSelected!=null)
            lst=lst.Where(x => x.TrabajoFase.Lugar == this.AlmacenSelected);

            

            // The existing TransitosFiltered instance is refilled in place, so it must already
            // exist. GetDatosIni assigns it in demo mode and after a failed load.
            this.TransitosFiltered.Clear();
            foreach (var item in lst)
            {
                this.TransitosFiltered.Add(item);
            }
            // Announced after the in-place refill so that bindings to the property itself also
            // refresh.
            OnPropertyChanged("TransitosFiltered");
        }

        public void EmptyAlmacen()
        {
            // AlmacenSelected is a plain auto-property, so the change is announced explicitly
            // before filtering again.
            this.AlmacenSelected = null;
            OnPropertyChanged("AlmacenSelected");
            Filtrar();
        }
        public void EmptyFase()
        {
            // FaseSelected is a plain auto-property, so the change is announced explicitly before
            // filtering again.
            this.FaseSelected = null;
            OnPropertyChanged("FaseSelected");
            Filtrar();
        }

        #endregion

    }

}
