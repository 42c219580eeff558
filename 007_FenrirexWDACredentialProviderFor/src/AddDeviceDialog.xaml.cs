/*
 * Runs a two-step WPF dialog that registers a device for one account. Step 1 lets the user pick a
 * device type from a list built by LoadValues. DoNextStep then switches to step 2 and shows that
 * type's instructions, a QR code for phone and OATH types, and a device-id box that TextChanged
 * validates. SaveButton_Click sends the account, type, id and the seed that came with the QR code
 * through Common.NamedPipe. The Show* dependency properties drive which panels the XAML shows.
 * LoadValues must run before DoNextStep, which reads the instruction table LoadValues builds.
 */
using Fenrirex.Core;
using Fenrirex.WDA.CredentialProvider.Forms;
using Fenrirex.WDA.CredentialProvider.Forms.EmbeddedResources;
using QRCoder;
using QRCoder.Xaml;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;

namespace Fenrirex.WDA.CredentialProvider.Forms
{
    /// <summary>
    /// Interaction logic for AddDeviceDialog.xaml
    /// </summary>
    public partial class AddDeviceDialog : Window
    {
        #region Private Fields

        /// <summary>
        /// Account the device is registered for; passed to the QR-code, OATH-url and save calls on
        /// Common.NamedPipe.
        /// </summary>
        private string _accountName;

        /// <summary>
        /// Picker items as (display text, type) tuples built by LoadValues and exposed to bindings
        /// through DeviceTypes.
        /// </summary>
        private CollectionView _deviceTypes;

        /// <summary>
        /// Chosen type. DoNextStep, TextChanged and Save all branch on it, so it must be set before
        /// step 2.
        /// </summary>
        private DeviceTypes _selectedDeviceType;

        /// <summary>
        /// Step-2 instruction text for each type, rebuilt by LoadValues. DoNextStep indexes it
        /// directly, so a selected type with no entry (OATH when _supportsOath is false) throws
        /// KeyNotFoundException.
        /// </summary>
        private Dictionary<DeviceTypes, string> _instructionsByType;

        /// <summary>
        /// Second value returned with the phone QR url, sent as the remote seed on Save. It is set
        /// to null for OATH and stays null when no QR code is made, for example for YubiKey or
        /// Windows types.
        /// </summary>
        private string _newRemoteSeed;

        /// <summary>
        /// The first constructor sets this from its argument; the second sets it only when opened
        /// for OATH, so OATH is listed and given instructions only then.
        /// </summary>
        private bool _supportsOath;
        #endregion Private Fields

        #region Dependency Properties

        /// <summary>
        /// The defaults give the opening state: step 1, the select-device instruction, the device
        /// id and its label and the commands are shown, and Save is enabled; error, progress,
        /// finish, QR code and step 2 are hidden.
        /// </summary>
        public static readonly DependencyProperty ShowErrorTextProperty = DependencyProperty.Register(nameof(ShowErrorText), typeof(bool), typeof(AddDeviceDialog), new PropertyMetadata(false));

        public static readonly DependencyProperty ShowInstructionTextProperty = DependencyProperty.Register(nameof(ShowInstructionText), typeof(bool), typeof(AddDeviceDialog), new PropertyMetadata(true));

        public static readonly DependencyProperty ShowProgressProperty = DependencyProperty.Register(nameof(ShowProgress), typeof(bool), typeof(AddDeviceDialog), new PropertyMetadata(false));

        public static readonly DependencyProperty ShowFinishProperty = DependencyProperty.Register(nameof(ShowFinish), typeof(bool), typeof(AddDeviceDialog), new PropertyMetadata(false));

        public static readonly DependencyProperty ShowStep1Property = DependencyProperty.Register(nameof(ShowStep1), typeof(bool), typeof(AddDeviceDialog), new PropertyMetadata(true));

        public static readonly DependencyProperty ShowStep2Property = DependencyProperty.Register(nameof(ShowStep2), typeof(bool), typeof(AddDeviceDialog), new PropertyMetadata(false));

        public static readonly DependencyProperty ShowQrCodeProperty = DependencyProperty.Register(nameof(ShowQrCode), typeof(bool), typeof(AddDeviceDialog), new PropertyMetadata(false));

