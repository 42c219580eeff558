/*
 * Lets the user choose a new numeric PIN for an account and sends it over `Common.NamedPipe`. The
 * minimum PIN length is read from the pipe once, during construction. Save checks the PIN in three
 * steps and stops at the first one that fails, then calls the pipe. Boolean dependency properties,
 * bound through `DataContext = this`, switch the instruction, error, progress and result areas on
 * and off. The two-argument constructor hands its pipe to `Common` before `LoadValues` queries it;
 * the one-argument constructor uses whatever pipe `Common` already holds.
 */
using Fenrirex.WDA.CredentialProvider.Forms.EmbeddedResources;
using System;
using System.Windows;
using System.Windows.Automation;


namespace Fenrirex.WDA.CredentialProvider.Forms
{
    /// <summary>
    /// Interaction logic for SetYubikeyOtpPinDialog.xaml
    /// </summary>
    public partial class SetYubikeyOtpPinDialog : Window
    {
        /// <summary>
        /// Defaults to false. It is changed by the `ErrorText` setter and reset by
        /// `ClearButton_Click`.
        /// </summary>
        public static readonly DependencyProperty ShowErrorTextProperty = DependencyProperty.Register("ShowErrorText", typeof(Boolean), typeof(SetYubikeyOtpPinDialog), new PropertyMetadata(false));
        public Boolean ShowErrorText
        {
            get { return (bool)GetValue(ShowErrorTextProperty); }
            set { SetValue(ShowErrorTextProperty, value); }
        }
        /// <summary>
        /// Defaults to true. The `ErrorText` setter keeps it the inverse of `ShowErrorText`.
        /// </summary>
        public static readonly DependencyProperty ShowInstructionTextProperty = DependencyProperty.Register("ShowInstructionText", typeof(Boolean), typeof(SetYubikeyOtpPinDialog), new PropertyMetadata(true));
        public Boolean ShowInstructionText
        {
            get { return (bool)GetValue(ShowInstructionTextProperty); }
            set { SetValue(ShowInstructionTextProperty, value); }
        }
        /// <summary>
        /// `ShowResult` and `HideResult` are independent, not derived from each other. Only a
        /// successful save sets `ShowResult`, and nothing here sets it back to false.
        /// </summary>
        public static readonly DependencyProperty ShowResultProperty = DependencyProperty.Register("ShowResult", typeof(Boolean), typeof(SetYubikeyOtpPinDialog), new PropertyMetadata(false));
        public Boolean ShowResult
        {
            get { return (bool)GetValue(ShowResultProperty); }
            set { SetValue(ShowResultProperty, value); }
        }
        /// <summary>
        /// Save sets this false before calling the pipe and back to true on any failure.
        /// </summary>
        public static readonly DependencyProperty HideResultProperty = DependencyProperty.Register("HideResult", typeof(Boolean), typeof(SetYubikeyOtpPinDialog), new PropertyMetadata(true));
        public Boolean HideResult
        {
            get { return (bool)GetValue(HideResultProperty); }
            set { SetValue(HideResultProperty, value); }
        }
        public static readonly DependencyProperty ShowProgressProperty = DependencyProperty.Register("ShowProgress", typeof(Boolean), typeof(SetYubikeyOtpPinDialog), new PropertyMetadata(false));
        public Boolean ShowProgress
        {
            get { return (bool)GetValue(ShowProgressProperty); }
            set { SetValue(ShowProgressProperty, value); }
        }
        /// <summary>
        /// Starts false, so Save and Clear stay disabled until `PasswordBox_PasswordChanged` finds
        /// text in both boxes.
        /// </summary>
        public static readonly DependencyProperty SaveButtonEnabledProperty = DependencyProperty.Register("SaveButtonEnabled", typeof(Boolean), typeof(SetYubikeyOtpPinDialog), new PropertyMetadata(false));
        public Boolean SaveButtonEnabled
        {
            get { return (bool)GetValue(SaveButtonEnabledProperty); }
            set { SetValue(SaveButtonEnabledProperty, value); }
        }
        public static readonly DependencyProperty ClearButtonEnabledProperty = DependencyProperty.Register("ClearButtonEnabled", typeof(Boolean), typeof(SetYubikeyOtpPinDialog), new PropertyMetadata(false));
        public Boolean ClearButtonEnabled
        {
            get { return (bool)GetValue(ClearButtonEnabledProperty); }
            set { SetValue(ClearButtonEnabledProperty, value); }
        }
        public static readonly DependencyProperty ErrorTextProperty = DependencyProperty.Register("ErrorText", typeof(String), typeof(SetYubikeyOtpPinDialog), new PropertyMetadata(""));
        public String ErrorText
        {
            get { return (String)GetValue(ErrorTextProperty); }
            set
            {
                SetValue(ErrorTextProperty, value);
                // For example, assigning "" gives `ShowErrorText` false and `ShowInstructionText`
                // true; any non-empty text reverses both.
                ShowErrorText = !String.IsNullOrEmpty(value);
                ShowInstructionText = !ShowErrorText;
            }
        }
        private string _accountName;
        /// <summary>
        /// Stays 0 until `LoadValues` fills it from the pipe.
        /// </summary>
        private int _minimumPinSize;
        public SetYubikeyOtpPinDialog(string accountName)
        {
            Common.Log.AddHeader1("SetYubikeyOtpPinDialog Constructor");
            Common.Log.AddText("    accountName: " + accountName, true, ".ctor");
            InitializeComponent();
            DataContext = this;
            _accountName = accountName;
            LoadValues();
        }
        public SetYubikeyOtpPinDialog(string accountName, ServiceNamedPipe namedPipe)
        {
            Common.Log.AddHeader1("SetYubikeyOtpPinDialog Constructor (named pipe)");
            Common.Log.AddText("                accountName: " + accountName, true, ".ctor");
            Common.Log.AddText("                  namedPipe: " + (namedPipe == null ? "null" : "object"), true, ".ctor");
            InitializeComponent();
            // This must run before `LoadValues`, because `LoadValues` queries `Common.NamedPipe`.
            Common.InitialiseNamedPipe(namedPipe);
            DataContext = this;
            _accountName = accountName;
            LoadValues();
        }
        private void LoadValues()
        {
            Common.Log.AddHeader2("LoadValues");
            _minimumPinSize = Common.NamedPipe.GetMinimumYubiKeyOtpPinCodeLength();
        }
        private async void SaveButton_Click(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2("SaveButton_Click");
            // Clears the previous error and screen-reader help text so that a passing attempt
            // shows the instructions again.
            ErrorText = "";
            AutomationProperties.SetHelpText(NewPinPasswordBox, "");
            string newPin = NewPinPasswordBox.Password;
            string confirmPin = ConfirmPinPasswordBox.Password;
            // The checks run in order: length, then match, then numeric. With a minimum of 6,
            // "12345" fails on length even if the confirmation differs. The length count is on
            // characters, so "000123" passes.
            if(newPin.Length < _minimumPinSize)
            {
                // The "{length}" placeholder becomes the minimum, for example "6".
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
            // Any string that `Int32.TryParse` accepts with default styles passes, which allows
            // surrounding white space and a leading sign. A digit string above 2147483647 fails
            // here. The parsed number is discarded, and the original string is what gets sent.
            if (!Int32.TryParse(newPin, out Int32 newPinInt))
            {
                ErrorText = Resource.PinValidateNotNumeric;
                AutomationProperties.SetHelpText(NewPinPasswordBox, ErrorText);
                return;
            }
            try
            {
                ShowInstructionText = false;
                ShowProgress = true;
                HideResult = false;
                // The 500 ms await returns control to the dispatcher so the progress area can
                // render. Execution then resumes on the UI thread, where the pipe call blocks.
                await System.Threading.Tasks.Task.Delay(500);
                // A return of 0 means success; any other value takes the error path.
                if (Common.NamedPipe.YubiKeyOtpChangePin(_accountName, newPin) == 0)
                {
                    ShowResult = true;
                    ShowProgress = false;
                }
                else
                {
                    ErrorText = Resource.PinValidateInternalError;
                    AutomationProperties.SetHelpText(NewPinPasswordBox, ErrorText);
                    ShowProgress = false;
                    HideResult = true;
                }
            }
            catch (Exception ex)
            {
                // Exceptions are caught here because this handler is `async void`, so nothing else
                // would observe them. The resulting UI state matches a non-zero return.
                Common.Log.AddText($"An exception occurred saving a yubikey otp pin. {ex}", true, "SaveButton_Click");
                ErrorText = Resource.PinValidateInternalError;
                AutomationProperties.SetHelpText(NewPinPasswordBox, ErrorText);
                ShowProgress = false;
                HideResult = true;
            }
        }
        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2("CloseButton_Click");
            Common.Log.AddText("Setting Dialog Result to true", true, "CloseButton_Click");
            // Closes the dialog with a true result whether or not a PIN was saved.
            DialogResult = true;
        }
        private void ClearButton_Click(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2("ClearButton_Click");
            NewPinPasswordBox.Clear();
            ConfirmPinPasswordBox.Clear();
            // Sets the flags directly, so `ErrorText` keeps its old string while being hidden.
            ShowErrorText = false;
            ShowInstructionText = true;
        }
        private void PasswordBox_PasswordChanged(object sender, RoutedEventArgs e)
        {
            // Both boxes must be non-empty; if either is empty, both buttons are disabled.
            bool enabled = NewPinPasswordBox.Password.Length > 0 && ConfirmPinPasswordBox.Password.Length > 0;
            SaveButtonEnabled = enabled;
            ClearButtonEnabled = enabled;
        }
    }
}
