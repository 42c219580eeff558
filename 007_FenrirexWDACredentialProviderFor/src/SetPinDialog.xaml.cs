/*
 * Lets a user set a numeric PIN. The new PIN is typed twice into password boxes and checked
 * locally for minimum length, match and number format, in that order, before it is sent over the
 * named pipe. The minimum length is read from the service when the window is constructed. Bound
 * dependency properties switch between the instruction, error, progress and result views. Each
 * validation message is also set as help text on the new-PIN box, where UI Automation clients can
 * read it.
 */
using Fenrirex.WDA.CredentialProvider.Forms.EmbeddedResources;
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Automation;


namespace Fenrirex.WDA.CredentialProvider.Forms
{
    public partial class SetPinDialog : Window
    {

        public static readonly DependencyProperty ShowErrorTextProperty = DependencyProperty.Register("ShowErrorText", typeof(bool), typeof(SetPinDialog), new PropertyMetadata(false));
        public static readonly DependencyProperty ShowInstructionTextProperty = DependencyProperty.Register("ShowInstructionText", typeof(bool), typeof(SetPinDialog), new PropertyMetadata(true));
        public static readonly DependencyProperty ShowProgressProperty = DependencyProperty.Register("ShowProgress", typeof(bool), typeof(SetPinDialog), new PropertyMetadata(false));
        public static readonly DependencyProperty ShowResultProperty = DependencyProperty.Register("ShowResult", typeof(bool), typeof(SetPinDialog), new PropertyMetadata(false));
        public static readonly DependencyProperty HideResultProperty = DependencyProperty.Register("HideResult", typeof(bool), typeof(SetPinDialog), new PropertyMetadata(true));
        public static readonly DependencyProperty SaveButtonEnabledProperty = DependencyProperty.Register("SaveButtonEnabled", typeof(bool), typeof(SetPinDialog), new PropertyMetadata(false));
        public static readonly DependencyProperty ClearButtonEnabledProperty = DependencyProperty.Register("ClearButtonEnabled", typeof(bool), typeof(SetPinDialog), new PropertyMetadata(false));
        public static readonly DependencyProperty ErrorTextProperty = DependencyProperty.Register("ErrorText", typeof(string), typeof(SetPinDialog), new PropertyMetadata(""));

        public bool ShowErrorText
        {
            get { return (bool)GetValue(ShowErrorTextProperty); }
            set { SetValue(ShowErrorTextProperty, value); }
        }

        public bool ShowInstructionText
        {
            get { return (bool)GetValue(ShowInstructionTextProperty); }
            set { SetValue(ShowInstructionTextProperty, value); }
        }

        public bool ShowResult
        {
            get { return (bool)GetValue(ShowResultProperty); }
            set { SetValue(ShowResultProperty, value); }
        }

        public bool HideResult
        {
            get { return (bool)GetValue(HideResultProperty); }
            set { SetValue(HideResultProperty, value); }
        }

        public bool ShowProgress
        {
            get { return (bool)GetValue(ShowProgressProperty); }
            set { SetValue(ShowProgressProperty, value); }
        }

        public bool SaveButtonEnabled
        {
            get { return (bool)GetValue(SaveButtonEnabledProperty); }
            set { SetValue(SaveButtonEnabledProperty, value); }
        }

        public bool ClearButtonEnabled
        {
            get { return (bool)GetValue(ClearButtonEnabledProperty); }
            set { SetValue(ClearButtonEnabledProperty, value); }
        }

        public string ErrorText
        {
            get { return (string)GetValue(ErrorTextProperty); }
            set
            {
                SetValue(ErrorTextProperty, value);
                // A non-empty message hides the instruction text; an empty one shows it again.
                ShowErrorText = !String.IsNullOrEmpty(value);
                ShowInstructionText = !ShowErrorText;
            }
        }

        private string _accountName;
        /// <summary>
        /// Set from the service in LoadValues, with no local default.
        /// </summary>
        private int _minimumPinSize;

        public SetPinDialog(string accountName)
        {
            Common.Log.AddHeader1("SetPinDialog Constructor");
            Common.Log.AddText("    accountName: " + accountName, true, ".ctor");

            InitializeComponent();

            this.DataContext = this;

            _accountName = accountName;

            LoadValues();
        }