        public static readonly DependencyProperty ShowDeviceIdProperty = DependencyProperty.Register(nameof(ShowDeviceId), typeof(bool), typeof(AddDeviceDialog), new PropertyMetadata(true));

        public static readonly DependencyProperty ShowDeviceIdLabelProperty = DependencyProperty.Register(nameof(ShowDeviceIdLabel), typeof(bool), typeof(AddDeviceDialog), new PropertyMetadata(true));

        public static readonly DependencyProperty ShowCommandsProperty = DependencyProperty.Register(nameof(ShowCommands), typeof(bool), typeof(AddDeviceDialog), new PropertyMetadata(true));

        public static readonly DependencyProperty SaveButtonEnabledProperty = DependencyProperty.Register(nameof(SaveButtonEnabled), typeof(bool), typeof(AddDeviceDialog), new PropertyMetadata(true));

        public static readonly DependencyProperty InstructionTextProperty = DependencyProperty.Register(nameof(InstructionText), typeof(string), typeof(AddDeviceDialog), new PropertyMetadata(Resource.AddDialogSelectDevice));

        public static readonly DependencyProperty ErrorTextProperty = DependencyProperty.Register(nameof(ErrorText), typeof(string), typeof(AddDeviceDialog), new PropertyMetadata(""));

        public static readonly DependencyProperty DeviceIdProperty = DependencyProperty.Register(nameof(DeviceId), typeof(string), typeof(AddDeviceDialog), new PropertyMetadata(""));

        #endregion Dependency Properties

        #region Public Properties

        public bool ShowErrorText
        {
            get { return (bool)GetValue(ShowErrorTextProperty); }
            // Every setter goes through Dispatcher.Invoke, so these properties can be set from any
            // thread; on the UI thread the delegate runs at once.
            set { Dispatcher.Invoke(() => SetValue(ShowErrorTextProperty, value)); }
        }

        public bool ShowInstructionText
        {
            get { return (bool)GetValue(ShowInstructionTextProperty); }
            set { Dispatcher.Invoke(() => SetValue(ShowInstructionTextProperty, value)); }
        }

        public bool ShowStep1
        {
            get { return (bool)GetValue(ShowStep1Property); }
            set { Dispatcher.Invoke(() => SetValue(ShowStep1Property, value)); }
        }

        public bool ShowStep2
        {
            get { return (bool)GetValue(ShowStep2Property); }
            set { Dispatcher.Invoke(() => SetValue(ShowStep2Property, value)); }
        }

        public bool ShowQrCode
        {
            get { return (bool)GetValue(ShowQrCodeProperty); }
            set { Dispatcher.Invoke(() => SetValue(ShowQrCodeProperty, value)); }
        }

        public bool ShowDeviceId
        {
            get { return (bool)GetValue(ShowDeviceIdProperty); }
            set { Dispatcher.Invoke(() => SetValue(ShowDeviceIdProperty, value)); }
        }

        public bool ShowDeviceIdLabel
        {
            get { return (bool)GetValue(ShowDeviceIdLabelProperty); }
            set { Dispatcher.Invoke(() => SetValue(ShowDeviceIdLabelProperty, value)); }
        }

        public bool ShowFinish
        {
            get { return (bool)GetValue(ShowFinishProperty); }
            set { Dispatcher.Invoke(() => SetValue(ShowFinishProperty, value)); }
        }

        public bool ShowCommands
        {
            get { return (bool)GetValue(ShowCommandsProperty); }
            set { Dispatcher.Invoke(() => SetValue(ShowCommandsProperty, value)); }
        }

        public bool ShowProgress
        {
            get { return (bool)GetValue(ShowProgressProperty); }
            set { Dispatcher.Invoke(() => SetValue(ShowProgressProperty, value)); }
        }

        public bool SaveButtonEnabled
        {
            get { return (bool)GetValue(SaveButtonEnabledProperty); }
            set { Dispatcher.Invoke(() => SetValue(SaveButtonEnabledProperty, value)); }
        }

        public string ErrorText
        {
            get { return (string)GetValue(ErrorTextProperty); }
            set { Dispatcher.Invoke(() =>
                {
                    SetValue(ErrorTextProperty, value);
                    // Setting the text also flips visibility: non-empty text shows the error and
                    // hides the instruction, while null or "" does the reverse. SaveButton_Click
                    // relies on this when it clears the error first.
                    ShowErrorText = !string.IsNullOrEmpty(value);
                    ShowInstructionText = !ShowErrorText;
                }); }
        }

