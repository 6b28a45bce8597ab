using System.Threading.Tasks;
using Rg.Plugins.Popup.Pages;
using Xamarin.Forms;

namespace ObleVex.Views.Controls.TextInput
{
    /// <summary>
    /// Popup page that shows an input view (TextInputView, TextInputViewYesNo) as its content.
    /// The view's handlers complete PageClosedTaskCompletionSource; the caller awaits
    /// PageClosedTask and then pops the popup.
    /// </summary>
    public class InputAlertDialogBase<T> : PopupPage
    {
        public TaskCompletionSource<T> PageClosedTaskCompletionSource { get; }

        public Task<T> PageClosedTask => PageClosedTaskCompletionSource.Task;

        public InputAlertDialogBase(View contentBody)
        {
            Content = contentBody;
            PageClosedTaskCompletionSource = new TaskCompletionSource<T>();
        }
    }
}
