/*
 * Backs a task-clocking entry form that has ten configurable input slots, each either free text or
 * a pick list, plus an optional incident choice. GetDatosIni loads the slot definitions, the
 * pick-list values and the incidents, either from the connected web service or from test data.
 * SetDatosCampo is then called once per slot to push its visibility, caption, kind, length limit
 * and list into the bound properties. The command built in the constructor passes a movement code
 * to AddMarcajeTarea, which either builds and sends a clocking record through EnviarMarcaje or
 * opens and closes tasks through AbrirCerrar. GetFullNameTarea reads fieldList, so a load must
 * come before any open or close.
 */
using System;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Collections.Generic;
using ObleVex.Code;
using System.Collections.ObjectModel;
using System.Windows.Input;
using Xamarin.Forms;
using Acr.UserDialogs;
using ObleVex.Forms.Resx;

using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;

namespace ObleVex.ViewModels
{
    /// <summary>
    /// Holds the form state as parallel property sets suffixed 01 to 10, where one suffix means one
    /// slot number in SetDatosCampo and AddMarcajeTarea. Every slot setter raises OnPropertyChanged
    /// with its own name as a literal string, so renaming a property means changing that string as
    /// well, or bindings stop updating.
    /// </summary>
    public class EntradaTareasVM : BaseViewModelSup
    {
        /// <summary>
        /// When true, GetDatosIni fills every list from the TEST factories and returns before any
        /// service call is made.
        /// </summary>
        public bool isDemo { get; set; }
        /// <summary>
        /// Replaced as a whole on each live load, with whatever the service returned, null
        /// included.
        /// </summary>
        public List<Project_Ini> iniList { get; set; }
        /// <summary>
        /// GetFullNameTarea searches this list by slot number (Campo) and Id, so it must be
        /// non-null before any open or close prompt is built; otherwise the LINQ Where call throws.
        /// </summary>
        public List<Project_Field> fieldList { get; set; }


        #region Campos
        /// <summary>
        /// Visibility of slot 1. Like the other nine CampoVisible flags, it is set in the shown
        /// code only by SetDatosCampo for its slot number. The setter raises a notification even
        /// when the value does not change.
        /// </summary>
        private bool _visiblefield1;
        public bool CampoVisible01
        {
            get { return _visiblefield1; }
            set { _visiblefield1 = value; OnPropertyChanged("CampoVisible01"); }
        }
        private bool _visiblefield2;
        public bool CampoVisible02
        {
            get { return _visiblefield2; }
            set { _visiblefield2 = value; OnPropertyChanged("CampoVisible02"); }
        }
        private bool _visiblefield3;
        public bool CampoVisible03
        {
            get { return _visiblefield3; }
            set { _visiblefield3 = value; OnPropertyChanged("CampoVisible03"); }
        }
        private bool _visiblefield4;
        public bool CampoVisible04
        {
            get { return _visiblefield4; }
            set { _visiblefield4 = value; OnPropertyChanged("CampoVisible04"); }
        }
        private bool _visiblefield5;
        public bool CampoVisible05
        {
            get { return _visiblefield5; }
            set { _visiblefield5 = value; OnPropertyChanged("CampoVisible05"); }
        }
        private bool _visiblefield6;
        public bool CampoVisible06
        {
            get { return _visiblefield6; }
            set { _visiblefield6 = value; OnPropertyChanged("CampoVisible06"); }
        }
        private bool _visiblefield7;
        public bool CampoVisible07
        {
            get { return _visiblefield7; }
            set { _visiblefield7 = value; OnPropertyChanged("CampoVisible07"); }
        }
        private bool _visiblefield8;
        public bool CampoVisible08
        {
            get { return _visiblefield8; }
            set { _visiblefield8 = value; OnPropertyChanged("CampoVisible08"); }
        }
        private bool _visiblefield9;
        public bool CampoVisible09
        {
            get { return _visiblefield9; }
            set { _visiblefield9 = value; OnPropertyChanged("CampoVisible09"); }
        }
        private bool _visiblefield10;
        public bool CampoVisible10
        {
            get { return _visiblefield10; }
            set { _visiblefield10 = value; OnPropertyChanged("CampoVisible10"); }
        }

        #region Campos Combo
        /// <summary>
        /// Pick-list values for slot 1. SetDatosCampo never leaves these null: a null list argument
        /// becomes a new empty collection. Assigning a collection swaps the reference and notifies,
        /// while edits to an existing collection rely on the events of ObservableCollection itself.
        /// </summary>
        private ObservableCollection<Project_Field> _datosfield1;
        public ObservableCollection<Project_Field> CampoDatos01
        {
            get { return _datosfield1; }
            set { _datosfield1 = value; OnPropertyChanged("CampoDatos01"); }
        }

        private ObservableCollection<Project_Field> _datosfield2;
        public ObservableCollection<Project_Field> CampoDatos02
        {
            get { return _datosfield2; }
            set { _datosfield2 = value; OnPropertyChanged("CampoDatos02"); }
        }