        public string InstructionText
        {
            get { return (string)GetValue(InstructionTextProperty); }
            set { Dispatcher.Invoke(() => SetValue(InstructionTextProperty, value)); }
        }

        public string DeviceId
        {
            get { return (string)GetValue(DeviceIdProperty); }
            set { Dispatcher.Invoke(() => SetValue(DeviceIdProperty, value)); }
        }

        public CollectionView DeviceTypes { get { return _deviceTypes; } }

        public DeviceTypes SelectedDeviceType { get { return _selectedDeviceType; } set { _selectedDeviceType = value; } }

        #endregion Public Properties

        #region Public Constructors

        /// <summary>
        /// Starts at step 1 with Android preselected; OATH is offered only when supportsOath is
        /// true.
        /// </summary>
        public AddDeviceDialog(string accountName, bool supportsOath)
        {
            Common.Log.AddHeader1(nameof(AddDeviceDialog) + " Constructor");
            Common.Log.AddText($"    accountName: {accountName}", methodName: ".ctor");
            InitializeComponent();
            DataContext = this;
            _accountName = accountName;
            _supportsOath = supportsOath;
            LoadValues(Fenrirex.DeviceTypes.Android);

        }

        /// <summary>
        /// Skips the picker and goes straight to step 2 for the given type; OATH here turns on
        /// OATH support so its instruction entry exists.
        /// </summary>
        public AddDeviceDialog(string accountName, DeviceTypes deviceType)
        {
            Common.Log.AddHeader1(nameof(AddDeviceDialog) + " Constructor");
            Common.Log.AddText($"          {nameof(accountName)}: {accountName}", methodName: ".ctor");
            Common.Log.AddText($"           {nameof(deviceType)}: {deviceType}", methodName: ".ctor");
            InitializeComponent();
            DataContext = this;
            _accountName = accountName;
            _supportsOath = deviceType == Fenrirex.DeviceTypes.Oath;
            LoadValues(deviceType);
            // Needs LoadValues first for the instruction table. An exception from DoNextStep, such
            // as a missing QR url, leaves the constructor, so the caller gets no dialog.
            DoNextStep();
        }

        #endregion Public Constructors

        #region Private Methods

        /// <summary>
        /// Builds the picker list and instruction table from scratch, then selects deviceType. The
        /// list order is Android, Apple iOS, YubiKey, Windows desktop, Windows Store, with OATH
        /// added last when supported. The selected type does not have to be in the list.
        /// </summary>
        private void LoadValues(DeviceTypes deviceType)
        {
            Common.Log.AddHeader2(nameof(LoadValues));
            // add device types
            List<Tuple<string, DeviceTypes>> deviceTypes = new List<Tuple<string, DeviceTypes>>() 
            { 
                Tuple.Create<string, DeviceTypes>(Device.DeviceTypeToString(Fenrirex.DeviceTypes.Android), Fenrirex.DeviceTypes.Android),
                Tuple.Create<string, DeviceTypes>(Device.DeviceTypeToString(Fenrirex.DeviceTypes.AppleiOS), Fenrirex.DeviceTypes.AppleiOS),
                Tuple.Create<string, DeviceTypes>(Device.DeviceTypeToString(Fenrirex.DeviceTypes.YubiKey), Fenrirex.DeviceTypes.YubiKey),
                Tuple.Create<string, DeviceTypes>(Device.DeviceTypeToString(Fenrirex.DeviceTypes.WindowsDevice), Fenrirex.DeviceTypes.WindowsDevice),
                Tuple.Create<string, DeviceTypes>(Device.DeviceTypeToString(Fenrirex.DeviceTypes.WindowsStore), Fenrirex.DeviceTypes.WindowsStore),
            };
            // instructions for first step
            _instructionsByType = new Dictionary<DeviceTypes, string>() 
            {
                {Fenrirex.DeviceTypes.Android, Resource.AddDialogDownloadAndroid},
                {Fenrirex.DeviceTypes.AppleiOS, Resource.AddDialogDownloadAppleiOS },
                {Fenrirex.DeviceTypes.YubiKey, Resource.AddDialogUseYubikey }
            };


            if(_supportsOath) {
                deviceTypes.Add(Tuple.Create<string, DeviceTypes>(Device.DeviceTypeToString(Fenrirex.DeviceTypes.Oath), Fenrirex.DeviceTypes.Oath));
                _instructionsByType.Add(Fenrirex.DeviceTypes.Oath, Resource.AddDialogUseOath);
            }

            StringBuilder sbDesktopInstruction = new StringBuilder();
            StringBuilder sbStoreInstruction = new StringBuilder();
            // Each Windows entry joins a download line and a usage line into one string, separated
            // by "<br/>".
            sbDesktopInstruction.Append($"{Resource.AddDialogDownloadWindows}<br/>");
            sbStoreInstruction.Append($"{Resource.AddDialogDownloadWindowsStore}<br/>");
            sbDesktopInstruction.Append(Resource.AddDialogUseDeviceDesktop);
            sbStoreInstruction.Append(Resource.AddDialogUseDeviceApp);

            _instructionsByType.Add(Fenrirex.DeviceTypes.WindowsDevice, sbDesktopInstruction.ToString());
            _instructionsByType.Add(Fenrirex.DeviceTypes.WindowsStore, sbStoreInstruction.ToString());

            // load view
            _deviceTypes = new CollectionView(deviceTypes);
            SelectedDeviceType = deviceType;

        }

