/*
 * Static helpers for the Xamarin.Forms app: Acr.UserDialogs alerts and prompts, connections to the
 * IxtaTec web service, request and note state changes, GPS polling, photo capture and resizing,
 * and UI culture. Most web calls go through GetConnectedWS, which reads AppBase.TipoCnn and
 * AdvConfig.HostWS, so ProbarWS(string) must have stored a host before other calls work. The
 * request actions share one pattern: prompt with AppPopups, check AppBase.gUsuario, call the
 * service, and rethrow any failure wrapped as "ERROR: " plus the message. Errors elsewhere are
 * usually reported to the service through AddLog.
 */
using System;
using System.Globalization;
using System.IO;
using System.Resources;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

using Acr.UserDialogs;

using ObleVex.Forms.Resx;

using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures;

using SkiaSharp;

using Xamarin.Essentials;
using Xamarin.Forms;

namespace ObleVex.Code
{
	class AppUtilities
	{
		#region "Mensajes"

		public static void Mensajes_LoadingShow(string mensaje)
		{
			UserDialogs.Instance.ShowLoading(mensaje);
		}

		public static void Mensajes_LoadingHide()
		{
			UserDialogs.Instance.HideLoading();
		}

		/// <summary>
		/// Shows an alert without waiting for it to close; use Mensajes_ErrorAsync when the next
		/// step must wait until the user dismisses it.
		/// </summary>
		public static void Mensajes_Error(string mensaje, string titulo = "Error")
		{
			UserDialogs.Instance.Alert(mensaje, titulo, AppResources.btnOK);
		}

		public static void Mensajes_Info(string mensaje, string titulo = "Info")
		{
			UserDialogs.Instance.Alert(mensaje, titulo, AppResources.btnOK);
		}

		public static async Task Mensajes_ErrorAsync(string mensaje, string titulo = "Error")
		{

			await UserDialogs.Instance.AlertAsync(mensaje, titulo, AppResources.btnOK);
		}

		public static async Task Mensajes_InfoAsync(string mensaje, string titulo = "Info")
		{

			await UserDialogs.Instance.AlertAsync(mensaje, titulo, AppResources.btnOK);
		}

		/// <summary>
		/// Blocks the calling thread on .Result until the user picks Yes (true) or No (false); the
		/// async overload below returns the same answer without blocking.
		/// </summary>
		public static bool Mensajes_PreguntaSiNo(string mensaje, string titulo = "Demo Company")
		{
			ConfirmConfig options = new ConfirmConfig
			{
				Message = mensaje,
				Title = titulo,
				OkText = AppResources.btnYes,
				CancelText = AppResources.btnNo
			};

			return UserDialogs.Instance.ConfirmAsync(options).Result;
		}

		public static async Task<bool> Mensajes_PreguntaSiNoAsync(string mensaje, string titulo = "Demo Company")
		{

			ConfirmConfig options = new ConfirmConfig
			{
				Message = mensaje,
				Title = titulo,
				OkText = AppResources.btnYes,
				CancelText = AppResources.btnNo
			};

			return await UserDialogs.Instance.ConfirmAsync(options);
		}

		#endregion "Mensajes"

		/// <summary>
		/// Limpiar la barra de herramientas para evitar posibles errores
		/// </summary>
		/// <param name="p"></param>
		public static void FillToolbar(Page p)
		{
#pragma warning disable 612
			p.ToolbarItems.Clear();
#pragma warning restore 612
		}

		/// <summary>
		/// Go to login - if user is not null and logged ok, send login to WS
		/// </summary>
		/// <returns></returns>
		public static async void GoToLogin(bool ShowMessages = true)
		{
			if (AppBase.gUsuario != null)
			{
				try
				{
                    UserDialogs.Instance.ShowLoading(AppResources.ValidandoUser);

					// CONECTAR CON EL WEB SERVICE
					IxtaTec ws = GetConnectedWS();
					// Logs in again with the stored username and password; any failure skips the
					// success alert and goes to the catch.
					await ws.Login(AppBase.gUsuario.Username, AppBase.gUsuario.Passw);
					ws.DesConectar();
					UserDialogs.Instance.HideLoading();

					if (ShowMessages)
                        UserDialogs.Instance.Alert(AppResources.UserReconnected_TryAgain);
				}
				catch (Exception ex)
				{
					// The loading overlay is hidden on both paths so it never stays on screen
					// after an error; the error itself is only sent to AddLog, not shown.
					UserDialogs.Instance.HideLoading();
					await AddLog(ex);
				}
			}
			else
				LogOut();
		}