        private ObservableCollection<Project_Field> _datosfield3;
        public ObservableCollection<Project_Field> CampoDatos03
        {
            get { return _datosfield3; }
            set { _datosfield3 = value; OnPropertyChanged("CampoDatos03"); }
        }

        private ObservableCollection<Project_Field> _datosfield4;
        public ObservableCollection<Project_Field> CampoDatos04
        {
            get { return _datosfield4; }
            set { _datosfield4 = value; OnPropertyChanged("CampoDatos04"); }
        }

        private ObservableCollection<Project_Field> _datosfield5;
        public ObservableCollection<Project_Field> CampoDatos05
        {
            get { return _datosfield5; }
            set { _datosfield5 = value; OnPropertyChanged("CampoDatos05"); }
        }

        private ObservableCollection<Project_Field> _datosfield6;
        public ObservableCollection<Project_Field> CampoDatos06
        {
            get { return _datosfield6; }
            set { _datosfield6 = value; OnPropertyChanged("CampoDatos06"); }
        }

        private ObservableCollection<Project_Field> _datosfield7;
        public ObservableCollection<Project_Field> CampoDatos07
        {
            get { return _datosfield7; }
            set { _datosfield7 = value; OnPropertyChanged("CampoDatos07"); }
        }

        private ObservableCollection<Project_Field> _datosfield8;
        public ObservableCollection<Project_Field> CampoDatos08
        {
            get { return _datosfield8; }
            set { _datosfield8 = value; OnPropertyChanged("CampoDatos08"); }
        }

        private ObservableCollection<Project_Field> _datosfield9;
        public ObservableCollection<Project_Field> CampoDatos09
        {
            get { return _datosfield9; }
            set { _datosfield9 = value; OnPropertyChanged("CampoDatos09"); }
        }

        private ObservableCollection<Project_Field> _datosfield10;
        public ObservableCollection<Project_Field> CampoDatos10
        {
            get { return _datosfield10; }
            set { _datosfield10 = value; OnPropertyChanged("CampoDatos10"); }
        }


        #endregion //Campos Combo

        #region Campos Texto
        /// <summary>
        /// Caption for slot 1, taken from the Texto argument of SetDatosCampo. It is never copied
        /// into the clocking record; the typed value lives in CampoTextoValor01.
        /// </summary>
        private string _textfield1;
        public string CampoTexto01
        {
            get { return _textfield1; }
            set { _textfield1 = value; OnPropertyChanged("CampoTexto01"); }
        }

        private string _textfield2;
        public string CampoTexto02
        {
            get { return _textfield2; }
            set { _textfield2 = value; OnPropertyChanged("CampoTexto02"); }
        }

        private string _textfield3;
        public string CampoTexto03
        {
            get { return _textfield3; }
            set { _textfield3 = value; OnPropertyChanged("CampoTexto03"); }
        }

        private string _textfield4;
        public string CampoTexto04
        {
            get { return _textfield4; }
            set { _textfield4 = value; OnPropertyChanged("CampoTexto04"); }
        }

        private string _textfield5;
        public string CampoTexto05
        {
            get { return _textfield5; }
            set { _textfield5 = value; OnPropertyChanged("CampoTexto05"); }
        }

        private string _textfield6;
        public string CampoTexto06
        {
            get { return _textfield6; }
            set { _textfield6 = value; OnPropertyChanged("CampoTexto06"); }
        }

        private string _textfield7;
        public string CampoTexto07
        {
            get { return _textfield7; }
            set { _textfield7 = value; OnPropertyChanged("CampoTexto07"); }
        }

        private string _textfield8;
        public string CampoTexto08
        {
            get { return _textfield8; }
            set { _textfield8 = value; OnPropertyChanged("CampoTexto08"); }
        }

        private string _textfield9;
        public string CampoTexto09
        {
            get { return _textfield9; }
            set { _textfield9 = value; OnPropertyChanged("CampoTexto09"); }
        }

        private string _textfield10;
        public string CampoTexto10
        {
            get { return _textfield10; }
            set { _textfield10 = value; OnPropertyChanged("CampoTexto10"); }
        }

        #endregion //Campos Texto

        #region Campos Combos Selected
        /// <summary>
        /// Chosen pick-list entry for slot 1. When CampoCombo01 is true, AddMarcajeTarea sends its
        /// Id, or an empty string if nothing is selected.
        /// </summary>
        private Project_Field _selfield1;
        public Project_Field CampoSelected01
        {
            get { return _selfield1; }
            set { _selfield1 = value; OnPropertyChanged("CampoSelected01"); }
        }

        private Project_Field _selfield2;
        public Project_Field CampoSelected02
        {
            get { return _selfield2; }
            set { _selfield2 = value; OnPropertyChanged("CampoSelected02"); }
        }

        private Project_Field _selfield3;
        public Project_Field CampoSelected03
        {
            get { return _selfield3; }
            set { _selfield3 = value; OnPropertyChanged("CampoSelected03"); }
        }

        private Project_Field _selfield4;
        public Project_Field CampoSelected04
        {
            get { return _selfield4; }
            set { _selfield4 = value; OnPropertyChanged("CampoSelected04"); }
        }

