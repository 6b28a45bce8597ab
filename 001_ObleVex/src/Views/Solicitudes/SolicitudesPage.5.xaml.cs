using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ObleVex.ViewModels.Solicitudes;
using ObleVex.Forms.Resx;
using Acr.UserDialogs;

namespace ObleVex.Views.Solicitudes
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class SolicitudesPage : ContentPage
	{
		public SolicitudesPage ()
		{
			InitializeComponent ();
		}

		/// <summary>
		/// Builds one card for the list. Every text, colour and image comes from a binding, so the
		/// item type must expose Nombre, FechaText, EstadoText, TipoText, GetApplyDate, Mensaje,
		/// EstadoImageSource, CantidadElementosText/Color, DiasFaltanText/Color and ColorFondo.
		/// </summary>
		private ViewCell CreateSolicitudCell ()
		{
			var darkBlue = Color.FromHex ("#023366");

			// Rows 0-3 and 5 have fixed heights and only row 4 (the message) is auto-sized, so the
			// card grows with the message alone. Column widths are star weights summing to 100, so
			// 15/50/15/20 are percentages of the card width.
			var grid = new Grid
			{
				HorizontalOptions = LayoutOptions.FillAndExpand,
				RowSpacing = 0,
				RowDefinitions =
				{
					new RowDefinition { Height = new GridLength (25) },
					new RowDefinition { Height = new GridLength (12) },
					new RowDefinition { Height = new GridLength (18) },
					new RowDefinition { Height = new GridLength (18) },
					new RowDefinition (),
					new RowDefinition { Height = new GridLength (12) }
				},
				ColumnDefinitions =
				{
					new ColumnDefinition { Width = new GridLength (15, GridUnitType.Star) },
					new ColumnDefinition { Width = new GridLength (50, GridUnitType.Star) },
					new ColumnDefinition { Width = new GridLength (15, GridUnitType.Star) },
					new ColumnDefinition { Width = new GridLength (20, GridUnitType.Star) }
				}
			};

			var nombreLabel = CreateCellLabel (0, 0, 2, NamedSize.Small, LayoutOptions.Start);
			nombreLabel.TextColor = Color.DarkGreen;
			// The name spans rows 0 and 1 on the left, so the date (row 0) and status (row 1) sit
			// stacked beside it in columns 2-3.
			Grid.SetRowSpan (nombreLabel, 2);
			nombreLabel.SetBinding (Label.TextProperty, "Nombre");
			grid.Children.Add (nombreLabel);

			var fechaLabel = CreateCellLabel (0, 2, 2, NamedSize.Micro, LayoutOptions.End);
			fechaLabel.TextColor = Color.Gray;
			fechaLabel.SetBinding (Label.TextProperty, "FechaText");
			grid.Children.Add (fechaLabel);

			var estadoLabel = CreateCellLabel (1, 2, 2, NamedSize.Micro, LayoutOptions.End);
			estadoLabel.TextColor = Color.Gray;
			estadoLabel.FontAttributes = FontAttributes.Italic;
			estadoLabel.Margin = new Thickness (0, 0, 3, 0);
			estadoLabel.SetBinding (Label.TextProperty, "EstadoText");
			grid.Children.Add (estadoLabel);

			var tipoCaption = CreateCellLabel (2, 0, 1, NamedSize.Small, LayoutOptions.StartAndExpand);
			tipoCaption.Text = AppResources.TipoText;
			tipoCaption.TextColor = darkBlue;
			grid.Children.Add (tipoCaption);

			var tipoLabel = CreateCellLabel (2, 1, 2, NamedSize.Small, LayoutOptions.StartAndExpand);
			tipoLabel.TextColor = darkBlue;
			tipoLabel.SetBinding (Label.TextProperty, "TipoText");
			grid.Children.Add (tipoLabel);

			var fechaCaption = CreateCellLabel (3, 0, 1, NamedSize.Small, LayoutOptions.StartAndExpand);
			fechaCaption.Text = AppResources.FechaText;
			fechaCaption.TextColor = darkBlue;
			grid.Children.Add (fechaCaption);

			var applyDateLabel = CreateCellLabel (3, 1, 2, NamedSize.Small, LayoutOptions.StartAndExpand);
			applyDateLabel.TextColor = darkBlue;
			applyDateLabel.SetBinding (Label.TextProperty, "GetApplyDate");
			grid.Children.Add (applyDateLabel);

			var mensajeLabel = CreateCellLabel (4, 0, 4, NamedSize.Small, LayoutOptions.StartAndExpand);
			mensajeLabel.TextColor = Color.Black;
			mensajeLabel.SetBinding (Label.TextProperty, "Mensaje");
			grid.Children.Add (mensajeLabel);

			var estadoImage = new Image
			{
				HorizontalOptions = LayoutOptions.End,
				VerticalOptions = LayoutOptions.Center,
				Margin = new Thickness (0, 0, 2, 0)
			};
			// The status icon shares rows 2-3 with the type and date lines. It stays in column 3
			// because those labels span only columns 1-2.
			Grid.SetRow (estadoImage, 2);
			Grid.SetColumn (estadoImage, 3);
			Grid.SetRowSpan (estadoImage, 2);
			estadoImage.SetBinding (Image.SourceProperty, "EstadoImageSource");
			grid.Children.Add (estadoImage);

			var cantidadLabel = CreateCellLabel (5, 0, 2, NamedSize.Micro, LayoutOptions.Start);
			cantidadLabel.SetBinding (Label.TextColorProperty, "CantidadElementosColor");
			cantidadLabel.SetBinding (Label.TextProperty, "CantidadElementosText");
			grid.Children.Add (cantidadLabel);

			var diasLabel = CreateCellLabel (5, 2, 2, NamedSize.Micro, LayoutOptions.End);
			diasLabel.SetBinding (Label.TextColorProperty, "DiasFaltanColor");
			diasLabel.SetBinding (Label.TextProperty, "DiasFaltanText");
			grid.Children.Add (diasLabel);

			var frame = new Frame
			{
				CornerRadius = 10,
				HorizontalOptions = LayoutOptions.FillAndExpand,
				HasShadow = true,
				OutlineColor = darkBlue,
				Padding = new Thickness (10),
				Margin = new Thickness (5),
				Content = grid
			};
			// The background is bound per item, so it overrides any fixed card colour.
			frame.SetBinding (VisualElement.BackgroundColorProperty, "ColorFondo");

			var cell = new ViewCell { View = frame };
			// The handler is wired on every cell, so it runs each time the cell is given or reused
			// for an item.
			cell.BindingContextChanged += ViewCell_BindingContextChanged;
			return cell;
		}

		private static Label CreateCellLabel (int row, int column, int columnSpan, NamedSize fontSize, LayoutOptions horizontalOptions)
		{
			var label = new Label
			{
				FontSize = Device.GetNamedSize (fontSize, typeof (Label)),
				HorizontalOptions = horizontalOptions
			};
			Grid.SetRow (label, row);
			Grid.SetColumn (label, column);
			// Grid's default span is 1, so a span is set only when wider.
			if (columnSpan > 1)
				Grid.SetColumnSpan (label, columnSpan);
			return label;
		}
	}
}