		/// <summary>
		/// Wipe user info and redirect to the main page
		/// </summary>
		public static void LogOut()
		{
			// Clearing the user makes the request helpers below throw their "no user defined"
			// error until a new login sets it.
			AppBase.gUsuario = null;

            // Replacing MainPage discards the current navigation stack.
            App.Current.MainPage = new ObleVex.Views.MainPage() { Title = "Demo Company" };
        }

        #region "Device helpers"

        /// <summary>
        /// Take identifier depending on device
        /// </summary>
        /// <returns></returns>
        public static string GetDeviceId()
		{
			return DependencyService.Get<IDevice>().GetIdentifier();
		}

		/// <summary>
		/// Get current version installed
		/// </summary>
		/// <returns></returns>
		public static string GetVersion()
		{
			return DependencyService.Get<IDevice>().GetVersion();
		}

		public static double GetDistancia(double P1_Latitud, double P1_Longitud, double P2_Latitud, double P2_Longitud)
		{
			return DependencyService.Get<IDevice>().GetDistancia(P1_Latitud, P1_Longitud, P2_Latitud, P2_Longitud);
		}

		#endregion "Device helpers"

		#region "Webserver service helpers"

		/// <summary>
		/// Return a IxtaTec connected to the web service.
		/// </summary>
		/// <returns></returns>
		public static IxtaTec GetConnectedWS()
		{
			// TipoCnn 1 selects the Web API connection; any other value uses the classic service
			// connection, with a flag that is true only when running on OSX.
			IxtaTec ws = new IxtaTec();

			if (AppBase.TipoCnn == 1)
				ws.ConectarAPI(AdvConfig.HostWS);
			else
				ws.Conectar(AdvConfig.HostWS, RuntimeInformation.IsOSPlatform(System.Runtime.InteropServices.OSPlatform.OSX));

			return ws;
		}

		/// <summary>
		/// Prueba la conectividad con el web service
		/// </summary>
		/// <returns></returns>
		public static async Task<bool> ProbarWS()
		{
			bool res = false;
			try
			{
				IxtaTec ws = new IxtaTec();
				ws.Conectar(AdvConfig.HostWS, RuntimeInformation.IsOSPlatform(System.Runtime.InteropServices.OSPlatform.OSX));

				res = await ws.GetFechaHora();
			}
			catch (Exception)
			{
			}
			return res;
		}

		/// <summary>
		/// Prueba la conectividad en la ruta del parámetro. Intenta primero mediante interface Web Api y si no lo consigue lo intenta mediante Web Service
		/// </summary>
		public static async Task<WSPruebaResult> ProbarWS(string direccion)
		{
			// Starts as a failure, so an empty address or two failed attempts both return Correcto
			// false.
			WSPruebaResult resultado = new WSPruebaResult
			{
				Correcto = false,
				ErrorMessage = string.Empty
			};
			if (string.IsNullOrWhiteSpace(direccion))
			{
				resultado.Correcto = false;
				resultado.ErrorMessage += "Por favor, indique la ruta de acceso al servicio web.";
			}
			else
			{
				IxtaTec ws = new IxtaTec();
				ws.ConectarAPI(direccion);
				// The type and host are stored before testing, so they stay set to this address
				// even if both attempts fail; the fallback below then leaves TipoConecc at 0.
				AdvConfig.TipoConecc = 1;
				AdvConfig.HostWS = direccion;
				try
				{
					await ws.GetFechaHora();
					ws.DesConectar();
					resultado.Value_ToShow = direccion;
					resultado.Value_Intern = direccion;
					resultado.Correcto = true;
				}
				catch (Exception ex)
				{
					// AddLog builds its own connection from the stored settings, so the Web API
					// error is reported to the address just written before the classic fallback is
					// tried.
					await AddLog(ex);
					ws.Conectar(direccion, RuntimeInformation.IsOSPlatform(System.Runtime.InteropServices.OSPlatform.OSX));
					AdvConfig.TipoConecc = 0;
					try
					{
						await ws.GetFechaHora();
						ws.DesConectar();
						resultado.Value_ToShow = direccion;
						resultado.Value_Intern = direccion;
						resultado.Correcto = true;
					}
					catch (Exception e)
					{
						// The first (Web API) error is only logged, not added here; ErrorMessage
						// ends up as " - " followed by the fallback error's message.
						resultado.ErrorMessage += " - " + e.Message;
						resultado.Correcto = false;
					}
				}
			}
			return resultado;

		}
		#endregion "Webserver service helpers"