        private Project_Field _selfield5;
        public Project_Field CampoSelected05
        {
            get { return _selfield5; }
            set { _selfield5 = value; OnPropertyChanged("CampoSelected05"); }
        }

        private Project_Field _selfield6;
        public Project_Field CampoSelected06
        {
            get { return _selfield6; }
            set { _selfield6 = value; OnPropertyChanged("CampoSelected06"); }
        }

        private Project_Field _selfield7;
        public Project_Field CampoSelected07
        {
            get { return _selfield7; }
            set { _selfield7 = value; OnPropertyChanged("CampoSelected07"); }
        }

        private Project_Field _selfield8;
        public Project_Field CampoSelected08
        {
            get { return _selfield8; }
            set { _selfield8 = value; OnPropertyChanged("CampoSelected08"); }
        }

        private Project_Field _selfield9;
        public Project_Field CampoSelected09
        {
            get { return _selfield9; }
            set { _selfield9 = value; OnPropertyChanged("CampoSelected09"); }
        }

        private Project_Field _selfield10;
        public Project_Field CampoSelected10
        {
            get { return _selfield10; }
            set { _selfield10 = value; OnPropertyChanged("CampoSelected10"); }
        }

        #endregion //Campos Combos Selected


        #region CamposCaja
        /// <summary>
        /// Slot kind: true makes AddMarcajeTarea read slot 1 from CampoSelected01, false from
        /// CampoTextoValor01. Changing the flag clears neither source, so the unused one may still
        /// hold an old value and is simply ignored.
        /// </summary>
        private bool _combofield1;
        public bool CampoCombo01
        {
            get { return _combofield1; }
            set { _combofield1 = value; OnPropertyChanged("CampoCombo01"); }
        }
        private bool _combofield2;
        public bool CampoCombo02
        {
            get { return _combofield2; }
            set { _combofield2 = value; OnPropertyChanged("CampoCombo02"); }
        }
        private bool _combofield3;
        public bool CampoCombo03
        {
            get { return _combofield3; }
            set { _combofield3 = value; OnPropertyChanged("CampoCombo03"); }
        }
        private bool _combofield4;
        public bool CampoCombo04
        {
            get { return _combofield4; }
            set { _combofield4 = value; OnPropertyChanged("CampoCombo04"); }
        }
        private bool _combofield5;
        public bool CampoCombo05
        {
            get { return _combofield5; }
            set { _combofield5 = value; OnPropertyChanged("CampoCombo05"); }
        }
        private bool _combofield6;
        public bool CampoCombo06
        {
            get { return _combofield6; }
            set { _combofield6 = value; OnPropertyChanged("CampoCombo06"); }
        }
        private bool _combofield7;
        public bool CampoCombo07
        {
            get { return _combofield7; }
            set { _combofield7 = value; OnPropertyChanged("CampoCombo07"); }
        }
        private bool _combofield8;
        public bool CampoCombo08
        {
            get { return _combofield8; }
            set { _combofield8 = value; OnPropertyChanged("CampoCombo08"); }
        }
        private bool _combofield9;
        public bool CampoCombo09
        {
            get { return _combofield9; }
            set { _combofield9 = value; OnPropertyChanged("CampoCombo09"); }
        }
        private bool _combofield10;
        public bool CampoCombo10
        {
            get { return _combofield10; }
            set { _combofield10 = value; OnPropertyChanged("CampoCombo10"); }
        }
        #endregion //CamposCaja

        #region CamposMaxLen
        /// <summary>
        /// Length limit for slot 1, stored exactly as passed to SetDatosCampo. Nothing in this
        /// class checks CampoTextoValor01 against it before sending.
        /// </summary>
        private int _maxlenfield1;
        public int CampoMaxLen01
        {
            get { return _maxlenfield1; }
            set { _maxlenfield1 = value; OnPropertyChanged("CampoMaxLen01"); }
        }
        private int _maxlenfield2;
        public int CampoMaxLen02
        {
            get { return _maxlenfield2; }
            set { _maxlenfield2 = value; OnPropertyChanged("CampoMaxLen02"); }
        }
        private int _maxlenfield3;
        public int CampoMaxLen03
        {
            get { return _maxlenfield3; }
            set { _maxlenfield3 = value; OnPropertyChanged("CampoMaxLen03"); }
        }
        private int _maxlenfield4;
        public int CampoMaxLen04
        {
            get { return _maxlenfield4; }
            set { _maxlenfield4 = value; OnPropertyChanged("CampoMaxLen04"); }
        }
        private int _maxlenfield5;
        public int CampoMaxLen05
        {
            get { return _maxlenfield5; }
            set { _maxlenfield5 = value; OnPropertyChanged("CampoMaxLen05"); }
        }
        private int _maxlenfield6;
        public int CampoMaxLen06
        {
            get { return _maxlenfield6; }
            set { _maxlenfield6 = value; OnPropertyChanged("CampoMaxLen06"); }
        }
        private int _maxlenfield7;
        public int CampoMaxLen07
        {
            get { return _maxlenfield7; }
            set { _maxlenfield7 = value; OnPropertyChanged("CampoMaxLen07"); }
        }
        private int _maxlenfield8;
        public int CampoMaxLen08
        {
            get { return _maxlenfield8; }
            set { _maxlenfield8 = value; OnPropertyChanged("CampoMaxLen08"); }
        }
        private int _maxlenfield9;
        public int CampoMaxLen09
        {
            get { return _maxlenfield9; }
            set { _maxlenfield9 = value; OnPropertyChanged("CampoMaxLen09"); }
        }
        private int _maxlenfield10;
        public int CampoMaxLen10
        {
            get { return _maxlenfield10; }
            set { _maxlenfield10 = value; OnPropertyChanged("CampoMaxLen10"); }
        }
        #endregion //CamposMaxLen

