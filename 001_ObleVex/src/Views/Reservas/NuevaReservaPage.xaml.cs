/*
 * Code-behind for a Xamarin.Forms page that creates a reservation, bound to a view model supplied
 * by the caller. Changing the type picker re-filters and reloads the zones, then rebinds the zone
 * picker. Selecting a resource reveals the accept button. Accepting saves through the view model,
 * then either confirms and closes the page or shows an error. Swipe actions clear the zone, type
 * or time-slot filters, and a tap opens an image zoom page.
 */
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ObleVex.Code;
using ObleVex.ViewModels;
using ObleVex.Views.General;

namespace ObleVex.Views.Reservas
{
     [XamlCompilation( XamlCompilationOptions.Compile )]
     public partial class NuevaReservaPage : ContentPage
     {
          private readonly NuevaReservaVM viewModel;
          public NuevaReservaPage ( NuevaReservaVM vm )
          {
               // The binding context is assigned after the XAML loads, so every binding resolves
               // against this view model.
               InitializeComponent ();
               viewModel = vm;
               BindingContext = viewModel;
          }

          async void btnAceptarReserva_Clicked ( System.Object sender, System.EventArgs e )
          {
               // On true the page shows a confirmation and pops itself; on false it stays open so
               // the user can try again.
               var respuesta = await viewModel.AddReserva ();
               if ( respuesta )
               {
                    await AppUtilities.Mensajes_InfoAsync ( "OK", "Info" );
                    await Navigation.PopAsync ();
               }
               else
               {
                    await AppUtilities.Mensajes_ErrorAsync ( "No se ha podido guardar la reserva", "Error" );

               }
          }

          void btnSelectFecha_DateSelected ( System.Object sender, Xamarin.Forms.DateChangedEventArgs e )
          {
          }

          async void btnSelectTipo_SelectedIndexChanged ( System.Object sender, System.EventArgs e )
          {
               viewModel.Filtrar ();
               // Awaited so that the zone picker is rebound only after the zones for the chosen
               // type have loaded.
               await viewModel.GetZonasAforos ();
               // Clearing ItemsSource first makes the picker rebuild its items, even when Zonas is
               // the same collection instance.
               btnSelectZona.ItemsSource = null;
               btnSelectZona.ItemsSource = viewModel.Zonas;

          }

          void btnSelectZona_SelectedIndexChanged ( System.Object sender, System.EventArgs e )
          {
               viewModel.Filtrar ();
          }

          void CollectionView_SelectionChanged ( System.Object sender, Xamarin.Forms.SelectionChangedEventArgs e )
          {
               btnAceptarReserva.IsVisible = true;
               // The label comes from the view model's RecursoSelected, not from the event
               // arguments.
               btnAceptarReserva.Text = $"Reservar '{ viewModel.RecursoSelected.Descripcion }'";
          }

          void SwipeItem_Invoked ( System.Object sender, System.EventArgs e )
          {
          }

          void OnVaciarZonaInvoked ( System.Object sender, System.EventArgs e )
          {
               viewModel.EmptyZona ();
          }

          void OnVaciarTipoInvoked ( System.Object sender, System.EventArgs e )
          {
               viewModel.EmptyTipo ();
          }

          async void TapGestureRecognizer_Tapped ( System.Object sender, System.EventArgs e )
          {
               ImageZoomPage p = new ImageZoomPage ();
               await Navigation.PushAsync ( p );
          }

          void OnVaciarFranjaInvoked ( System.Object sender, System.EventArgs e )
          {
               viewModel.EmptyFranja ();
          }
     }
}
