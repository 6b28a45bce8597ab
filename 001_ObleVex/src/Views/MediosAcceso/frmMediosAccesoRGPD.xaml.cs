/*
 * Fills a modal information page about data protection and fingerprint biometrics with fixed
 * Spanish text, then lets the user close it. The constructor builds the XAML layout, sets the
 * title and calls configure_aceptacion, which writes the text into the fifteen labels lbl01 to
 * lbl15. Some labels get plain Text, and others get a FormattedString so that selected phrases can
 * be larger, bold or coloured. The last label also opens a mail link when tapped, and the accept
 * button pops the page off the modal stack.
 */
using System;
using System.Net.Http;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Acr.UserDialogs;
using Rg.Plugins.Popup.Pages;
using Rg.Plugins.Popup.Services;
using ObleVex.Views.MediosAcceso;
using ZXing;
using Plugin.NFC;
using Plugin.Fingerprint.Abstractions;
using Plugin.Fingerprint;

namespace ObleVex.Views.MediosAcceso
{
    public partial class frmMediosAccesoRGPD : ContentPage
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public frmMediosAccesoRGPD()
        {
            // This must run first because it creates lbl01 to lbl15 and btnAceptar from the XAML;
            // configure_aceptacion would hit null labels if it ran before this.
            InitializeComponent();
            // The title is set in code rather than in the XAML, so changing the page heading means
            // editing this line.
            this.Title = "Protección de datos (RGPD)";

            // The label text is filled once, at construction, so the page shows the same content
            // every time it is opened.
            configure_aceptacion();
            
        }


        /// <summary>
        /// Se cierra esta página
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnAceptar_Clicked(object sender, EventArgs e)
        {
            // This removes the topmost modal page, which is this page when it was opened with
            // PushModalAsync. The returned task is not awaited, so the handler returns before the
            // closing animation finishes.
            this.Navigation.PopModalAsync();
        }