        #region ValoresCampos
        /// <summary>
        /// Typed value for slot 1. It is copied unchanged, null included, into Campo1 of the record
        /// when CampoCombo01 is false.
        /// </summary>
        private string _textfieldvalue1;
        public string CampoTextoValor01
        {
            get { return _textfieldvalue1; }
            set { _textfieldvalue1 = value; OnPropertyChanged("CampoTextoValor01"); }
        }
        private string _textfieldvalue2;
        public string CampoTextoValor02
        {
            get { return _textfieldvalue2; }
            set { _textfieldvalue2 = value; OnPropertyChanged("CampoTextoValor02"); }
        }
        private string _textfieldvalue3;
        public string CampoTextoValor03
        {
            get { return _textfieldvalue3; }
            set { _textfieldvalue3 = value; OnPropertyChanged("CampoTextoValor03"); }
        }
        private string _textfieldvalue4;
        public string CampoTextoValor04
        {
            get { return _textfieldvalue4; }
            set { _textfieldvalue4 = value; OnPropertyChanged("CampoTextoValor04"); }
        }
        private string _textfieldvalue5;
        public string CampoTextoValor05
        {
            get { return _textfieldvalue5; }
            set { _textfieldvalue5 = value; OnPropertyChanged("CampoTextoValor05"); }
        }
        private string _textfieldvalue6;
        public string CampoTextoValor06
        {
            get { return _textfieldvalue6; }
            set { _textfieldvalue6 = value; OnPropertyChanged("CampoTextoValor06"); }
        }
        private string _textfieldvalue7;
        public string CampoTextoValor07
        {
            get { return _textfieldvalue7; }
            set { _textfieldvalue7 = value; OnPropertyChanged("CampoTextoValor07"); }
        }
        private string _textfieldvalue8;
        public string CampoTextoValor08
        {
            get { return _textfieldvalue8; }
            set { _textfieldvalue8 = value; OnPropertyChanged("CampoTextoValor08"); }
        }
        private string _textfieldvalue9;
        public string CampoTextoValor09
        {
            get { return _textfieldvalue9; }
            set { _textfieldvalue9 = value; OnPropertyChanged("CampoTextoValor09"); }
        }
        private string _textfieldvalue10;
        public string CampoTextoValor10
        {
            get { return _textfieldvalue10; }
            set { _textfieldvalue10 = value; OnPropertyChanged("CampoTextoValor10"); }
        }
        #endregion //ValoresCampos

        #endregion //Campos

        #region Incidencias
        /// <summary>
        /// Incident list from the last load. With live data, whether it has any entries decides
        /// IncidenciaVisible.
        /// </summary>
        private List<Incidencia> _incs;
        public List<Incidencia> Incidencias
        {
            get { return _incs; }
            set { _incs = value; OnPropertyChanged("Incidencias"); }
        }

        /// <summary>
        /// Chosen incident. When it is null, AddMarcajeTarea never sets IncidenciaId, so the record
        /// keeps that property's default.
        /// </summary>
        private Incidencia _selInc;
        public Incidencia IncidenciaSelected
        {
            get { return _selInc; }
            set { _selInc = value; OnPropertyChanged("IncidenciaSelected"); }
        }

        #endregion //Incidencias

        /// <summary>
        /// These are plain auto-properties: assigning them raises no change notification, unlike
        /// the slot properties above.
        /// </summary>
        public bool IncidenciaVisible { get; set; }
        public string TextoButtonEnviar { get; set; }

        public ICommand cmdAddMarcajeTarea;
        public ICommand Commandss;

        public EntradaTareasVM()
        {
            Title = AppResources.TIT_EntradaTareas;
            // Convert.ToString turns the command parameter into the movement code. A null
            // parameter becomes an empty string, which matches no branch in AddMarcajeTarea, so
            // nothing is sent and the result is false.
            cmdAddMarcajeTarea = new Command(async (x) =>  await AddMarcajeTarea(Convert.ToString(x)));
        }