		#region "Aux Helpers"

		/// <summary>
		/// Returns the width of a label's text. Needed to get the proper size to set the width of the date/time picker
		/// </summary>
		/// <param name="text"></param>
		/// <param name="width"></param>
		/// <param name="font"></param>
		/// <returns></returns>
		public static double MeasureStringWidth(string text, double width, Font font)
		{
			return DependencyService.Get<IDevice>().MeasureStringWidth(text, width, font);
		}

		public static double MeasureStringHeight(string text, double width, Font font)
		{
			return DependencyService.Get<IDevice>().MeasureStringHeight(text, width, font);
		}

		/// <summary>
		/// Never throws: returns true once the exception has been sent to the service, or false if
		/// connecting or sending fails.
		/// </summary>
		public static async Task<bool> AddLog(Exception ex)
		{
			try
			{
				IxtaTec ws = GetConnectedWS();
				await ws.SetError(ex);
				ws.DesConectar();

				return true;
			}
			catch (Exception)
			{
				return false;
			}
		}

		public static async Task<bool> Notas_Replicar(Solicitud sol, bool modo_supervisor)
		{
			bool ok = false;
			try
			{
				DialogResultClass dialog;
				// Only a supervisor gets the extra "Finalizar conversación" option, whose state
				// comes back in dialog.Condicion.
				if (modo_supervisor)
					dialog = await AppPopups.InputBox_stringSiNo(AppResources.EscribaMensajeYPulseEnviar, AppResources.Enviar, "Cancelar", "El campo es obligatorio.", AppResources.EscribaAquiMensaje, "Finalizar conversación", false);
				else
					dialog = await AppPopups.InputBox_stringSiNo(AppResources.EscribaMensajeYPulseEnviar, AppResources.Enviar, "Cancelar", "El campo es obligatorio.", AppResources.EscribaAquiMensaje, "", false);

				// Any answer other than Yes skips the service and returns false.
				if (dialog.Resultado == DialogResult.Yes)
				{
					IxtaTec ws = GetConnectedWS();
					try
					{
						if (AppBase.gUsuario == null)
							throw new Exception("No se ha definido el usuario. Por favor, desconecte y vuelva a conectar al sistema.");

						// The note is stored as NotaFinalizada only when a supervisor ticked the
						// finish option; every other reply is stored as Nota.
						if (await ws.Notes_AddReplica(sol.Id, dialog.Texto, string.Empty, AppBase.gUsuario.UserId, modo_supervisor && dialog.Condicion ? Solicitud.Estado_Solicitud.NotaFinalizada : Solicitud.Estado_Solicitud.Nota))
							ok = true;
						else
							throw new Exception("Se produjo un error al agregar la respuesta. Por favor, póngase en contacto con su distribuidor.");
					}
					catch (Exception ex)
					{
						throw ex;
					}
				}
			}
			catch (Exception e)
			{
				// Every failure, including the missing-user and service-refused cases above,
				// reaches the caller with a single "ERROR: " prefix.
				throw new Exception("ERROR: " + e.Message);
			}
			return ok;

		}

		public static async Task<bool> Solicitud_Aceptar(Solicitud sol, bool modo_supervisor)
		{
			// Non-supervisors get false at once, with no dialog shown.
			if (!modo_supervisor)
				return false;
			bool ok = false;
			try
			{
				DialogResultClass dialog = await AppPopups.InputBox_stringSiNo("¿ Está seguro que desea aceptar la solicitud '" + sol.Mensaje + "'?", "Aceptar", "Cancelar", "El campo es obligatorio.", "Escriba aquí el motivo.");
				if (dialog.Resultado == DialogResult.Yes)
				{
					IxtaTec ws = GetConnectedWS();
					try
					{
						if (AppBase.gUsuario == null)
							throw new Exception("No se ha definido el usuario. Por favor, desconecte y vuelva a conectar al sistema.");

						if (modo_supervisor)
						{
							// Moves the request to Aceptada with the typed reason, passing the
							// supervisor data from the logged-in user.
							if (await ws.Propuestas_ChangeEstado(sol.Id, Solicitud.Estado_Solicitud.Aceptada, dialog.Texto, AppBase.gUsuario.SupervisoresOf, AppBase.gUsuario.UserId, AppBase.gUsuario.SupervisorDirecto))
								ok = true;
							else
								throw new Exception("Se produjo un error al aceptar la solicitud. Por favor, póngase en contacto con su distribuidor.");
						}
					}
					catch (Exception ex)
					{
						throw ex;
					}
				}
			}
			catch (Exception e)
			{
				throw new Exception("ERROR: " + e.Message);
			}
			return ok;

		}

