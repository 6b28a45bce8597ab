// Stand-in for Acr.UserDialogs, which no registry here serves and which needs a phone's
// native dialogs. Alerts, confirmations and action sheets go through the current page's own
// Xamarin.Forms dialogs (DisplayAlert / DisplayActionSheet); the loading indicator prints a line.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Acr.UserDialogs
{
    /// <summary>
    /// Alerts, confirmations and action sheets all go through OnPage, which runs them on the main
    /// thread against the page on screen; when there is no page, the text is printed and a fixed
    /// result is returned.
    /// </summary>
    public sealed class UserDialogs
    {
        public static UserDialogs Instance { get; } = new UserDialogs();

        /// <summary>
        /// Unlike Acr.UserDialogs, which shows a loading dialog, this stub only prints the title to
        /// the console.
        /// </summary>
        public void ShowLoading(string title) => Console.WriteLine("[loading] " + title);

        public void HideLoading() => Console.WriteLine("[loading done]");

        public void Alert(string message, string title = null, string okText = "OK") => _ = AlertAsync(message, title, okText);

        public Task AlertAsync(string message, string title = null, string okText = "OK") =>
            OnPage(async page => { await page.DisplayAlert(title, message, okText); return true; }, true, message);

        public Task<bool> ConfirmAsync(ConfirmConfig config) =>
            OnPage(page => page.DisplayAlert(config.Title, config.Message, config.OkText, config.CancelText), false, config.Message);

        public void ActionSheet(ActionSheetConfig config)
        {
            _ = OnPage(async page =>
            {
                string chosen = await page.DisplayActionSheet(config.Title, config.CancelText, null, config.Options.Select(o => o.Text).ToArray());
                int index = config.Options.FindIndex(o => o.Text == chosen);
                if (index >= 0) config.Options[index].Action?.Invoke();
                else config.CancelAction?.Invoke();
                return true;
            }, false, config.Title);
        }

        /// <summary>The page on screen: top modal page, else the Shell's, flyout detail's or navigation page's current page.</summary>
        static Page CurrentPage()
        {
            var main = Application.Current?.MainPage;
            if (main == null) return null;
            var modals = main.Navigation.ModalStack;
            var page = modals.Count > 0 ? modals[modals.Count - 1]
                : Shell.Current?.CurrentPage ?? (main is FlyoutPage flyout ? flyout.Detail : main);
            return page is NavigationPage nav ? nav.CurrentPage : page;
        }

        static Task<T> OnPage<T>(Func<Page, Task<T>> show, T noPage, string text)
        {
            var done = new TaskCompletionSource<T>();
            async void Run()
            {
                try
                {
                    var page = CurrentPage();
                    if (page == null) { Console.WriteLine("[alert] " + text); done.SetResult(noPage); }
                    else done.SetResult(await show(page));
                }
                catch (Exception ex) { done.SetException(ex); }
            }
            if (Device.IsInvokeRequired) Device.BeginInvokeOnMainThread(Run); else Run();
            return done.Task;
        }
    }

    public class ConfirmConfig
    {
        public string Title { get; set; }
        public string Message { get; set; }
        public string OkText { get; set; } = "OK";
        public string CancelText { get; set; } = "Cancel";
    }

    public class ActionSheetConfig
    {
        public string Title { get; set; }
        internal List<(string Text, Action Action)> Options { get; } = new List<(string Text, Action Action)>();
        internal string CancelText { get; private set; }
        internal Action CancelAction { get; private set; }

        /// <summary>
        /// The icon argument is ignored here, whereas Acr.UserDialogs shows it beside the option.
        /// </summary>
        public ActionSheetConfig Add(string text, Action action = null, string icon = null)
        {
            Options.Add((text, action));
            return this;
        }

        public ActionSheetConfig SetCancel(string text = "Cancel", Action action = null)
        {
            CancelText = text;
            CancelAction = action;
            return this;
        }
    }
}