        /// <summary>
        /// EnviarMarcaje writes the position text, status message and message colour here after
        /// each send. These also raise no change notification.
        /// </summary>
        public string TextolblPosicion { get; set; }
        public string TextolblInfo { get; set; }
        public Color ForeColorlblInfo { get; set; }
        /// <summary>
        /// Reset to false at the start of every EnviarMarcaje call. It becomes true only when GPS
        /// is required and the position is still in error after one refresh.
        /// </summary>
        public bool IsEnvioError = false;
        public string tipoMov = "E";
        /// <summary>
        /// Loads the three lists. In demo mode it returns early with IncidenciaVisible forced to
        /// true, even if the test incident list were empty. Live mode uses a single service call
        /// that returns all three lists together. Any exception, including a null result whose
        /// members are read, is only logged, and properties not yet assigned keep their previous
        /// values; if the await itself throws, all of them do.
        /// </summary>
        public async Task GetDatosIni()
        {
            try
            {
                if (isDemo)
                {
                    iniList = Project_Ini.TEST();
                    fieldList = Project_Field.TEST();
                    Incidencias = Incidencia.TEST_Project();
                    IncidenciaVisible = true;
                    return;
                }


                IxtaTec.Project_GetIniInfoResul ret = await AppUtilities.GetConnectedWS().Project_GetIniInfoAll();
                iniList = ret.oLista_PrjectIni;
                fieldList = ret.oLista_PrjectField;
                Incidencias = ret.oLista_PrjectIncid;
                // True only for a non-null, non-empty list. For example, a service answer with
                // zero incidents hides the incident choice.
                IncidenciaVisible = Incidencias != null && Incidencias.Count > 0;
            }
            catch (Exception ex)
            {
                AppUtilities.AddLog(ex);
            }
        }

        /// <summary>
        /// Builds one record from all ten slots, whether or not each slot is visible, then branches
        /// on the case-sensitive code in Tipo. "S" and "E" stamp a time and send the record. "R",
        /// "U" and "T" throw the record away and go to AbrirCerrar. Any other code, the empty
        /// string included, returns false without contacting the service.
        /// </summary>
        public async Task<bool> AddMarcajeTarea(string Tipo)
        {
            var oMarc = new Project_Marcaje();
            // With no logged-in user, Empresa and Trabajador keep their default values on the new
            // record.
            if (AppBase.gUsuario != null)
            {
                oMarc.Empresa = AppBase.gUsuario.Empresa;
                oMarc.Trabajador = AppBase.gUsuario.Trabajador;
            }

            // The same rule repeats for slots 2 to 10: a list slot sends the selected Id, or the
            // empty string when nothing is chosen, and a text slot sends its raw value.
            if (CampoCombo01)
            {
                oMarc.Campo1 = CampoSelected01 == null ? string.Empty : CampoSelected01.Id;
            }
            else
            {
                oMarc.Campo1 = CampoTextoValor01;
            }

            if (CampoCombo02)
            {
                oMarc.Campo2 = CampoSelected02 == null ? string.Empty : CampoSelected02.Id;
            }
            else
            {
                oMarc.Campo2 = CampoTextoValor02;
            }

            if (CampoCombo03)
            {
                oMarc.Campo3 = CampoSelected03 == null ? string.Empty : CampoSelected03.Id;
            }
            else
            {
                oMarc.Campo3 = CampoTextoValor03;
            }

            if (CampoCombo04)
            {
                oMarc.Campo4 = CampoSelected04 == null ? string.Empty : CampoSelected04.Id;
            }
            else
            {
                oMarc.Campo4 = CampoTextoValor04;
            }

            if (CampoCombo05)
            {
                oMarc.Campo5 = CampoSelected05 == null ? string.Empty : CampoSelected05.Id;
            }
            else
            {
                oMarc.Campo5 = CampoTextoValor05;
            }

            if (CampoCombo06)
            {
                oMarc.Campo6 = CampoSelected06 == null ? string.Empty : CampoSelected06.Id;
            }
            else
            {
                oMarc.Campo6 = CampoTextoValor06;
            }

            if (CampoCombo07)
            {
                oMarc.Campo7 = CampoSelected07 == null ? string.Empty : CampoSelected07.Id;
            }
            else
            {
                oMarc.Campo7 = CampoTextoValor07;
            }

            if (CampoCombo08)
            {
                oMarc.Campo8 = CampoSelected08 == null ? string.Empty : CampoSelected08.Id;
            }
            else
            {
                oMarc.Campo8 = CampoTextoValor08;
            }

            if (CampoCombo09)
            {
                oMarc.Campo9 = CampoSelected09 == null ? string.Empty : CampoSelected09.Id;
            }
            else
            {
                oMarc.Campo9 = CampoTextoValor09;
            }

            if (CampoCombo10)
            {
                oMarc.Campo10 = CampoSelected10 == null ? string.Empty : CampoSelected10.Id;
            }
            else
            {
                oMarc.Campo10 = CampoTextoValor10;
            }

            // The code is stored as given. It is read by the service only on the "S" and "E"
            // paths, because the other paths never send this record.
            oMarc.TipoMov = Tipo;
            if (IncidenciaSelected != null)
            {
                oMarc.IncidenciaId = IncidenciaSelected.Incidencia;
            }

            // "S" sets only the end time and "E" sets only the start time; the other stamp is
            // explicitly null. DateTime.Now is the device's local clock.
            if (Tipo == "S")
            {
                oMarc.FHInicial = null;
                oMarc.FHFinal = DateTime.Now;
                return await EnviarMarcaje(oMarc);
            }
            else if (Tipo == "E")
            {
                oMarc.FHInicial = DateTime.Now;
                oMarc.FHFinal = null;
                return await EnviarMarcaje(oMarc);
            }
            else if (Tipo == "R" || Tipo == "U" || Tipo == "T")
            {
                // AbrirCerrar works from the service's own task lists, so the slot values gathered
                // above play no part here.
                return await AbrirCerrar(Tipo);
            }
            return false;
        }

