using System.ComponentModel;
using Acr.UserDialogs;
using ObleVex.Abstractions;
using ObleVex.Data;
using ObleVex.Forms.Resx;
using ObleVex.Models;
using ObleVex.Utilities;
using ObleVex.ViewModels;
using ObleVex.ViewModels.Solicitudes;
using ObleVex.Views.Solicitudes;
using UtilitiesLayer;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Solicitudes
{
    [DesignTimeVisible(false)]
    public partial class SolicitudesPage : ContentPage
    {
        /// <summary>
        /// Shared by every card: used as the frame border and as the text colour of the titles and
        /// the type, date and assignee values.
        /// </summary>
        private static readonly Color TextoColor = Color.FromHex("#023366");

        /// <summary>
        /// Builds one card as a template; values come from bindings on the item set as the cell's
        /// binding context, so one method serves every row.
        /// </summary>
        private ViewCell CreateSolicitudCell()
        {
            var cell = new ViewCell();
            // Subscribed before any binding context is set, so the handler also runs when the cell
            // first receives its item and each time it is reused for another item.
            cell.BindingContextChanged += ViewCell_BindingContextChanged;

            var frame = new Frame
            {
                CornerRadius = 10f,
                HorizontalOptions = LayoutOptions.FillAndExpand,
                HasShadow = true,
                BorderColor = TextoColor,
                Padding = new Thickness(10),
                Margin = new Thickness(5)
            };
            // The background is bound per item rather than fixed, so every card can show its own
            // request colour.
            frame.SetBinding(VisualElement.BackgroundColorProperty, "ColorFondo");

            var grid = new Grid
            {
                HorizontalOptions = LayoutOptions.FillAndExpand,
                RowSpacing = 0
            };
            // Fixed row heights, in order: date, status, type, date, assignee, message, counters.
            // Only row 5 (the message) has auto height, so a long message makes just that card
            // taller.
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(25) });
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(12) });
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(18) });
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(18) });
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(18) });
            grid.RowDefinitions.Add(new RowDefinition());
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(12) });
            // Star widths add up to 100, so the columns take 15%, 50%, 15% and 20% of the card's
            // width.
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(15, GridUnitType.Star) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(50, GridUnitType.Star) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(15, GridUnitType.Star) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(20, GridUnitType.Star) });

            // Named sizes differ by platform, so they are read once here and reused for all the
            // small labels.
            double micro = Device.GetNamedSize(NamedSize.Micro, typeof(Label));
            double small = Device.GetNamedSize(NamedSize.Small, typeof(Label));

            var fechaLabel = new Label
            {
                TextColor = Color.Gray,
                FontSize = micro,
                HorizontalOptions = LayoutOptions.End
            };
            fechaLabel.SetBinding(Label.TextProperty, "FechaText");
            // Columns 2 and 3 together: the date and the status sit right-aligned over the status
            // icon column.
            AddToGrid(grid, fechaLabel, 0, 2, 2);

            var estadoLabel = new Label
            {
                TextColor = Color.Gray,
                FontSize = micro,
                HorizontalOptions = LayoutOptions.End,
                FontAttributes = FontAttributes.Italic,
                Margin = new Thickness(0, 0, 3, 0)
            };
            estadoLabel.SetBinding(Label.TextProperty, "EstadoText");
            AddToGrid(grid, estadoLabel, 1, 2, 2);

            var tipoTitulo = new Label
            {
                Text = AppResources.TipoText,
                TextColor = TextoColor,
                FontSize = small,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            AddToGrid(grid, tipoTitulo, 2, 0, 1);

            var tipoLabel = new Label
            {
                TextColor = TextoColor,
                FontSize = small,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            tipoLabel.SetBinding(Label.TextProperty, "TipoText");
            AddToGrid(grid, tipoLabel, 2, 1, 2);

            var estadoImage = new Image
            {
                HorizontalOptions = LayoutOptions.End,
                VerticalOptions = LayoutOptions.Center,
                Margin = new Thickness(0, 0, 2, 0)
            };
            // Spans rows 2 and 3 in the last column, so the icon sits beside the type and date
            // lines without making those rows taller.
            Grid.SetRow(estadoImage, 2);
            Grid.SetColumn(estadoImage, 3);
            Grid.SetRowSpan(estadoImage, 2);
            estadoImage.SetBinding(Image.SourceProperty, "EstadoImageSource");
            grid.Children.Add(estadoImage);

            var fechaTitulo = new Label
            {
                Text = AppResources.FechaText,
                TextColor = TextoColor,
                FontSize = small,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            AddToGrid(grid, fechaTitulo, 3, 0, 1);

            var fechaSolicitudLabel = new Label
            {
                TextColor = TextoColor,
                FontSize = small,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            fechaSolicitudLabel.SetBinding(Label.TextProperty, "GetApplyDate");
            AddToGrid(grid, fechaSolicitudLabel, 3, 1, 2);

            // A fixed size of 9 rather than a named size, so this row stays within its 18-unit
            // height on every platform.
            var asignadoTitulo = new Label
            {
                Text = AppResources.SOL_AsignadoA,
                TextColor = TextoColor,
                FontSize = 9,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            AddToGrid(grid, asignadoTitulo, 4, 0, 1);

            var asignadoLabel = new Label
            {
                TextColor = TextoColor,
                FontSize = 9,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            asignadoLabel.SetBinding(Label.TextProperty, "AsignadoA");
            AddToGrid(grid, asignadoLabel, 4, 1, 2);

            var mensajeLabel = new Label
            {
                TextColor = Color.Black,
                FontSize = small,
                HorizontalOptions = LayoutOptions.StartAndExpand
            };
            mensajeLabel.SetBinding(Label.TextProperty, "Mensaje");
            // Spans all four columns, so the message uses the full width of the card.
            AddToGrid(grid, mensajeLabel, 5, 0, 4);

            var cantidadLabel = new Label
            {
                HorizontalOptions = LayoutOptions.Start,
                FontSize = micro
            };
            cantidadLabel.SetBinding(Label.TextColorProperty, "CantidadElementosColor");
            cantidadLabel.SetBinding(Label.TextProperty, "CantidadElementosText");
            // The item count starts at the left and the days remaining (columns 2 and 3) end at
            // the right of the same bottom row.
            AddToGrid(grid, cantidadLabel, 6, 0, 2);

            var diasLabel = new Label
            {
                HorizontalOptions = LayoutOptions.End,
                FontSize = micro
            };
            diasLabel.SetBinding(Label.TextColorProperty, "DiasFaltanColor");
            diasLabel.SetBinding(Label.TextProperty, "DiasFaltanText");
            AddToGrid(grid, diasLabel, 6, 2, 2);

            frame.Content = grid;
            cell.View = frame;
            return cell;
        }

        /// <summary>
        /// Sets a span only when it is greater than 1, since a single column is already the grid
        /// default.
        /// </summary>
        private static void AddToGrid(Grid grid, View view, int row, int column, int columnSpan)
        {
            Grid.SetRow(view, row);
            Grid.SetColumn(view, column);
            if (columnSpan > 1)
                Grid.SetColumnSpan(view, columnSpan);
            grid.Children.Add(view);
        }
    }
}
