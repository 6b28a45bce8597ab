/*
 * Keeps the app's persistent settings as static properties over Xamarin.Essentials Preferences,
 * each property reading and writing one key. Reads go through the private Get_* helpers, which
 * turn any exception from Preferences into a fixed fallback instead of throwing. Most keys come
 * from nameof the property, so renaming such a property changes its key and saved values stop
 * being found. Some setters do more than store: the password is compressed, the check list is
 * serialized, the connection type is also copied into AppBase, and the biometric flag is narrowed
 * to a few allowed values.
 */
using System;
using System.Collections.Generic;
using Xamarin.Essentials;
using ObleVex.UtilitiesLayer.Structures.Vigilance;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile;

namespace ObleVex.Code
{
    class AdvConfig
    {
      
        public static string HostWS
        {
            get
            {
                return Get_string(nameof(HostWS));
            }
            set
            {
                Preferences.Set(nameof(HostWS), value);
            }
        }

        public static string HostWSLabel
        {
            get
            {
                return Get_string(nameof(HostWSLabel));
            }
            set
            {
                Preferences.Set(nameof(HostWSLabel), value);
            }
        }
        
        /// <summary>
        /// Stored under the literal key "UserName" rather than the property name, so saved values
        /// stay readable only while this literal is kept.
        /// </summary>
        public static string NombreUsuario
        {
            get
            {
                return Get_string("UserName");
            }
            set
            {
                Preferences.Set("UserName", value);
            }
        }

        public static string Password
        {
            get
            {
                // The stored string is the compressed form written by the setter; if decompression
                // throws for any reason, the getter returns an empty password instead of failing.
                try
                {
                    return UtilitiesLayer.Lordanix.UtilitiesMobile.CompressionUtilities.ZipDeCompress_NoBase64(Get_string(nameof(Password)));
                }
                catch(Exception)
                {
                    return string.Empty;
                }
            }
            set
            {
                // If compression throws, an empty string is saved, so a later read yields an empty
                // password rather than a stale one.
                try
                {
                    Preferences.Set(nameof(Password), UtilitiesLayer.Lordanix.UtilitiesMobile.CompressionUtilities.ZipCompress_NoBase64(value));
                }
                catch (Exception)
                {
                    Preferences.Set(nameof(Password), string.Empty);
                }
            }
        }

        #region doVVigilance

        /// <summary>
        /// An unset key reads as -1, the Get_int default, not as 0.
        /// </summary>
        public static int VIG_RondaActual
        {
            get
            {
                return Get_int(nameof(VIG_RondaActual));
            }
            set
            {
                Preferences.Set(nameof(VIG_RondaActual), value);
            }
        }
        public static int VIG_OrdenActual
        {
            get
            {
                return Get_int(nameof(VIG_OrdenActual));
            }
            set
            {
                Preferences.Set(nameof(VIG_OrdenActual), value);
            }
        }

        public static DateTime VIG_HoraInicio
        {
            get
            {
                // An unset key reads as the current time at the moment of reading, so two reads
                // before any write can differ; a Preferences error yields DateTime.MinValue
                // instead.
                return Get_date(nameof(VIG_HoraInicio), DateTime.Now);
            }
            set
            {
                Preferences.Set(nameof(VIG_HoraInicio), value);
            }
        }

        public static List<Marcaje> VIG_Marcajes
        {
            get
            {
                // Starts as an empty list so that a missing value, or any parse exception
                // swallowed by the empty catch, yields an empty list rather than null.
                var res = new List<Marcaje>();
                try
                {
                    var marcajesStr = Get_string(nameof(VIG_Marcajes));
                    if (marcajesStr != null)
                    {
                        res = Marcaje.StringToList(marcajesStr);
                    }
                }
                catch { }
                return res;
            }
            set
            {
                // A null list is stored as an empty string, which the getter then passes to
                // Marcaje.StringToList.
                if (value!=null) {
                    Preferences.Set(nameof(VIG_Marcajes), Marcaje.ListToString(value));
                } else {
                    Preferences.Set(nameof(VIG_Marcajes), string.Empty);
                }
            }
        }
        #endregion

        #region vigilance

        public static DateTime VIS_FechaMarcados
        {
            get
            {
                return Get_date(nameof(VIS_FechaMarcados), DateTime.Now);
            }
            set
            {
                Preferences.Set(nameof(VIS_FechaMarcados), value);
            }
        }

        public static string VIS_ClavesMarcados
        {
            get
            {
                return Get_string(nameof(VIS_ClavesMarcados));
            }
            set
            {
                Preferences.Set(nameof(VIS_ClavesMarcados), value);
            }
        }
        #endregion


        public static bool RGPD_Aceptacion
        {
            get
            {
                return Get_bool(nameof(RGPD_Aceptacion));
            }
            set
            {
                Preferences.Set(nameof(RGPD_Aceptacion), value);
            }
        }

        public static string EMER_Aplicacion
        {
            get
            {
                return Get_string(nameof(EMER_Aplicacion), "A");
            }
            set
            {
                Preferences.Set(nameof(EMER_Aplicacion), value);
            }
        }
        /// <summary>
        /// Obtenemos un string de las preferencias controlando excepciones. Si se produce una la devolvemos vacía
        /// </summary>
        private static string Get_string(string opcion, string defaultValue = "")
        {
            // Preferences.Get returns defaultValue when the key is missing, but on an exception
            // the result is an empty string even when the caller passed another default, as
            // EMER_Aplicacion does with "A".
            try
            {
                return Xamarin.Essentials.Preferences.Get(opcion, defaultValue);
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }


        private static int Get_int(string opcion, int defaultValue = -1)
        {
            // Missing keys give the caller's default, -1 unless overridden; an exception always
            // gives -1, even for useBiometric, whose default is 0.
            try
            {
                return Xamarin.Essentials.Preferences.Get(opcion, defaultValue);
            }
            catch (Exception)
            {
                return -1;
            }
        }

       

        private static DateTime Get_date(string opcion, DateTime defaultValue)
        {
            try
            {
                return Xamarin.Essentials.Preferences.Get(opcion, defaultValue);
            }
            catch (Exception)
            {
                return DateTime.MinValue;
            }
        }

        private static bool Get_bool(string opcion, bool defaultValue = false)
        {
            try
            {
                // Missing keys and exceptions both give false, so RGPD_Aceptacion reads as not
                // accepted until it is set to true.
                return Xamarin.Essentials.Preferences.Get(opcion, defaultValue);
            }
            catch (Exception)
            {
                return false;
            }
        }

        public static int TipoConecc
        {
            get
            {
                return Get_int(nameof(TipoConecc));
            }
            set
            {
                Preferences.Set(nameof(TipoConecc), value);
                // The getter reads only Preferences, so AppBase.TipoCnn matches the stored value
                // only when it is written through this setter.
                ObleVex.UtilitiesLayer.Code.AppBase.TipoCnn = value;
            }
           
        }

        public static int useBiometric
        {
            get
            {
                return Get_int(nameof(useBiometric), 0);
            }
            set
            {
                // Only 1 and 2 are stored as given; any other value is saved as 0. For example,
                // setting 5 or -1 stores 0, which is also what an unset key reads as.
                if ( (value == 1 || value == 2))
                {
                    Preferences.Set(nameof(useBiometric), value);
                }
                else
                {
                    Preferences.Set(nameof(useBiometric), 0);
                }
            }
        }

        public static string Cultura
        {
            get
            {
                return Get_string(nameof(Cultura));
            }
            set
            {
                Preferences.Set(nameof(Cultura), value);
            }
        }

    }
        
}