        /// <summary>
        /// Each code follows the same flow: fetch tasks of one kind, describe them with
        /// GetFullNameTarea, ask a yes/no question, and only on yes send the open or close request
        /// with the task ids. ok stays false when no task is found, when the user answers no, or
        /// when Tipo matches no branch; otherwise it is the service's answer. Exceptions from the
        /// service calls are not caught here and reach the caller.
        /// </summary>
        public async Task<bool> AbrirCerrar(string Tipo)
        {
            // Used as they are when no user is logged in: company 0 and an empty worker string.
            int _emp = 0;
            string _prod = "";
            bool ok = false;
            if (AppBase.gUsuario != null)
            {
                _emp = AppBase.gUsuario.Empresa;
                _prod = AppBase.gUsuario.Trabajador;
            }
            IxtaTec ws = AppUtilities.GetConnectedWS();
            List<Project_Marcaje> lista;
            if (Tipo == "R")
            {
                // "R" asks for the most recently closed task. Only lista[0] is shown and reopened,
                // even if the list holds more than one entry.
                lista = await ws.Project_LastTareaInfo(_emp, _prod, IxtaTec.GetLastTareaInfoTipoEnum.UltimatareaCerrada);
                if(lista == null || lista.Count == 0)
                {
                    AppUtilities.Mensajes_Error("No se han encontrado tareas.", "Error");
                }
                else
                {
                    string nombreTarea = GetFullNameTarea(lista[0]);
                    if(await AppUtilities.Mensajes_PreguntaSiNoAsync($"¿ Desea reabrir la siguiente tarea ?\n{nombreTarea}", "Brightline Labs"))
                    {
                        ok = await ws.Project_OpenCloseTarea(_emp, _prod, IxtaTec.GetLastTareaInfoTipoEnum.UltimatareaCerrada, lista[0].Id.ToString());
                    }
                }
            }
            else if (Tipo == "U")
            {
                
                // "U" mirrors "R" for the most recently open task: it shows the first entry and
                // closes only that one.
                lista = await ws.Project_LastTareaInfo(_emp, _prod, IxtaTec.GetLastTareaInfoTipoEnum.UltimaTareaAbierta);
                if (lista == null || lista.Count == 0)
                {
                    AppUtilities.Mensajes_Error("No se han encontrado tareas.", "Error");
                }
                else
                {
                    string nombreTarea = GetFullNameTarea(lista[0]);
                    if (await AppUtilities.Mensajes_PreguntaSiNoAsync($"¿ Desea cerrar la siguiente tarea ?\n{nombreTarea}", "Brightline Labs"))
                    {
                        ok = await ws.Project_OpenCloseTarea(_emp, _prod, IxtaTec.GetLastTareaInfoTipoEnum.UltimaTareaAbierta, lista[0].Id.ToString());
                    }
                }
            }
            else if (Tipo == "T")
            {
                
                // "T" lists every open task, one name per line, and closes them all in one call
                // after a single confirmation.
                lista = await ws.Project_LastTareaInfo(_emp, _prod, IxtaTec.GetLastTareaInfoTipoEnum.TodasTareasAbiertas);
                if (lista == null || lista.Count == 0)
                {
                    AppUtilities.Mensajes_Error("No se han encontrado tareas.", "Error");
                }
                else
                {
                    StringBuilder sbTareas = new StringBuilder();
                    foreach (var item in lista)
                    {
                        sbTareas.AppendLine(GetFullNameTarea(item));
                    }

                    if (await AppUtilities.Mensajes_PreguntaSiNoAsync($"¿ Desea cerrar la(s) siguiente(s) tarea(s) ?\n{sbTareas.ToString()}", "Brightline Labs"))
                    {
                        // The ids are joined with commas. For example, tasks with ids 12 and 15
                        // give "12,15", sent in the same order the service returned them.
                        ok = await ws.Project_OpenCloseTarea(_emp, _prod, IxtaTec.GetLastTareaInfoTipoEnum.TodasTareasAbiertas
                            , string.Join(",", lista.Select(x => x.Id.ToString()).ToArray()));
                    }

                }
            }



            return ok;
        }

