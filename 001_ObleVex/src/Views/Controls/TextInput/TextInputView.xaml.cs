/*
 * Builds a one-field input form. The constructor fills in the title, placeholder, close caption
 * and validation text, and switches to a numeric keyboard when asked. Each text change copies the
 * entry's text into TextInputResult. A close tap is passed on to whatever handler the owner put in
 * CloseButtonEventHandler.
 */
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Controls.TextInput
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class TextInputView : ContentView
    {
        public EventHandler CloseButtonEventHandler { get; set; }

        /// <summary>
        /// This is the text the user entered into the entry
        /// </summary>
        public string TextInputResult { get; set; }

        public TextInputView(string titleText, string placeHolderText, string closeButtonText, string validationLabelText, bool isNumeric = false)
        {
            InitializeComponent();

            TitleLabel.Text = titleText;
            InputEntry.Placeholder = placeHolderText;
            CloseButton.Text = closeButtonText;
            ValidationLabel.Text = validationLabelText;

            CloseButton.Clicked += CloseButton_Clicked;

            InputEntry.TextChanged += InputEntry_TextChanged;

            if (isNumeric) { InputEntry.Keyboard = Keyboard.Numeric; }
        }

        void CloseButton_Clicked(object sender, System.EventArgs e)
        {
            CloseButtonEventHandler?.Invoke(this, e);
        }

        void InputEntry_TextChanged(object sender, TextChangedEventArgs e)
        {
            // TextInputResult stays null until the first edit, so reading it after a close with no
            // typing gives null rather than an empty string.
            TextInputResult = InputEntry.Text;
        }

        /// <summary>
        /// The callback runs only when the value changes, so the label keeps its XAML visibility
        /// until this is first set to true.
        /// </summary>
        public static readonly BindableProperty IsValidationLabelVisibleProperty = BindableProperty.Create(
            propertyName: "IsValidationLabelVisible",
            returnType: typeof(bool),
            declaringType: typeof(TextInputView),
            defaultValue: false,
            propertyChanged: (bindable, value, newValue) =>
            {
                ((TextInputView)bindable).ValidationLabel.IsVisible = (bool)newValue;
            });

        public bool IsValidationLabelVisible
        {
            get { return (bool)GetValue(IsValidationLabelVisibleProperty); }
            set { SetValue(IsValidationLabelVisibleProperty, value); }
        }
    }
}
