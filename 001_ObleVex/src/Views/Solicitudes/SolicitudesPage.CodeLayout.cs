/*
 * Builds the requests page in code. The top area is a filter grid with a start date, a state
 * picker and a worker-name entry. Below it is a list whose row template is chosen per item between
 * supervisor and worker layouts, followed by a row of image buttons. Controls bind to a
 * SolicitudesVM. Handlers cast BindingContext back to it, push filter values, clear or reload the
 * list, or act on the selected request through popups or the MasterDetailPage's Detail navigation
 * page.
 */
using System;
using System.ComponentModel;
using ObleVex.Forms.Resx;
using ObleVex.Services.Rest;
using ObleVex.Utilities;
using ObleVex.ViewModels;
using ObleVex.ViewModels.Solicitudes;
using ObleVex.Views.Popup;
using Rg.Plugins.Popup.Services;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Solicitudes
{
    [DesignTimeVisible(false)]
    public partial class SolicitudesPage : ContentPage
    {
        /// <summary>
        /// Filter grid laid out as three rows of 55, 45 and 45 units over three equal star columns.
        /// </summary>
        private Grid oGridButtons;
        private DatePicker fechaIni;
        private Image imgTipoBusqueda;
        private Picker cboEstados;
        private Entry txtTrabajador;
        private ScrollView scrollSolicitudes;
        private ListView lstSolicitudes;
        private Image btnAceptarSolicitud;
        private Image btnCancelarSolicitud;
        private Image btnReplicarSolicitud;
        private Image btnRespuestasSolicitud;
        private Image btnNuevaSolicitud;

        public SolicitudesPage()
        {
            InitializeComponent();
            // Replaces the view model assigned inside InitializeComponent, so the bindings and
            // handlers work against this second instance.
            this.BindingContext = new SolicitudesVM();
        }

        private void InitializeComponent()
        {
            // Recursos: plantillas de fila para supervisor y trabajador, y el selector que las elige
            this.Resources = new ResourceDictionary();

            var supervisorLoader = new SupervisorTemplateLoader { root = this };
            var supervisorTemplate = new DataTemplate(supervisorLoader.LoadDataTemplate);
            supervisorLoader.parentValues = new object[] { supervisorTemplate, this.Resources, this };
            this.Resources.Add("supervisorTemplate", supervisorTemplate);

            var trabajadorLoader = new TrabajadorTemplateLoader { root = this };
            var trabajadorTemplate = new DataTemplate(trabajadorLoader.LoadDataTemplate);
            trabajadorLoader.parentValues = new object[] { trabajadorTemplate, this.Resources, this };
            this.Resources.Add("trabajadorTemplate", trabajadorTemplate);

            var templateSelector = new SolicitudesTemplateSelector
            {
                SupervisorDataTemplate = supervisorTemplate,
                TrabajadorDataTemplate = trabajadorTemplate
            };
            this.Resources.Add("solicitudesTemplateSel", templateSelector);

            this.SetBinding(Page.TitleProperty, "Title");
            this.BindingContext = new SolicitudesVM();

            var stackPrincipal = new StackLayout
            {
                Orientation = StackOrientation.Vertical,
                Spacing = 2,
                HorizontalOptions = LayoutOptions.FillAndExpand,
                VerticalOptions = LayoutOptions.FillAndExpand,
                Padding = new Thickness(25, 10)
            };

            // Filtros
            oGridButtons = new Grid
            {
                HorizontalOptions = LayoutOptions.FillAndExpand,
                VerticalOptions = LayoutOptions.Start,
                ColumnSpacing = 0,
                RowSpacing = 0
            };
            oGridButtons.RowDefinitions.Add(new RowDefinition { Height = new GridLength(55) });
            oGridButtons.RowDefinitions.Add(new RowDefinition { Height = new GridLength(45) });
            oGridButtons.RowDefinitions.Add(new RowDefinition { Height = new GridLength(45) });
            oGridButtons.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            oGridButtons.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            oGridButtons.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });

            var lblFechaInicial = new Label
            {
                Text = AppResources.FechaInicial,
                TextColor = Color.Gray,
                FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Label)),
                VerticalOptions = LayoutOptions.Center
            };
            Grid.SetRow(lblFechaInicial, 0);
            Grid.SetColumn(lblFechaInicial, 0);
            oGridButtons.Children.Add(lblFechaInicial);

            fechaIni = new DatePicker { Format = "dd/MM/yyyy" };
            Grid.SetRow(fechaIni, 0);
            Grid.SetColumn(fechaIni, 1);
            fechaIni.DateSelected += FechaIni_DateSelected;
            fechaIni.SetBinding(DatePicker.DateProperty, "FechaIni", BindingMode.TwoWay);
            oGridButtons.Children.Add(fechaIni);

            imgTipoBusqueda = new Image
            {
                Source = ImageSource.FromFile("preview.png"),
                WidthRequest = 60,
                HorizontalOptions = LayoutOptions.EndAndExpand
            };
            Grid.SetRow(imgTipoBusqueda, 0);
            Grid.SetColumn(imgTipoBusqueda, 2);
            var tapTipoBusqueda = new TapGestureRecognizer();
            tapTipoBusqueda.SetBinding(TapGestureRecognizer.CommandProperty, "BtnTodasCommand");
            imgTipoBusqueda.GestureRecognizers.Add(tapTipoBusqueda);
            oGridButtons.Children.Add(imgTipoBusqueda);

            var lblFiltroEstados = new Label
            {
                Text = AppResources.FiltroEstados,
                TextColor = Color.Gray,
                FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Label)),
                VerticalOptions = LayoutOptions.Center
            };
            Grid.SetRow(lblFiltroEstados, 1);
            Grid.SetColumn(lblFiltroEstados, 0);
            oGridButtons.Children.Add(lblFiltroEstados);

            cboEstados = new Picker { HorizontalOptions = LayoutOptions.FillAndExpand };
            Grid.SetRow(cboEstados, 1);
            Grid.SetColumn(cboEstados, 1);
            Grid.SetColumnSpan(cboEstados, 2);
            cboEstados.SetBinding(Picker.ItemsSourceProperty, "Estados");
            cboEstados.SetBinding(Picker.SelectedItemProperty, "EstadoSelected", BindingMode.TwoWay);
            cboEstados.SelectedIndexChanged += cboEstados_SelectedIndexChanged;
            oGridButtons.Children.Add(cboEstados);

            txtTrabajador = new Entry { Placeholder = AppResources.FiltroNombreTrabajador };
            Grid.SetRow(txtTrabajador, 2);
            Grid.SetColumn(txtTrabajador, 0);
            Grid.SetColumnSpan(txtTrabajador, 3);
            txtTrabajador.SetBinding(Entry.TextProperty, "Filtro", BindingMode.TwoWay);
            txtTrabajador.TextChanged += txtTrabajador_TextChanged;
            txtTrabajador.SetBinding(VisualElement.IsVisibleProperty, "FiltroTrabVisible");
            oGridButtons.Children.Add(txtTrabajador);

            stackPrincipal.Children.Add(oGridButtons);

            // Lista de solicitudes
            scrollSolicitudes = new ScrollView
            {
                HorizontalOptions = LayoutOptions.FillAndExpand,
                VerticalOptions = LayoutOptions.FillAndExpand,
                Margin = new Thickness(2, 0)
            };

            lstSolicitudes = new ListView
            {
                ItemTemplate = templateSelector,
                HasUnevenRows = true,
                RowHeight = -1,
                HorizontalOptions = LayoutOptions.FillAndExpand,
                VerticalOptions = LayoutOptions.FillAndExpand,
                SeparatorVisibility = SeparatorVisibility.None
            };
            lstSolicitudes.SetBinding(ListView.ItemsSourceProperty, "SolicitudesList");
            lstSolicitudes.SetBinding(ListView.SelectedItemProperty, "SolicitudSelected", BindingMode.TwoWay);
            lstSolicitudes.ItemSelected += LstSolicitudes_ItemSelected;

            scrollSolicitudes.Content = lstSolicitudes;
            stackPrincipal.Children.Add(scrollSolicitudes);

            // Botones de acciones
            var layoutAcciones = new AbsoluteLayout { HeightRequest = 50 };

            btnAceptarSolicitud = new Image();
            btnAceptarSolicitud.SetBinding(Image.SourceProperty, "img1");
            AbsoluteLayout.SetLayoutBounds(btnAceptarSolicitud, new Rectangle(-0.1, 0.8, 0.33, 2));
            AbsoluteLayout.SetLayoutFlags(btnAceptarSolicitud, AbsoluteLayoutFlags.All);
            btnAceptarSolicitud.SetBinding(VisualElement.IsVisibleProperty, "BtnAceptarVisible");
            var tapAceptar = new TapGestureRecognizer();
            tapAceptar.Tapped += BtnAceptarSolicitud_Tapped;
            btnAceptarSolicitud.GestureRecognizers.Add(tapAceptar);
            layoutAcciones.Children.Add(btnAceptarSolicitud);

            btnCancelarSolicitud = new Image();
            btnCancelarSolicitud.SetBinding(Image.SourceProperty, "img2");
            AbsoluteLayout.SetLayoutBounds(btnCancelarSolicitud, new Rectangle(0.2, 0.8, 0.33, 2));
            AbsoluteLayout.SetLayoutFlags(btnCancelarSolicitud, AbsoluteLayoutFlags.All);
            btnCancelarSolicitud.SetBinding(VisualElement.IsVisibleProperty, "BtnCancelVisible");
            var tapCancelar = new TapGestureRecognizer();
            tapCancelar.Tapped += BtnCancelarSolicitud_Tapped;
            btnCancelarSolicitud.GestureRecognizers.Add(tapCancelar);
            layoutAcciones.Children.Add(btnCancelarSolicitud);

            btnReplicarSolicitud = new Image();
            btnReplicarSolicitud.SetBinding(Image.SourceProperty, "img3");
            AbsoluteLayout.SetLayoutBounds(btnReplicarSolicitud, new Rectangle(0.5, 0.8, 0.33, 2));
            AbsoluteLayout.SetLayoutFlags(btnReplicarSolicitud, AbsoluteLayoutFlags.All);
            btnReplicarSolicitud.SetBinding(VisualElement.IsVisibleProperty, "BtnReplicarVisible");
            var tapReplicar = new TapGestureRecognizer();
            tapReplicar.Tapped += BtnReplicarSolicitud_Tapped;
            btnReplicarSolicitud.GestureRecognizers.Add(tapReplicar);
            layoutAcciones.Children.Add(btnReplicarSolicitud);

            btnRespuestasSolicitud = new Image();
            btnRespuestasSolicitud.SetBinding(Image.SourceProperty, "img4");
            AbsoluteLayout.SetLayoutBounds(btnRespuestasSolicitud, new Rectangle(0.8, 0.8, 0.33, 2));
            AbsoluteLayout.SetLayoutFlags(btnRespuestasSolicitud, AbsoluteLayoutFlags.All);
            btnRespuestasSolicitud.SetBinding(VisualElement.IsVisibleProperty, "BtnRespuestaVisible");
            var tapRespuestas = new TapGestureRecognizer();
            tapRespuestas.Tapped += BtnRespuestasSolicitud_Tapped;
            btnRespuestasSolicitud.GestureRecognizers.Add(tapRespuestas);
            layoutAcciones.Children.Add(btnRespuestasSolicitud);

            btnNuevaSolicitud = new Image();
            btnNuevaSolicitud.SetBinding(Image.SourceProperty, "img5");
            AbsoluteLayout.SetLayoutBounds(btnNuevaSolicitud, new Rectangle(1.1, 0.8, 0.33, 2));
            AbsoluteLayout.SetLayoutFlags(btnNuevaSolicitud, AbsoluteLayoutFlags.All);
            btnNuevaSolicitud.SetBinding(VisualElement.IsVisibleProperty, "BtnNuevaVisible", BindingMode.TwoWay);
            var tapNueva = new TapGestureRecognizer();
            tapNueva.Tapped += BtnNuevaSolicitud_Tapped;
            btnNuevaSolicitud.GestureRecognizers.Add(tapNueva);
            layoutAcciones.Children.Add(btnNuevaSolicitud);

            stackPrincipal.Children.Add(layoutAcciones);

            this.Content = stackPrincipal;
        }


        /*
        * Evento que carga las solicitudes cuando cambia la fecha inicial.
        * 
        **/
        private void FechaIni_DateSelected(object sender, DateChangedEventArgs e)
        {
            ((SolicitudesVM)this.BindingContext).FechaIni = fechaIni.Date;
            ((SolicitudesVM)this.BindingContext).GetSolicitudes(false, false);
        }


        private void BtnNuevaSolicitud_Tapped(object sender, EventArgs e)
        {
            // Opens the photo popup in request mode, animated, instead of navigating to a page.
            PopupNavigation.Instance.PushAsync(new PicTomarFoto(TipoImagenToken.Solicitud), true);
        }


        private void BtnCancelarSolicitud_Tapped(object sender, EventArgs e)
        {
            ((SolicitudesVM)this.BindingContext).CancelarSolicitud(true);
        }


        private async void BtnRespuestasSolicitud_Tapped(object sender, EventArgs e)
        {
            // Navigates only when a request is selected and has an ID; otherwise the tap does
            // nothing.
            if (((SolicitudesVM)this.BindingContext).SolicitudSelected != null && ((SolicitudesVM)this.BindingContext).SolicitudSelected.SolicitudID.HasValue)
            {
                var pg = new ResAdminPage(((SolicitudesVM)this.BindingContext).SolicitudSelected.SolicitudID.ToString());
                ((NavigationPage)(((MasterDetailPage)Application.Current.MainPage).Detail)).PushAsync(pg);
            }
        }


        private void BtnAceptarSolicitud_Tapped(object sender, EventArgs e)
        {
            ((SolicitudesVM)this.BindingContext).AceptarSolicitud(true);
        }

        private void BtnReplicarSolicitud_Tapped(object sender, EventArgs e)
        {
            // Passes the selected request's ID as text to the date popup used for replicating it.
            PicFechasRepSolicitud pop = new PicFechasRepSolicitud(((SolicitudesVM)BindingContext).SolicitudSelected.SolicitudID.ToString());
            PopupNavigation.Instance.PushAsync(pop);
        }

        /// <summary>
        /// Clears the list and the name filter without reloading. Through the TwoWay binding, the
        /// empty Filtro fires TextChanged with length 0, which stays below the reload threshold.
        /// </summary>
        private void cboEstados_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (cboEstados.SelectedItem != null)
            {
                ((SolicitudesVM)BindingContext).EstadoSelected = ((EstadoCbo)cboEstados.SelectedItem);
            } else
            {
                ((SolicitudesVM)BindingContext).EstadoSelected = null;
            }
            ((SolicitudesVM)BindingContext).SolicitudesList.Clear();
            ((SolicitudesVM)BindingContext).Filtro = "";
        }

        private void txtTrabajador_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Reloads only from three characters on: "Ana" reloads, "An" leaves the list
            // unchanged.
            if (txtTrabajador.Text.Length >= 3)
            {
                ((SolicitudesVM)this.BindingContext).SolicitudesList.Clear();
                ((SolicitudesVM)this.BindingContext).GetSolicitudes(false, false);
            }
        }
    }
}