        /// <summary>
        /// Returns true on every path, including a GPS failure that skips the send and a rejection
        /// by the service. Callers must therefore read IsEnvioError and TextolblInfo to learn the
        /// outcome. Exceptions outside the inner send block are logged and also end in true.
        /// </summary>
        private async Task<bool> EnviarMarcaje(Project_Marcaje oMarc)
        {
            try
            {
                bool obligarGPS = AppBase.bObligarGPS;
                IsEnvioError = false;
                if (obligarGPS)
                {
                    // When GPS is required and the last position is in error, one refresh is
                    // attempted before giving up.
                    if (AppBase.bErrorPosicion)
                    {
                        await AppUtilities.Refresh_posicion();
                        // Checked again after the refresh. If the position is still in error,
                        // nothing is sent and ErrorPosGPS, formatted with an empty argument,
                        // becomes the position text.
                        if (AppBase.bErrorPosicion)
                        {
                            TextolblPosicion = String.Format(AppResources.ErrorPosGPS, "");
                            IsEnvioError = true;
                        }
                    }
                }
                if (!IsEnvioError)
                {
                    if (obligarGPS)
                    {
                        // Uses the last coordinates held in AppBase, which the refresh above may
                        // have just updated.
                        oMarc.Latitud = AppBase.LastLatitud;
                        oMarc.Longitud = AppBase.LastLongitud;
                    }
                    else
                    {
                        // Without required GPS both coordinates are 9999. That value fails the
                        // Longitud < 100 test below, so the position label is cleared instead of
                        // showing them.
                        oMarc.Latitud = 9999;
                        oMarc.Longitud = 9999;
                    }

                    string tipo = AppResources.Marcaje;

                    try
                    {
                        var ret = await AppUtilities.GetConnectedWS().UpdateMarcaje(oMarc);
                        // Key reports success. Value goes into the success message together with
                        // the resource text held in tipo.
                        if (ret.Key)
                        {
                            TextolblInfo = String.Format(AppResources.MarcajeCreadoOk, tipo, ret.Value);
                            ForeColorlblInfo = Color.Green;
                        }
                        else
                        {
                            // A false Key is raised as an exception so that it lands in the
                            // generic catch below, which logs it and shows red error text. The
                            // message built here reaches only the log.
                            throw new Exception(String.Format(AppResources.MarcajeCreadoError, tipo.ToLower()));
                        }
                    }
                    catch (NotLoggedException)
                    {
                        // Caught before the generic handler because it is the more specific type.
                        // It redirects to login and leaves TextolblInfo and its colour as they
                        // were.
                        AppUtilities.GoToLogin(false);
                    }
                    catch (Exception ex)
                    {
                        TextolblInfo = String.Format("Error al crear el {0}", tipo.ToLower());
                        ForeColorlblInfo = Color.Red;
                        AppUtilities.AddLog(ex);
                    }
                    // Runs after every send outcome, the login redirect included. For example,
                    // with latitude 40.4 and longitude -3.7 the label shows both values, while
                    // 9999 clears it.
                    if (oMarc.Longitud < 100)
                    {
                        TextolblPosicion = $"{AppResources.Latitud}: {oMarc.Latitud}; {AppResources.Longitud}: {oMarc.Longitud}";
                    }
                    else
                    {
                        TextolblPosicion = "";
                    }
                }
            }
            catch (Exception ex)
            {
                AppUtilities.AddLog(ex);
            }
            return true;
        }

        /// <summary>
        /// Builds a dash-separated name from the slot values of m and stops at the first slot that
        /// is empty or has no matching entry in fieldList. For example, Campo1 "A" matching "Work"
        /// for slot 1, Campo2 "B" matching "Phase" for slot 2, and an empty Campo3 build
        /// "-Work-Phase", which is returned as "Work-Phase". A null m or an unmatched Campo1 gives
        /// an empty string.
        /// </summary>
        private string GetFullNameTarea(Project_Marcaje m)
        {
            Project_Field f;
            StringBuilder sb = new StringBuilder();
            // The delegate appends to the shared sb and returns false to end the chain. f is
            // captured and overwritten on each call, which matters only inside this method.
            Func<int, string, bool> fillStringValue = (NumC, c1) => {
                if (String.IsNullOrWhiteSpace(c1))
                {
                    return false;
                }
                // FirstOrDefault means that duplicate pairs of slot number and Id resolve to the
                // first one in fieldList order.
                f = fieldList.Where(x => x.Campo == NumC && x.Id == c1).FirstOrDefault();
                if (f == null)
                {
                    return false;
                }
                sb.Append("-").Append(f.Descripcion);
                return true;
            };
            string valorCampo = null;
            // Starts true, but the first slot is always tried when m is non-null; each later slot
            // is tried only while every earlier one matched.
            bool bEnc = true;
            if (m != null)
            {
                valorCampo = m.Campo1;
                bEnc = fillStringValue(1, valorCampo);
                if (bEnc)
                {
                    valorCampo = m.Campo2;
                    bEnc = fillStringValue(2, valorCampo);
                }
                if (bEnc)
                {
                    valorCampo = m.Campo3;
                    bEnc = fillStringValue(3, valorCampo);
                }
                if (bEnc)
                {
                    valorCampo = m.Campo4;
                    bEnc = fillStringValue(4, valorCampo);
                }
                if (bEnc)
                {
                    valorCampo = m.Campo5;
                    bEnc = fillStringValue(5, valorCampo);
                }
                if (bEnc)
                {
                    valorCampo = m.Campo6;
                    bEnc = fillStringValue(6, valorCampo);
                }
                if (bEnc)
                {
                    valorCampo = m.Campo7;
                    bEnc = fillStringValue(7, valorCampo);
                }
                if (bEnc)
                {
                    valorCampo = m.Campo8;
                    bEnc = fillStringValue(8, valorCampo);
                }
                if (bEnc)
                {
                    valorCampo = m.Campo9;
                    bEnc = fillStringValue(9, valorCampo);
                }
                if (bEnc)
                {
                    valorCampo = m.Campo10;
                    bEnc = fillStringValue(10, valorCampo);
                }
            }
            if (sb.ToString().Length > 0)
            {
                // Substring(1) removes the leading dash that the first appended name brought in.
                return sb.ToString().Substring(1);
            }
            return string.Empty;
        }

