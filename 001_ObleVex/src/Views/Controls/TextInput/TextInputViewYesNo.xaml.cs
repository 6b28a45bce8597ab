/*
 * A reusable input view that shows a title, a text entry and Yes/No buttons, and passes each
 * button click on to caller-supplied handlers with the view itself as sender. Each change to the
 * entry's text is copied into TextInputResult, and the condition toggle's state into Condicion, so
 * a handler can read both from the sender. The validation label's visibility follows the bindable
 * IsValidationLabelVisible property.
 */
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Controls.TextInput
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class TextInputViewYesNo : ContentView
    {
        /// <summary>
        /// Raised with this view as sender rather than the button. While null, clicks do nothing.
        /// </summary>
        public EventHandler YesButtonEventHandler { get; set; }
        public EventHandler NoButtonEventHandler { get; set; }

        /// <summary>
        /// This is the text the user entered into the entry
        /// </summary>
        public string TextInputResult { get; set; }

        /// <summary>
        /// Mirrors the toggle each time ChkCondicion_Toggled runs, and stays false until then.
        /// </summary>
        public bool Condicion { get; set; }

        public TextInputViewYesNo(string titleText, string placeHolderText, string YesButtonText, string NoButtonText, string validationLabelText, string CondicionText = "", bool isNumeric = false)
        {
            InitializeComponent();

            TitleLabel.Text = titleText;
            InputEntry.Placeholder = placeHolderText;
            YesButton.Text = YesButtonText;
            NoButton.Text = NoButtonText;
            ValidationLabel.Text = validationLabelText;


            YesButton.Clicked += YesButton_Clicked;
            NoButton.Clicked += NoButton_Clicked;

            InputEntry.TextChanged += InputEntry_TextChanged;


            if (isNumeric) { InputEntry.Keyboard = Keyboard.Numeric; }

            // An empty CondicionText (the default) skips this block, so panel_condicion's
            // visibility is left unchanged.
            if (CondicionText != "")
            {
                lblCondicion.Text = CondicionText;
                panel_condicion.IsVisible = true;
            }
        }

        void NoButton_Clicked(object sender, System.EventArgs e)
        {
            NoButtonEventHandler?.Invoke(this, e);
        }

        void YesButton_Clicked(object sender, System.EventArgs e)
        {
            YesButtonEventHandler?.Invoke(this, e);
        }

        void InputEntry_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Until the first text change, TextInputResult keeps its prior value, which is null by
            // default.
            TextInputResult = InputEntry.Text;
        }

        public static readonly BindableProperty IsValidationLabelVisibleProperty = BindableProperty.Create(
            propertyName: "IsValidationLabelVisible",
            returnType: typeof(bool),
            declaringType: typeof(TextInputViewYesNo),
            defaultValue: false,
            propertyChanged: (bindable, value, newValue) =>
            {
                // This callback runs only when the value actually changes, so the label's
                // visibility is updated only on a real change.
                bool isvisible = (bool)newValue;

                if (isvisible)
                {
                    ((TextInputViewYesNo)bindable).ValidationLabel.IsVisible = true;
                }
                else
                {
                    ((TextInputViewYesNo)bindable).ValidationLabel.IsVisible = false;
                }
            });

        public bool IsValidationLabelVisible
        {
            get { return (bool)GetValue(IsValidationLabelVisibleProperty); }
            set { SetValue(IsValidationLabelVisibleProperty, value); }
        }

        private void ChkCondicion_Toggled(object sender, ToggledEventArgs e)
        {
            Condicion = chkCondicion.IsToggled;
        }
    }
}
