/*
 * Simulates a live occupancy display by drawing a random fraction every few seconds and showing it
 * as a status word, colour, image, head count out of 60, percentage and progress bar. The
 * constructor binds the supplied view model and starts a timer that calls Load repeatedly. Load
 * hops to the main thread, picks a band from the fraction and then hands the same fraction and
 * colour to ProgressAforo for the bar animation.
 */
using ObleVex.ViewModels;
using System;
using System.ComponentModel;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Accesos 
{
    [DesignTimeVisible(false)]
    public partial class AforoPageDEMO : ContentPage
    {
        /// <summary>
        /// Assigned once in the constructor and used as the page's BindingContext.
        /// </summary>
        readonly AforoPageDEMOVM viewModel;

        public AforoPageDEMO(AforoPageDEMOVM vm)
        {
            InitializeComponent();
            viewModel = vm;
            BindingContext = viewModel;

            // A zero due time makes the first Load run immediately, then again every 7 seconds on
            // a thread-pool thread.
            var dueTime = TimeSpan.FromSeconds(0);
            var interval = TimeSpan.FromSeconds(7);
            var timer = new System.Threading.Timer((e) =>
            {
                Load();
            }, null, dueTime, interval);

        }

        public void Load()
        {

            // Timer callbacks run off the UI thread, so every label, image and bar change is
            // marshalled to the main thread here.
            Device.BeginInvokeOnMainThread(() => {            
            // NextDouble returns a value in [0, 1), used both to choose the band and as the
            // occupancy fraction itself.
            var rand = new Random().NextDouble();
            string color;

            // Every branch assigns color, which the compiler requires before it is passed to
            // ProgressAforo below.
            if (rand < 0.50)
            {
                AforoText.Text = "LIBRE";
                AforoText.TextColor = Color.FromHex("#32a852");
                color = "#32a852";
                if (rand == 0)
                {
                    AforoImg.Source = "Dought_0.png";
                }
                else if (rand <= 0.09)
                {
                    AforoImg.Source = "Dought_1.png";
                }
                else if (rand <= 0.16)
                {
                        AforoImg.Source = "Dought_2.png";
                }
                else if (rand <= 0.26)
                {
                        AforoImg.Source = "Dought_3.png";
                }
                else if (rand <= 0.36)
                {
                        AforoImg.Source = "Dought_4.png";
                }
                else if (rand <= 0.46)
                {
                        AforoImg.Source = "Dought_5.png";
                }
                else if (rand <= 0.51)
                {
                        AforoImg.Source = "Dought_6.png";
                }
                else if (rand <= 0.56)
                {
                        AforoImg.Source = "Dought_7.png";
                }
            }
            else if (rand <= 0.86)
            {
                // Covers fractions from 0.50 up to 0.86; for example, 0.72 fails the 0.66 test and
                // shows Dought_9.png.
                AforoText.Text = "MEDIO";
                AforoText.TextColor = Color.FromHex("#eb9b1a");
                color = "#eb9b1a";

                if (rand <= 0.66)
                {
                        AforoImg.Source = "Dought_8.png";
                }
                else if (rand <= 0.76)
                {
                        AforoImg.Source = "Dought_9.png";
                }
                else if (rand <= 0.86)
                {
                        AforoImg.Source = "Dought_10.png";
                }

            }
            else if (rand <= 0.99)
            {
                // Covers fractions above 0.86 up to 0.99.
                AforoText.Text = "SEMI-COMPLETO";
                AforoText.TextColor = Color.FromHex("#E50000");
                color = "#E50000";

                if (rand <= 0.93)
                {
                        AforoImg.Source = "Dought_11.png";
                }
                else
                {
                        AforoImg.Source = "Dought_12.png";
                }

            }
            else
            {
                // Only fractions above 0.99 reach this branch.
                AforoText.Text = "COMPLETO";
                AforoText.TextColor = Color.FromHex("#E50000");
                color = "#E50000";

                    AforoImg.Source = "Dought_13.png";

            }
            // With "n0" the values are rounded to whole numbers, so 0.72 gives "43/60" (43.2) and
            // "72%".
            Personas.Text = (rand * 60).ToString("n0") + "/60";
            Percentatge.Text = (rand * 100).ToString("n0") + "%";
            ProgressAforo(rand, color);

            });

        }

        /// <summary>
        /// Animates linearly over 500 ms, and the colour is set only after the await, so the bar
        /// changes colour when it reaches its value. Because the method is async void, Load does
        /// not wait for it.
        /// </summary>
        async public void ProgressAforo(double rand, string color) {           
                await progressBarAforo.ProgressTo(rand, 500, Easing.Linear);
                progressBarAforo.ProgressColor = Color.FromHex(color);
        }
    }
}