		public static async Task<bool> Solicitud_Cancelar(Solicitud sol, bool modo_supervisor)
		{
			bool ok = false;
			try
			{
				DialogResultClass dialog = await AppPopups.InputBox_stringSiNo("¿ Está seguro que desea " + (modo_supervisor ? "rechazar" : "cancelar") + " la solicitud ?", "Aceptar", "Cancelar", "El campo es obligatorio.", "Escriba aquí el motivo.");
				if (dialog.Resultado == DialogResult.Yes)
				{
					IxtaTec ws = GetConnectedWS();
					try
					{
						if (AppBase.gUsuario == null)
							throw new Exception("No se ha definido el usuario. Por favor, desconecte y vuelva a conectar al sistema.");

						// A supervisor rejects the request (state Rechazada); anyone else cancels
						// it through Propuestas_Cancelar. Both send the typed reason.
						if (modo_supervisor)
						{
							if (await ws.Propuestas_ChangeEstado(sol.Id, Solicitud.Estado_Solicitud.Rechazada, dialog.Texto, AppBase.gUsuario.SupervisoresOf, AppBase.gUsuario.UserId, AppBase.gUsuario.SupervisorDirecto))
								ok = true;
							else
								throw new Exception("Se produjo un error al cancelar la solicitud. Por favor, póngase en contacto con su distribuidor.");
						}
						else
						{
							if (await ws.Propuestas_Cancelar(sol.Id, dialog.Texto))
								ok = true;
							else
								throw new Exception("Se produjo un error al rechazar la solicitud.Por favor, póngase en contacto con su distribuidor.");
						}
					}
					catch (Exception ex)
					{
						throw ex;
					}
				}
			}
			catch (Exception e)
			{
				throw new Exception("ERROR: " + e.Message);
			}
			return ok;
		}

		/// <summary>
		/// Has no supervisor check: any logged-in user who confirms sends the request back to
		/// PendienteDoc with the typed reason.
		/// </summary>
		public static async Task<bool> Solicitud_RechazarDocumento(Solicitud sol)
		{
			bool ok = false;
			try
			{
				DialogResultClass dialog = await AppPopups.InputBox_stringSiNo("¿ Está seguro que desea rechazar el documento ?", "Aceptar", "Cancelar", "El campo es obligatorio.", "Escriba aquí el motivo.");
				if (dialog.Resultado == DialogResult.Yes)
				{
					IxtaTec ws = GetConnectedWS();
					try
					{
						if (AppBase.gUsuario == null)
							throw new Exception("No se ha definido el usuario. Por favor, desconecte y vuelva a conectar al sistema.");

						if (await ws.Propuestas_ChangeEstado(sol.Id, Solicitud.Estado_Solicitud.PendienteDoc, dialog.Texto, AppBase.gUsuario.SupervisoresOf, AppBase.gUsuario.UserId, AppBase.gUsuario.SupervisorDirecto))
							ok = true;
						else
							throw new Exception("Se produjo un error al cancelar la solicitud. Por favor, póngase en contacto con su distribuidor.");
					}
					catch (Exception ex)
					{
						throw ex;
					}
				}
			}
			catch (Exception e)
			{
				throw new Exception("ERROR: " + e.Message);
			}
			return ok;

		}