        /// <summary>
        /// This writes the fixed text of every label in display order and wires the tap action on
        /// lbl15. It adds a gesture recognizer, so it must run only once per page instance or each
        /// extra call would stack another identical tap handler.
        /// </summary>
        private void configure_aceptacion()
        {
            // The opening paragraph uses plain Text, which takes the label's own font settings
            // from the XAML.
            this.lbl01.Text = "En relación a la ley de Protección de datos (RGPD), ampliamos información sobre la legalidad y la información almacenada en relación a la biometría de huellas digitales.";

            // This uses FormattedText so that only the middle span is enlarged to 18 and bolded.
            // The other two spans set no FontSize or FontAttributes, so they render with the
            // label's defaults.
            this.lbl02.FormattedText = new FormattedString
            {
                Spans =
                {
                    new Span { Text = "El registro de huellas de los trabajadores/usuarios,  " }, 
                    new Span { Text = "en ningún caso permitirá reproducir o reconstruir las huellas o las imágenes de las huellas ", FontSize = 18, FontAttributes = FontAttributes.Bold},
                    new Span { Text = "para ser tratadas con ningún otro fin." },
                }
            };

            // This explains that the phone only triggers the sensor and keeps no user data of its
            // own.
            this.lbl03.Text = "El teléfono móvil no almacena ni transfiere información alguna. Los registros de usuarios / huellas se realizan sobre la misma base de datos que ya gestiona los usuarios de la empresa. La utilidad del mismo es exclusivamente para activar el sensor en el propio terminal,  por lo que ni siquiera la información pasa por él, únicamente sirve como herramienta activadora del sensor.";

            // Two spans here are emphasised: the leading "Importante: " marker and the sentence
            // that the stored points cannot rebuild a fingerprint image. The spans in between keep
            // the label's normal style.
            this.lbl04.FormattedText = new FormattedString
            {
                Spans =
                {
                    new Span { Text = "Importante: ", FontSize = 18, FontAttributes = FontAttributes.Bold}, 
                    new Span { Text = "Los registros de huella, lo único que registran en la base de datos son puntos numéricos diversos, y que " },
                    new Span { Text = "a partir de estos puntos, es imposible generar la imagen de su huella ", FontSize = 18, FontAttributes = FontAttributes.Bold},
                    new Span { Text = "posteriormente, reproducirla  o utilizarlos para otro fin. Los puntos guardados únicamente sirven para confirmar o contrastar con un patrón, que el registro corresponde a una misma persona por comparación." },
                }
            };

            this.lbl05.Text = "La empresa que gestiona la aplicación y que ha adquirido la licencia de uso del software de control de Accesos/Presencia, debe ser la  responsable de informar sobre la forma en la que afecta los datos registrados de cada empleado/usuario, el consentimiento del tratamiento de la información,  sobre sobre sus derechos y/o el uso indebido de los mismos. El tratamiento de los datos y la legalidad en el uso de la biometría de los datos personales para control de presencia/accesos puede ser particular en cada una de las empresas, y debe informar de todo ello al  trabajador, además de solicitar su consentimiento para usos internos, contractuales o cualquier otra finalidad en el momento de la misma o con posterioridad.";

            // The lbl06, lbl08 and lbl10 headings each introduce the body text set in the next
            // label (lbl07, lbl09 and lbl11), so any reordering must keep these pairs together.
            this.lbl06.Text = "¿Qué es la Biometría ?";
            this.lbl07.Text = "Biometría es el método mediante el cual se reconoce a un individuo a través de sus características fisiológicas o particulares. Entre las características están la cara, las huellas dactilares, la geometría de las manos, la letra, el iris, las venas y la voz. La Biometría separa y distingue los datos a través de la información personal de cada individuo. Los templetes de la Biometría no pueden ser alterados para crear falsa información y no pueden ser robados y utilizados para adquirir datos personales.";
            
            this.lbl08.Text = "¿Cómo Trabaja el Scanner Óptico de Huella?";
            this.lbl09.Text = "El Scanner del sistema de Huella tiene dos funciones básicas, necesita obtener una imagen del dedo y necesita comparar que las líneas y cicatrices de la huella sean las mismas ya previamente grabadas en un scanner. Sólo características específicas, que son únicas en cada huella digital, son filtradas y guardadas en clave biométrico encriptado o representación matemática.Ninguna imagen de huella digital es guardada, solo se crea una serie de números(código binario), es cual es usado para verificación. El Algoritmo no puede transformarse en imagen, de manera que nadie puede duplicar o reproducir huellas digitales.";

            this.lbl10.Text = "¿Preocupaciones por la Privacidad y Limpieza de los Empleados?";
            this.lbl11.Text = "Es importante notar que los relojes biométricos, actualmente no recogen o gravan las huellas dactilares. Pero en su lugar, guardan una representación matemática de los datos biométricos del empleado. Cuando el reloj biométrico escanea un dedo o la mano durante el proceso inicial supervisado, solo una representación del dedo encriptado matemáticamente es guardada. Como resultado es virtualmente imposible duplicar la imagen original de la representación matemática. Adicionalmente si el empleado presenta preocupación por la limpieza, esto no debe causarles ningún problema. Pueden asegurar a los empleados que la zona del scanner, no es común para contraer gérmenes. De hecho se toca mucho menos que las manijas de puertas de baño, grifos de agua, o sillas en sitios de relajamiento.";

            this.lbl12.Text = "Cesión de datos: No almacenamos datos de carácter personal con esta APP, y en caso de que los hubieran, No habrá nunca cesión de datos personales a otras empresas ni tampoco transferencias internacionales de datos. Únicamente podrían ser cedidos a administraciones y otros organismos públicos en aquellos casos en los que ello venga impuesto por obligación legal o por disposición judicial.";

            this.lbl13.Text = "PROPIEDAD INTELECTUAL:";
            // The verbatim @ prefix has no effect on this string because it has no backslashes;
            // the typographic quotes are ordinary characters inside the literal.
            this.lbl14.Text = @"El Usuario reconoce que NORTIA SISTEMAS, S.A., es propietaria y titular exclusiva de los derechos de explotación de la APP “Nortia Movil”,   y reconoce los derechos de Propiedad Intelectual de NORTIA SISTEMAS, S.A., sobre los programas aportados.";

            // The contact span is only coloured blue and has no tap handler of its own. Tapping is
            // handled for the whole label below.
            this.lbl15.FormattedText = new FormattedString
            {
                Spans =
                {
                    new Span { Text = "Si tiene alguna duda o desea realizar cualquier solicitud conforme a lo descrito anteriormente, podrá enviar un mensaje de correo electrónico a nuestro Delegado de Protección de Datos ('DPO') mediante correo electrónico a  " },
                    new Span { Text = "info@empresa.example", ForegroundColor = Color.Blue},
                    new Span { Text = " para solicitudes de información o aclaraciones. Si lo prefiere, también estamos a su entera disposición en la Calle Mayor nº 1, 28000  MADRID  - Nortia Sistemas."}
                }
            };
            // The recognizer is attached to the entire label, so a tap anywhere on lbl15 opens the
            // mailto URI through the platform's mail handler. The address is written both in the
            // blue span above and in this URI, so a change to one must be copied to the other.
            this.lbl15.GestureRecognizers.Add(new TapGestureRecognizer
            {
                Command = new Command(() => Device.OpenUri(new System.Uri("mailto:info@empresa.example")))
            });


        }
    }
}