        public SetPinDialog(string accountName, ServiceNamedPipe namedPipe)
        {
            Common.Log.AddHeader1("SetPinDialog Constructor (named pipe)");
            Common.Log.AddText("                accountName: " + accountName, true, ".ctor");
            // Logs only whether a pipe was passed, not its contents.
            Common.Log.AddText("                  namedPipe: " + (namedPipe == null ? "null" : "object"), true, ".ctor");

            InitializeComponent();

            // Must come before LoadValues, which queries the pipe.
            Common.InitialiseNamedPipe(namedPipe);

            this.DataContext = this;

            _accountName = accountName;

            LoadValues();
        }

        private void LoadValues()
        {
            Common.Log.AddHeader2("LoadValues");

            // This lookup has no exception handling, so a failure propagates out of the
            // constructor.
            _minimumPinSize = Common.NamedPipe.GetMinimumPINPassPinCodeLength();
        }

        private async void SaveButton_Click(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2("SaveButton_Click");

            ErrorText = "";
            // Clears earlier help text so that a stale error is not announced with the new result.
            AutomationProperties.SetHelpText(NewPinPasswordBox, "");

            string newPin = NewPinPasswordBox.Password;
            string confirmPin = ConfirmPinPasswordBox.Password;

            // Length is checked first, so a short PIN reports the length rule even if the two
            // entries differ.
            if (newPin.Length < _minimumPinSize)
            {
                ErrorText = Resource.PinValidateMinimumLength.Replace("{length}", _minimumPinSize.ToString());
                AutomationProperties.SetHelpText(NewPinPasswordBox, ErrorText);
                return;
            }

            if (newPin != confirmPin)
            {
                ErrorText = Resource.PinValidateNoMatch;
                AutomationProperties.SetHelpText(NewPinPasswordBox, ErrorText);
                return;
            }

            // Int32.TryParse also rejects digit strings above 2147483647. For example, the
            // 10-digit 9999999999 is reported as not numeric.
            if (Int32.TryParse(newPin, out _) == false)
            {
                ErrorText = Fenrirex.WDA.CredentialProvider.Forms.EmbeddedResources.Resource.PinValidateNotNumeric;
                AutomationProperties.SetHelpText(NewPinPasswordBox, ErrorText);
                return;
            }

            try
            {
                ShowInstructionText = false;
                ShowProgress = true;

                HideResult = false;

                // Yields to the dispatcher so the progress view can appear before the pipe call.
                await Task.Delay(500);

                int changePINResult = Common.NamedPipe.PINPassChangePin(_accountName, newPin);

                // Only 0 counts as success; it returns and leaves the result view shown. Any other
                // code, like an exception, falls through to the generic internal error below.
                if (changePINResult == 0)
                {
                    ShowResult = true;
                    ShowProgress = false;
                    return;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($@"An exception occurred saving an otc pin. {ex}", true, nameof(SaveButton_Click));
            }

            // Shared failure path: it sets one message and help text, hides progress and hides the
            // result area again.
            ErrorText = Resource.PinValidateInternalError;
            AutomationProperties.SetHelpText(NewPinPasswordBox, ErrorText);

            ShowProgress = false;

            HideResult = true;
        }

        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2("CloseButton_Click");

            Common.Log.AddText("Setting Dialog Result to true", true, nameof(CloseButton_Click));

            // Closes a modally shown window with a true result.
            this.DialogResult = true;
        }

        private void ClearButton_Click(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2("ClearButton_Click");

            NewPinPasswordBox.Clear();
            ConfirmPinPasswordBox.Clear();
            // Sets the flags directly rather than through ErrorText, so the previous message stays
            // stored but hidden.
            ShowErrorText = false;
            ShowInstructionText = true;
        }

        private void PasswordBox_PasswordChanged(object sender, RoutedEventArgs e)
        {
            // Save and Clear both need text in both boxes; emptying either box disables both
            // buttons.
            bool enabled = NewPinPasswordBox.Password.Length > 0 && ConfirmPinPasswordBox.Password.Length > 0;

            SaveButtonEnabled = enabled;
            ClearButtonEnabled = enabled;
        }
    }
}