        /// <summary>
        /// Switches to step 2 and sets it up for SelectedDeviceType. Android and Apple iOS get a QR
        /// code, a 16-character id box, and Save disabled until TextChanged accepts the id. YubiKey
        /// gets a 12-character box without its label and Save enabled at once. OATH gets a QR code,
        /// no id box, and Save enabled. Windows types get a 16-character box and need any text.
        /// </summary>
        private void DoNextStep()
        {
            // show nessesary controls
            ShowStep1 = false;
            ShowStep2 = true;
            // setup data
            InstructionText = _instructionsByType[SelectedDeviceType];
            ShowQrCode = SelectedDeviceType == Fenrirex.DeviceTypes.Android || SelectedDeviceType == Fenrirex.DeviceTypes.AppleiOS || SelectedDeviceType == Fenrirex.DeviceTypes.Oath;
            SaveButtonEnabled = false;
            // MaxLength counts every typed character, spaces included, while validation and Save
            // strip the spaces.
            DeviceIdTextBox.MaxLength = 16;
            if (SelectedDeviceType == Fenrirex.DeviceTypes.YubiKey)
            {
                DeviceIdTextBox.MaxLength = 12;
            }
            ShowDeviceId = true;
            ShowDeviceIdLabel = true;
            if (SelectedDeviceType == Fenrirex.DeviceTypes.Oath)
            {
                SaveButtonEnabled = true;
                ShowDeviceId = false;
                ShowDeviceIdLabel = false;
            }
            if (SelectedDeviceType == Fenrirex.DeviceTypes.YubiKey)
            {
                SaveButtonEnabled = true;
                ShowDeviceId = true;
                ShowDeviceIdLabel = false;
            }


            // create QR code
            if (ShowQrCode)
            {
                string url = null;
                if (SelectedDeviceType == Fenrirex.DeviceTypes.Oath)
                {
                    // OATH gets its url from a separate call and has no seed; Save later sends ""
                    // for both the id and the seed.
                    url = Common.NamedPipe.GetOathUrl(_accountName);
                    _newRemoteSeed = null;
                }
                else
                {
                    // The call returns the url at index 0 and the seed at index 1; the seed is
                    // kept and sent on Save.
                    string[] values = Common.NamedPipe.GetQrCodeUrl(_accountName, SelectedDeviceType, 1);
                    url = values[0];
                    _newRemoteSeed = values[1];
                }
                // A null url stops step 2 with ApplicationException. When this runs from
                // NextButton_Click, the exception reaches App's DispatcherUnhandledException
                // handler, which logs it and keeps the app running.
                if (url == null)
                {
                    throw new ApplicationException("No qrcode url was created.");
                }
                // Encodes the url at error-correction level L, QRCoder's lowest, and draws it as a
                // DrawingImage sized 200 by 200 device-independent units.
                XamlQRCode qrCode = new XamlQRCode(new QRCodeGenerator().CreateQrCode(url, QRCodeGenerator.ECCLevel.L));
                Size size = new Size(200, 200);
                DrawingImage qrImageSource = qrCode.GetGraphic(size);
                qrImage.Source = qrImageSource;
            }
        }