		public static async Task<bool> Solicitud_Replicar(Solicitud sol, bool modo_supervisor)
		{
			bool ok = false;
			try
			{
				DialogResultClass dialog = await AppPopups.InputBox_stringSiNo("Por favor, escriba el mensaje de réplica y presione 'Enviar'", "Enviar", "Cancelar", "El campo es obligatorio.", "Escriba aquí el mensaje.");
				if (dialog.Resultado == DialogResult.Yes)
				{
					IxtaTec ws = GetConnectedWS();
					try
					{
						if (AppBase.gUsuario == null)
							throw new Exception("No se ha definido el usuario. Por favor, desconecte y vuelva a conectar al sistema.");

						// Only a non-supervisor reply sends the request back to Espera, with -1
						// and false as the user and direct-supervisor values. A supervisor sees
						// the dialog but always gets false.
						if (!modo_supervisor)
						{
							if (await ws.Propuestas_ChangeEstado(sol.Id, Solicitud.Estado_Solicitud.Espera, dialog.Texto, AppBase.gUsuario.SupervisoresOf, -1, false))
								ok = true;
							else
								throw new Exception("Se produjo un error al aceptar la solicitud. Por favor, póngase en contacto con su distribuidor.");
						}
					}
					catch (Exception ex)
					{
						throw ex;
					}
				}
			}
			catch (Exception e)
			{
				throw new Exception("ERROR: " + e.Message);
			}
			return ok;
		}

		public static void TimerPosGPS(int IntervaloSecs)
		{
			// Hands Refresh_posicion to the platform timer, which calls it every IntervaloSecs
			// seconds; how the returned bool affects the timer depends on the IDevice
			// implementation.
			DependencyService.Get<IDevice>().StartTimer(TimeSpan.FromSeconds(IntervaloSecs), Refresh_posicion);
		}

		public static async Task<bool> Refresh_posicion()
		{
			try
			{
				// Waits up to 30 seconds for a medium-accuracy fix.
				Location location = await Geolocation.GetLocationAsync(new GeolocationRequest(GeolocationAccuracy.Medium, new TimeSpan(0, 0, 30)));
        
                AppBase.LastLatitud = location.Latitude;
				AppBase.LastLongitud = location.Longitude;

				AppBase.bErrorPosicion = false;
			}
			catch
			{
				// On failure the last known coordinates stay unchanged, and bErrorPosicion marks
				// them as stale.
				AppBase.bErrorPosicion = true;
			}

			// Returns true whether or not the fix succeeded; success is reported only through
			// bErrorPosicion.
			return true;
		}

		/// <summary>
		/// Check to see if location is availible
		/// </summary>
		/// <returns>True is Location is availible, false if not</returns>
		public static async Task<bool> IsLocationAvailable()
		{
			try
			{
				// Make sure GPS is on, this throws an exception if not.
				Location location = await Geolocation.GetLocationAsync(new GeolocationRequest(GeolocationAccuracy.Medium));
				// A null result means no fix could be obtained, and it is treated the same as the
				// exceptions below.
				if (location == null)
					return false;

				return true;
			}
			catch (FeatureNotSupportedException)
			{
				// Handle not supported on device exception
				return false;
			}
			catch (FeatureNotEnabledException)
			{
				// Handle not enabled on device exception
				return false;
			}
			catch (PermissionException)
			{
				// Handle permission exception
				return false;
			}
			catch (Exception)
			{
				// Unable to get location
				return false;
			}
		}

		/// <summary>
		/// Abrir cámara para hacer foto
		/// </summary>
		/// <returns></returns>
		public static async Task<FilePicked> TakePhotoAsync()
		{
			// The initial empty instance is always replaced: a cancelled capture gives null from
			// LoadPhotoAsync, and every caught error sets null.
			FilePicked PhotoRes = new FilePicked();
			FileResult photo = null;

			try
			{
				photo = await MediaPicker.CapturePhotoAsync();
				PhotoRes = LoadPhotoAsync(photo);
			}
			catch (FeatureNotSupportedException)
			{
				// Feature is not supported on the device
				await Mensajes_ErrorAsync(AppResources.ErrNotSuported, "Error");
				PhotoRes = null;
			}
			catch (PermissionException)
			{
				await Mensajes_ErrorAsync(AppResources.ErrNotPermision, "Error");
				PhotoRes = null;
				// Permissions not granted
			}
			catch (Exception ex)
			{
				// Other errors show nothing to the user; they are only written to the console.
				Console.WriteLine($"CapturePhotoAsync THREW: {ex.Message}");
				PhotoRes = null;
			}
			return PhotoRes;
		}

