/*
 * Shows modal text-input popups and suspends the caller until the user closes one. Each method
 * wraps a text input view in an InputAlertDialogBase and hooks button handlers that complete the
 * popup's PageClosedTaskCompletionSource. It then pushes the popup, awaits PageClosedTask and pops
 * it again. InputBox_stringSiNo reports Yes or No with the text and condition, while
 * InputBox_string returns only the text and rethrows failures with a trail of the steps reached.
 */
using System;
using System.Text;
using System.Threading.Tasks;
using ObleVex.Forms.Resx;
using ObleVex.Views.Controls.TextInput;
using Rg.Plugins.Popup.Contracts;
using Rg.Plugins.Popup.Services;
using Xamarin.Forms;

namespace ObleVex.Code
{
    class AppPopups
    {

        /// <summary>
        /// Yes fills Texto and Condicion from the view, while No sets only Resultado, so after No
        /// Texto stays null and Condicion false.
        /// </summary>
        public static async Task<DialogResultClass> InputBox_stringSiNo(string texto, string texto_boton_si = "Aceptar", string texto_boton_no = "Cancelar", string texto_validación = "El campo es obligatorio.", string texto_textbox = "Esbriba aquí", string texto_condicion = "", bool isNumeric = false)
        {

            var res = new DialogResultClass();
            var inputview = new TextInputViewYesNo(texto, texto_textbox, texto_boton_si, texto_boton_no, texto_validación, texto_condicion, isNumeric);
            var popup = new InputAlertDialogBase<string>(inputview);


            inputview.YesButtonEventHandler += (object sender, EventArgs obj) =>
            {
                // Null or empty input leaves the task uncompleted, so the popup stays open and
                // only the validation label appears.
                if (!string.IsNullOrEmpty(((TextInputViewYesNo)sender).TextInputResult))
                {
                    ((TextInputViewYesNo)sender).IsValidationLabelVisible = false;
                    res.Resultado = DialogResult.Yes;
                    res.Texto = ((TextInputViewYesNo)sender).TextInputResult;
                    res.Condicion = ((TextInputViewYesNo)sender).Condicion;
                    // Completing the source releases the await on PageClosedTask below, and this
                    // method never reads the string it is given.
                    popup.PageClosedTaskCompletionSource.SetResult("6");
                }
                else
                {
                    ((TextInputViewYesNo)sender).IsValidationLabelVisible = true;
                }
            };

            inputview.NoButtonEventHandler += (object sender, EventArgs obj) =>
            {
                res.Resultado = DialogResult.No;
                popup.PageClosedTaskCompletionSource.SetResult("7");
            };



            // The order of steps matters: push the popup, wait for a button handler to complete
            // the task, then PopAsync removes the popup on top of the stack.
            await PopupNavigation.Instance.PushAsync(popup, true);

            await popup.PageClosedTask;

            await PopupNavigation.Instance.PopAsync(true);

            return res;
        }




        public static async Task<string> InputBox_string(string texto, string texto_boton = "Aceptar", string texto_validación = "El campo es obligatorio.", string texto_textbox = "Esbriba aquí", bool isNumeric = false)
        {
            var sb = new StringBuilder();
            string res = "";
            TextInputView inputview;

            try
            {
                // Each marker records how far the method got, so a constructor failure in
                // InputAlertDialogBase leaves the trail "01-02-" in the thrown message.
                sb.Append("01-");
                inputview = new TextInputView(texto, texto_textbox, texto_boton, texto_validación, isNumeric);
                sb.Append("02-");
                var popup = new InputAlertDialogBase<string>(inputview);
                sb.Append("03-");
                inputview.CloseButtonEventHandler += (object sender, EventArgs obj) =>
                {
                    if (!string.IsNullOrEmpty(((TextInputView)sender).TextInputResult))
                    {
                        ((TextInputView)sender).IsValidationLabelVisible = false;
                        popup.PageClosedTaskCompletionSource.SetResult(((TextInputView)sender).TextInputResult);
                    }
                    else
                    {
                        ((TextInputView)sender).IsValidationLabelVisible = true;
                    }
                };


                sb.Append("04-");

                await PopupNavigation.Instance.PushAsync(popup, true);
                sb.Append("05-");
                res = await popup.PageClosedTask;
                sb.Append("06-");
                await PopupNavigation.Instance.PopAsync(true);
                sb.Append("07-");


            }
            catch (Exception ex)
            {
                // The thrown message holds the trail and ex.Message only as text, so the caller
                // sees which step failed.
                sb.AppendFormat("{0} - Err: {1}", sb.ToString(), ex.Message);
                throw new Exception(sb.ToString());
            }

            return res;

        }
    }


    /// <summary>
    /// Holds what the button handlers of InputBox_stringSiNo wrote before the popup closed.
    /// </summary>
    internal class DialogResultClass
    {
        public DialogResult Resultado { get; set; }
        public string Texto { get; set; }
        public bool Condicion { get; set; }
    }






}