        /// <summary>
        /// Copies one slot's configuration into its five bound properties, raising five change
        /// notifications. A slot number outside 1 to 10 matches no case and is silently ignored.
        /// The selected entry and the typed value of the slot are not reset, so earlier input stays
        /// in place when a slot is reconfigured.
        /// </summary>
        public void SetDatosCampo(int Campo, bool Visible, string Texto, bool EsCampoCombo, int MaxLenght, ObservableCollection<Project_Field> Lista = null)
        {
            switch (Campo)
            {
                case 1:
                    CampoVisible01 = Visible;
                    CampoTexto01 = Texto;
                    CampoCombo01 = EsCampoCombo;
                    CampoMaxLen01 = MaxLenght;
                    // A null list is replaced with a new empty collection, so a picker bound to
                    // CampoDatos01 never sees null. The same rule holds for every case below.
                    if (Lista == null)
                        CampoDatos01 = new ObservableCollection<Project_Field>();
                    else
                        CampoDatos01 = Lista;
                    break;
                case 2:
                    CampoVisible02 = Visible;
                    CampoTexto02 = Texto;
                    CampoCombo02 = EsCampoCombo;
                    CampoMaxLen02 = MaxLenght;
                    if (Lista == null)
                        CampoDatos02 = new ObservableCollection<Project_Field>();
                    else
                        CampoDatos02 = Lista;
                    break;
                case 3:
                    CampoVisible03 = Visible;
                    CampoTexto03 = Texto;
                    CampoCombo03 = EsCampoCombo;
                    CampoMaxLen03 = MaxLenght;
                    if (Lista == null)
                        CampoDatos03 = new ObservableCollection<Project_Field>();
                    else
                        CampoDatos03 = Lista;
                    break;
                case 4:
                    CampoVisible04 = Visible;
                    CampoTexto04 = Texto;
                    CampoCombo04 = EsCampoCombo;
                    CampoMaxLen04 = MaxLenght;
                    if (Lista == null)
                        CampoDatos04 = new ObservableCollection<Project_Field>();
                    else
                        CampoDatos04 = Lista;
                    break;
                case 5:
                    CampoVisible05 = Visible;
                    CampoTexto05 = Texto;
                    CampoCombo05 = EsCampoCombo;
                    CampoMaxLen05 = MaxLenght;
                    if (Lista == null)
                        CampoDatos05 = new ObservableCollection<Project_Field>();
                    else
                        CampoDatos05 = Lista;
                    break;
                case 6:
                    CampoVisible06 = Visible;
                    CampoTexto06 = Texto;
                    CampoCombo06 = EsCampoCombo;
                    CampoMaxLen06 = MaxLenght;
                    if (Lista == null)
                        CampoDatos06 = new ObservableCollection<Project_Field>();
                    else
                        CampoDatos06 = Lista;
                    break;
                case 7:
                    CampoVisible07 = Visible;
                    CampoTexto07 = Texto;
                    CampoCombo07 = EsCampoCombo;
                    CampoMaxLen07 = MaxLenght;
                    if (Lista == null)
                        CampoDatos07 = new ObservableCollection<Project_Field>();
                    else
                        CampoDatos07 = Lista;
                    break;
                case 8:
                    CampoVisible08 = Visible;
                    CampoTexto08 = Texto;
                    CampoCombo08 = EsCampoCombo;
                    CampoMaxLen08 = MaxLenght;
                    if (Lista == null)
                        CampoDatos08 = new ObservableCollection<Project_Field>();
                    else
                        CampoDatos08 = Lista;
                    break;
                case 9:
                    CampoVisible09 = Visible;
                    CampoTexto09 = Texto;
                    CampoCombo09 = EsCampoCombo;
                    CampoMaxLen09 = MaxLenght;
                    if (Lista == null)
                        CampoDatos09 = new ObservableCollection<Project_Field>();
                    else
                        CampoDatos09 = Lista;
                    break;
                case 10:
                    CampoVisible10 = Visible;
                    CampoTexto10 = Texto;
                    CampoCombo10 = EsCampoCombo;
                    CampoMaxLen10 = MaxLenght;
                    if (Lista == null)
                        CampoDatos10 = new ObservableCollection<Project_Field>();
                    else
                        CampoDatos10 = Lista;
                    break;
            }
        }
    }
}