		public static async Task<FilePicked> OpenPhotoAsync()
		{
			// Same flow as TakePhotoAsync but picks an existing image; the console text still says
			// CapturePhotoAsync.
			FilePicked PhotoRes = new FilePicked();
			FileResult photo = null;
			try
			{
				photo = await MediaPicker.PickPhotoAsync(new MediaPickerOptions { Title = AppResources.SeleccioneFichero });
				PhotoRes = LoadPhotoAsync(photo);
			}
			catch (FeatureNotSupportedException)
			{
				// Feature is not supported on the device
				await Mensajes_ErrorAsync(AppResources.ErrNotSuported, "Error");
				PhotoRes = null;
			}
			catch (PermissionException)
			{
				await Mensajes_ErrorAsync(AppResources.ErrNotPermision, "Error");
				PhotoRes = null;
				// Permissions not granted
			}
			catch (Exception ex)
			{
				Console.WriteLine($"CapturePhotoAsync THREW: {ex.Message}");
				PhotoRes = null;
			}
			return PhotoRes;
		}

		/// <summary>
		/// Runs synchronously. A null FileResult means the user cancelled, which is passed on as
		/// null.
		/// </summary>
		private static FilePicked LoadPhotoAsync(FileResult photo)
		{
			if (photo == null)
			{
				// canceled
				return null;
			}

			FilePicked PhotoRes = new FilePicked
			{
				ContentType = photo.ContentType,
				NombreFichero = photo.FileName,
				FullPath = photo.FullPath
			};

			// Decodes the full image from disk before ReduceImage works on f.img.
			PhotoRes.img = SKBitmap.Decode(PhotoRes.FullPath);
			PhotoRes.ReduceImage();

			return PhotoRes;
		}

		public static string CreateThumbnail(FilePicked f, string fileName)
		{
			// Decodes again from FullPath, replacing any bitmap already in f.img.
			f.img = SKBitmap.Decode(f.FullPath);
			int height = f.img.Height;
			int width = f.img.Width;
			int newWidth = width;
			int newHeight = height;
			// Images whose sides are both 1080 or less keep their size. For 2000x1000 the ratio is
			// 2, giving first 2160x1080; the width is too large, so it becomes 1080x540. For
			// 1000x2000 the ratio is 0.5, giving 540x1080, which already fits.
			if (height > 1080 || width > 1080)
			{
				int maxHeight = 1080;
				int maxWidth = 1080;

				float ratio = (float)width / (float)height;
				newWidth = (int)(maxWidth * ratio);
				newHeight = (int)(newWidth / ratio);
				if (newWidth > maxWidth || newHeight > maxHeight)
				{
					if (newWidth > newHeight)
					{
						newWidth = maxWidth;
						newHeight = (int)(newWidth / ratio);
					}
					else
					{
						newHeight = maxHeight;
						newWidth = (int)(newHeight * ratio);
					}
				}
			}

			// Re-encodes as JPEG at quality 80, so the thumbnail is always JPEG whatever the
			// source format.
			SKData imgMin = f.img.Resize(new SKImageInfo(newWidth, newHeight),
					SKFilterQuality.Medium).Encode(SKEncodedImageFormat.Jpeg, 80);
			string strFile;
			// The file goes under the app's LocalApplicationData folder using the caller's name,
			// and its full path is returned.
			using (var steamMin = File.OpenWrite(strFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), fileName)))
				imgMin.SaveTo(steamMin);

			return strFile;
		}

		public static void CultureCheck()
		{
			// AdvConfig.Cultura must be a valid culture name, or the CultureInfo constructor
			// throws.
			CultureInfo cultureInfo = new CultureInfo(AdvConfig.Cultura);

			// Only the current thread's UI culture is changed. AppResources.Culture is also set so
			// resource lookups follow AdvConfig.Cultura.
			Thread.CurrentThread.CurrentUICulture = cultureInfo;
			AppResources.Culture = cultureInfo;
		}

		public static string GetString(string texto, string DefaultValue = "")
		{
			ResourceManager res_man = AppResources.ResourceManager;

			try
			{
				// ResourceManager.GetString returns null for a key it cannot find, so DefaultValue
				// is used only when the lookup throws.
				return res_man.GetString(texto);
			}
			catch (Exception)
			{
				return DefaultValue;
			}
		}
		#endregion "Aux Helpers"
	}
}