        #endregion Private Methods

        #region Events

        /// <summary>
        /// On Enter, pushes the box's text into its bound source right away instead of waiting for
        /// the binding's own update trigger. Does nothing when Text has no binding.
        /// </summary>
        private void TextBox_KeyEnterUpdate(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter)
            {
                System.Windows.Data.BindingExpression bindingExpression = BindingOperations.GetBindingExpression((TextBox)sender, TextBox.TextProperty);
                if (bindingExpression != null)
                {
                    bindingExpression.UpdateSource();
                }
            }
        }

        /// <summary>
        /// Sends the device through the pipe and then shows either the finish view or an error. A
        /// result of 0 is the only success. Any other result or any exception falls through to the
        /// error path, which shows AddDeviceInternalError and brings the commands back so the user
        /// can try again.
        /// </summary>
        private async void SaveButton_Click(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2(nameof(SaveButton_Click));
            // Clearing the error here also hides any earlier error message, through the ErrorText
            // setter.
            ErrorText = "";
            try
            {
                ShowInstructionText = false;
                ShowProgress = true;
                ShowCommands = false;
                // show username and waiting cursor
                await Task.Delay(500);
                // Spaces are stripped, matching the validation in DeviceIdTextBox_TextChanged; for
                // example, "1234 5678" is sent as "12345678".
                string hardwareId = DeviceId.Replace(" ", "");
                string remoteSeed = _newRemoteSeed;
                if (SelectedDeviceType == Fenrirex.DeviceTypes.Oath)
                {
                    hardwareId = "";
                    remoteSeed = "";
                }
                int result = Common.NamedPipe.AddDeviceHardware(_accountName, true, SelectedDeviceType, hardwareId, remoteSeed);
                if (result == 0)
                {
                    ShowStep2 = false;
                    // On success the commands stay hidden and the finish view is shown.
                    ShowFinish = true;
                    ShowProgress = false;
                    ShowInstructionText = true;
                    InstructionText = Resource.AddDeviceSuccess;
                    return;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"An exception occurred in AddDeviceDialog Save Button click. {ex}", methodName: nameof(SaveButton_Click));
            }
            ErrorText = Resource.AddDeviceInternalError;
            ShowProgress = false;
            ShowCommands = true;
        }

        /// <summary>
        /// Setting DialogResult closes a window shown with ShowDialog and returns true to the
        /// caller, whether or not a device was saved.
        /// </summary>
        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2(nameof(CloseButton_Click));
            Common.Log.AddText("Setting Dialog Result to true", methodName: nameof(CloseButton_Click));
            DialogResult = true;
        }
        /// <summary>
        /// Moves from step 1 to step 2 with whatever type the picker left in SelectedDeviceType.
        /// </summary>
        private void NextButton_Click(object sender, RoutedEventArgs e)
        {
            DoNextStep();
        }

        /// <summary>
        /// Enables Save based on the id with spaces stripped. Android and Apple iOS need exactly 16
        /// characters that pass the Luhn check; for example, "1234 5678" gives 8 characters and
        /// keeps Save off. Every other type only needs non-empty text.
        /// </summary>
        private void DeviceIdTextBox_TextChanged(object sender, System.Windows.Controls.TextChangedEventArgs e)
        {
            string deviceId = DeviceIdTextBox.Text.Replace(" ", "");
            if (SelectedDeviceType == Fenrirex.DeviceTypes.Android || SelectedDeviceType == Fenrirex.DeviceTypes.AppleiOS)
            {
                SaveButtonEnabled = deviceId.Length == 16 && Common.PassesLuhnCheck(deviceId);
            }
            else if (SelectedDeviceType == Fenrirex.DeviceTypes.YubiKey)
            {
                SaveButtonEnabled = deviceId.Length > 0;
            }
            else
            {
                SaveButtonEnabled = deviceId.Length > 0;
            }
        }
        #endregion Events
    }
}
