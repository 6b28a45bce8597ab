using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile;
using Plugin.NFC;
using System;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace ObleVex.Code
{
    /// <summary>
    /// Metodos para interactuar con los dispositivos NFC 
    /// </summary>
    class NFCManager
    {

        #region Variables internas
        /// <summary>
        /// Holds the last serial number read; an empty string means still waiting, and "noTAG"
        /// means listening stopped.
        /// </summary>
        private static string LastRead;
        private static bool _islistening;
        #endregion

        #region Funciones Publicas

        /// <summary>
        /// Devuelve si el dispositivo soporta NFC
        /// </summary>
        public static bool IsNFCSupported()
        {
            return Plugin.NFC.CrossNFC.IsSupported;
        }


        /// <summary>
        /// Devuelve si el NFC está activo en el dispositivo
        /// </summary>
        public static bool IsNFCEnabled()
        {
            return Plugin.NFC.CrossNFC.Current.IsEnabled;
        }


        /// <summary>
        /// Devuelve si el NFC está disponible en el dispositivo
        /// </summary>
        public static bool TryEnableNFC()
        {
            return Plugin.NFC.CrossNFC.Current.IsAvailable;

        }

        /// <summary>
        /// Indica si la aplicacion está a la escucha de eventos NFC
        /// </summary>
        public static bool IsListening
        {
            get { return _islistening; }
        }

        /// <summary>
        /// Pone a la escucha de eventos NFC
        /// </summary>
        public static void EnableNFC()
        {
            Plugin.NFC.CrossNFC.Current.SetConfiguration(new Plugin.NFC.NfcConfiguration
            {
                Messages = new Plugin.NFC.UserDefinedMessages
                {
                    NFCSessionInvalidated = AppResources.NFCSessionInvalidated,
                    NFCSessionInvalidatedButton = AppResources.NFCSessionInvalidatedButton,
                    NFCWritingNotSupported = AppResources.NFCWritingNotSupported,
                    NFCDialogAlertMessage = AppResources.NFCDialogAlertMessage,
                    NFCErrorRead = AppResources.NFCErrorRead,
                    NFCErrorEmptyTag = AppResources.NFCErrorEmptyTag,
                    NFCErrorReadOnlyTag = AppResources.NFCErrorReadOnlyTag,
                    NFCErrorCapacityTag = AppResources.NFCErrorCapacityTag,
                    NFCErrorMissingTag = AppResources.NFCErrorMissingTag,
                    NFCErrorMissingTagInfo = AppResources.NFCErrorMissingTagInfo,
                    NFCErrorNotSupportedTag = AppResources.NFCErrorNotSupportedTag,
                    NFCErrorNotCompliantTag = AppResources.NFCErrorNotCompliantTag,
                    NFCErrorWrite = AppResources.NFCErrorWrite,
                    NFCSuccessRead = AppResources.NFCSuccessRead,
                    NFCSuccessWrite = AppResources.NFCSuccessWrite,
                    NFCSuccessClear = AppResources.NFCSuccessClear
                }
            });


            // Nos subscribimos a los eventos que queremos atender
            Plugin.NFC.CrossNFC.Current.OnMessageReceived += Current_OnMessageReceived;
            // Each call to EnableNFC adds these handlers again, so the calls must be paired with
            // DisableNFC to avoid duplicate handlers.
            Plugin.NFC.CrossNFC.Current.OnMessagePublished += Current_OnMessagePublished;
            Plugin.NFC.CrossNFC.Current.OnTagDiscovered += Current_OnTagDiscovered;
            Plugin.NFC.CrossNFC.Current.OnTagListeningStatusChanged += Current_OnTagListeningStatusChanged;
            Plugin.NFC.CrossNFC.Current.StartListening();
        }



        /// <summary>
        /// ESte evento salta cuando cambia el estado de escucha
        /// </summary>
        static void Current_OnTagListeningStatusChanged(bool isListening)
        {
            _islistening = isListening;
            // Marks the wait as done when listening stops, so GetNFCTag leaves its loop and
            // returns "noTAG" instead of waiting for the timeout.
            if (!isListening) LastRead = "noTAG";
        }



        /// <summary>
        /// Este evento salta cuando se detecta un token
        /// </summary>
        static void Current_OnTagDiscovered(Plugin.NFC.ITagInfo tagInfo, bool format)
        {
            // Para compatibilidad, establecemos la LastRead con el número de serie que es el que devuelven los lectores de portales (lo hacemos común)
            LastRead = tagInfo.SerialNumber;

        }


        /// <summary>
        /// Este evento salta cuando se ha escrito un TAG NFC
        /// </summary>
        static void Current_OnMessagePublished(Plugin.NFC.ITagInfo tagInfo)
        {

        }


        /// <summary>
        /// Este evento salta cuando se ha traido un mensaje a través del portal
        /// </summary>
        static void Current_OnMessageReceived(Plugin.NFC.ITagInfo tagInfo)
        {
            // Para compatibilidad, establecemos la LastRead con el número de serie que es el que devuelven los lectores de portales (lo hacemos común)
            LastRead = tagInfo.SerialNumber;
        }



        /// <summary>
        /// Desactiva la escucha de eventos NFC
        /// </summary>
        public static void DisableNFC()
        {
            // Desubscribimos los eventos
            Plugin.NFC.CrossNFC.Current.OnMessageReceived -= Current_OnMessageReceived;
            Plugin.NFC.CrossNFC.Current.OnMessagePublished -= Current_OnMessagePublished;
            Plugin.NFC.CrossNFC.Current.OnTagDiscovered -= Current_OnTagDiscovered;
            Plugin.NFC.CrossNFC.Current.OnTagListeningStatusChanged -= Current_OnTagListeningStatusChanged;
            Plugin.NFC.CrossNFC.Current.StopListening();


        }












        //Desde el portal llega con : (Convertimos a formato MiFare por compatibilidad con RFID)
        //Desde IOS llega directamente el UID
        public static async Task<string> GetNFCTag(int ReadSecondsTimeout)
        {
            // Unsupported devices fail at once, before any listening starts.
            if (!IsNFCSupported()) throw new NotSupportedException("La lectura NFC no está soportada");

            // Pongo vacío el Ultimo leido
            LastRead = string.Empty;

            // Comprobamos si está habilitado
            bool resEnable;
            try
            {
                // Only an exception from this check stops the read; its result is overwritten
                // before use.
                resEnable = TryEnableNFC();
            }
            catch (Exception ex)
            {
                throw new Exception("Error al iniciar el NFC: " + ex.Message, ex);
            }




            //Nos ponemos a la escucha
            EnableNFC();

            // Esperamos a que se lea el TAG con timeout
            try
            {
                var inicio = DateTime.Now;
                // Reused as the "read succeeded" flag: it stays true unless the timeout branch
                // below clears it.
                resEnable = true; // Para que lo detecte el TimeOut cuando no retorna nada
                while (string.IsNullOrWhiteSpace(LastRead))
                {
                    // The loop polls every 250 ms, so a timeout of 0 still waits one delay, and
                    // the real wait can go past the limit by up to one interval.
                    await Task.Delay(250);
                    // Uses elapsed wall-clock time, e.g. a timeout of 5 ends after about 20 polls
                    // with no read.
                    if ((DateTime.Now - inicio).TotalSeconds >= ReadSecondsTimeout)
                    {
                        resEnable = false;
                        break;
                    }
                }

            }
            catch (Exception)
            {
                // Rethrows the original exception; the finally block below still removes the
                // handlers and stops listening.
                throw;
            }
            finally
            {
                // Nos desubscribimos de los eventos
                DisableNFC();
            }

            // Si no se ha decodificado nada lanzamos un error.
            if (!resEnable) throw new TimeoutException("Se ha superado el tiempo de espera.");

            // En este caso vuelve un mensaje de error.
            if (LastRead == "noTAG") return LastRead;

            // Para evitar problemas, damos el valor en MiFare
            return MyUtilities.MiFareTAGToUID(LastRead);
        }






        #endregion
    }
}
