/*
 * Runs a modal WPF pairing dialog that links an Android, Apple iOS or YubiKey device to an
 * account. The constructor records the account, update flag and device id, then LoadValues builds
 * the device list and per-type instructions. For YubiKey, Next sets DialogRedirect and closes the
 * dialog with a false result. Otherwise Next fetches pairing parameters over the named pipe, shows
 * them as a QR code, and hands off to DoPairing on a background task. Every displayed state lives
 * in dependency properties whose setters marshal onto the UI thread, so DoPairing can update the
 * screen from the pool thread.
 */
using Fenrirex;
using Fenrirex.WDA.CredentialProvider.Forms.EmbeddedResources;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Threading.Tasks;
using QRCoder;
using QRCoder.Xaml;
using Fenrirex.Core;

namespace Fenrirex.WDA.CredentialProvider.Forms
{
    /// <summary>
    /// Interaction logic for PairDeviceDialog.xaml
    /// </summary>
    public partial class PairDeviceDialog : Window
    {
        /// <summary>
        /// Account passed to both named-pipe calls, GetPairKeyParameters and PairDevice.
        /// </summary>
        private string _accountName;
        private CollectionView _deviceTypes;
        /// <summary>
        /// Backing field for SelectedDeviceType; DoPairing reads this field directly, not the
        /// property.
        /// </summary>
        private DeviceTypes _selectedDeviceType;
        /// <summary>
        /// Maps each offered device type to the instruction text shown once the QR code step
        /// begins.
        /// </summary>
        private Dictionary<DeviceTypes, string> _instructionsByType;
        /// <summary>
        /// Overwritten by the constructor; always sent to PairDevice, but only added to the QR
        /// payload in update mode.
        /// </summary>
        private string _deviceId = "";
        /// <summary>
        /// Update mode re-pairs an existing device: step 1 is skipped and the device id is embedded
        /// in the QR code.
        /// </summary>
        private bool _isUpdate;
        /// <summary>
        /// Set to true only by the YubiKey branch of NextButton_Click, so the caller can tell a
        /// redirect from a plain cancel when DialogResult is false.
        /// </summary>
        public bool DialogRedirect { get; private set; }

        /// <summary>
        /// Android is preselected, so pressing Next without changing the selection pairs an Android
        /// device.
        /// </summary>
        public PairDeviceDialog(string accountName, bool isUpdate, string deviceId)
        {
            Common.Log.AddHeader1("PairDeviceDialog Constructor");
            Common.Log.AddText("           accountName: " + accountName, true, ".ctor");
            Common.Log.AddText($"              isUpdate: {isUpdate}", true, ".ctor");
            InitializeComponent();
            // Bindings in the XAML resolve against this window's own properties, such as
            // DeviceTypes, SelectedDeviceType and the Show* flags.
            DataContext = this;
            _accountName = accountName;
            _isUpdate = isUpdate;
            _deviceId = deviceId;
            // Must run after _isUpdate is assigned, because LoadValues reads it to choose the
            // update layout.
            LoadValues(Fenrirex.DeviceTypes.Android);
        }

        /// <summary>
        /// Builds the (display name, enum) pairs shown in the device selector and the instruction
        /// map; the argument only sets the selected type, without any check against the list.
        /// </summary>
        private void LoadValues(DeviceTypes selectedDeviceType)
        {
            Common.Log.AddHeader2("LoadValues");
            List<Tuple<string, DeviceTypes>> deviceTypes = new List<Tuple<string, DeviceTypes>>()
                {
                    Tuple.Create(Device.DeviceTypeToString(Fenrirex.DeviceTypes.Android), Fenrirex.DeviceTypes.Android),
                    Tuple.Create(Device.DeviceTypeToString(Fenrirex.DeviceTypes.Apple_iOS), Fenrirex.DeviceTypes.Apple_iOS),
                    Tuple.Create(Device.DeviceTypeToString(Fenrirex.DeviceTypes.YubiKey), Fenrirex.DeviceTypes.YubiKey)
                };
            _instructionsByType = new Dictionary<DeviceTypes, string>()
            {
                { Fenrirex.DeviceTypes.Android, Resource.AddDialogDownloadAndroid },
                { Fenrirex.DeviceTypes.Apple_iOS, Resource.AddDialogDownloadAppleiOS },
                { Fenrirex.DeviceTypes.YubiKey, Resource.AddDialogUseYubikey },
            };

            // Wrapping the list in a CollectionView lets the selector bind to it through the
            // read-only DeviceTypes property.
            _deviceTypes = new CollectionView(deviceTypes);
            _selectedDeviceType = selectedDeviceType;

            // In update mode the device-choice step is hidden and Next stays visible, so the user
            // goes straight to the rescan.
            if (_isUpdate)
            {
                // Update the different text elements.
                InstructionText = Resource.RescanInstructions;

                // Hide the step1 as it is not needed.
                ShowStep1 = false;
                NextButtonVisible = true;

            }
        }

        /// <summary>
        /// Pushes a TextBox's bound Text back to its source when Enter is pressed; a box with no
        /// Text binding gives a null expression and is ignored.
        /// </summary>
        private void TextBox_KeyEnterUpdate(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter)
            {
                var textBox = (TextBox)sender;
                var bindingExpression = BindingOperations.GetBindingExpression(textBox, TextBox.TextProperty);
                if (bindingExpression != null)
                {
                    bindingExpression.UpdateSource();
                }
            }
        }


        /// <summary>
        /// Closes the modal dialog with a true result whether or not pairing has finished or
        /// succeeded.
        /// </summary>
        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2("CloseButton_Click");
            Common.Log.AddText("Setting Dialog Result to true", true, "CloseButton_Click");

            DialogResult = true;
        }

        /// <summary>
        /// Moves from device choice to the QR step, or redirects for YubiKey, before any pipe call
        /// is made.
        /// </summary>
        private void NextButton_Click(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2("NextButton_Click");
            if (SelectedDeviceType == Fenrirex.DeviceTypes.YubiKey)
            {
                // Yubikey pairing flow is different, so we need to redirect to a different dialog.
                DialogRedirect = true;
                // Assigning DialogResult closes a window opened with ShowDialog; the return skips
                // QR generation entirely.
                DialogResult = false;
                return;
            }
            // Panels switch before the pipe call, so if it fails, step 2 stays visible and the
            // error is shown there.
            ShowStep1 = false;
            NextButtonVisible = false;
            ShowStep2 = true;

            try
            {
                // Indexing throws KeyNotFoundException for a type with no entry, and that lands in
                // the catch below; the three listed types all have entries.
                InstructionText = _instructionsByType[SelectedDeviceType];
                // Synchronous pipe call on the UI thread; the window does not respond until it
                // returns.
                var parameters = Common.NamedPipe.GetPairKeyParameters(_accountName);
                // A missing MessageId is treated as total failure, because the QR link and the
                // later PairDevice call both depend on it.
                if (parameters == null || string.IsNullOrEmpty(parameters.MessageId))
                {
                    Common.Log.AddText("Valid key pair parameters were not returned.", true, "NextButton_Click");
                    throw new ApplicationException("Valid key pair parameters were not returned.");
                }

                // The payload is a query string: v=2, t=message id, then d, p, g and k from the
                // parameters, with bu only when BaseUrl is non-null and di only in update mode.
                string text = "https://qr.pairing.example?v=2&t=" + parameters.MessageId;
                text += "&d=" + parameters.Domain;
                text += "&p=" + parameters.ParamP;
                text += "&g=" + parameters.ParamG;
                text += "&k=" + parameters.ParamK;
                if (parameters.BaseUrl != null)
                {
                    text += "&bu=" + parameters.BaseUrl;
                }
                if (_isUpdate)
                {
                    text += "&di=" + _deviceId;
                }


                QRCoder.QRCodeGenerator qrGenerator = new QRCoder.QRCodeGenerator();
                // ECC level L is QR's lowest error-correction level, which gives the fewest
                // modules for the same text.
                QRCoder.QRCodeData qrCodeData = qrGenerator.CreateQrCode(text, QRCoder.QRCodeGenerator.ECCLevel.L);

                // Generate the QR Code as Xaml.
                XamlQRCode qrCodeBmp = new XamlQRCode(qrCodeData);
                // Get the XAML graphic and applying it to the image control to set the source.
                Size size = new Size(200, 200);
                // Renders the QR data as a XAML drawing sized to a 200 by 200 box, then shows it
                // in the image control.
                var qrCodeAsXaml = qrCodeBmp.GetGraphic(size, false);
                qrImage.Source = qrCodeAsXaml;
                // Not awaited, so this handler returns and the dialog keeps responding while
                // DoPairing blocks on the pipe; DoPairing catches its own exceptions.
                var t = Task.Run(() =>
                {
                    DoPairing(parameters);
                });
            }
            catch (Exception ex)
            {
                // Shows the internal-error text, clears the QR image and turns the commands back
                // on so the user can close.
                Common.Log.AddText($"An exception occurred. {ex}", true, "NextButton_Click");
                ErrorText = Resource.AddDeviceInternalError;
                qrImage.Source = null;
                ShowProgress = false;
                ShowCommands = true;
            }

        }

        /// <summary>
        /// Runs on a thread-pool thread. Every screen change goes through the marshalling property
        /// setters, and the qrImage control is only touched inside Dispatcher.Invoke.
        /// </summary>
        private void DoPairing(PairKeyParameters pairKeyParameters)
        {
            Common.Log.AddHeader2("DoPairing");
            try
            {
                // Clear any error text and show the progress animation.
                ErrorText = "";
                ShowProgress = true;
                ShowCommands = false;

                // Blocks until the service answers. The type is sent as its enum name, so
                // Apple_iOS is sent as "Apple_iOS".
                var response = Common.NamedPipe.PairDevice(_accountName, pairKeyParameters.MessageId, _selectedDeviceType.ToString(), _isUpdate, _deviceId);
                Common.Log.AddText("Got response from PairDevice: " + response, true, "DoPairing");
                // A null reply means pairing failed: the QR code is removed and the commands
                // return so the user can close.
                if (response == null)
                {
                    Common.Log.AddText("Null response was returned from PairDevice", true, "DoPairing");
                    ErrorText = Resource.PairDeviceError;
                    Dispatcher.Invoke(() => { qrImage.Source = null; });
                    ShowProgress = false;
                    ShowCommands = true;

                    return;
                }

                // A non-null reply is stored as the paired device's id in the bound DeviceId
                // property.
                DeviceId = response;

                // Success layout: step 2 gives way to the finish panel and the instruction area
                // shows the success text.
                ShowStep2 = false;
                ShowFinish = true;
                ShowProgress = false;
                ShowInstructionText = true;
                InstructionText = Resource.AddDeviceSuccess;
            }
            catch (Exception ex)
            {
                // Any failure during pairing ends here, with the same cleanup as a null reply but
                // the internal-error text.
                Common.Log.AddText($"An exception occurred whilst pairing. {ex}", true, "DoPairing");
                ErrorText = Resource.AddDeviceInternalError;
                Dispatcher.Invoke(() => { qrImage.Source = null; });
                ShowProgress = false;
                ShowCommands = true;
            }


        }

        /// <summary>
        /// Each Show* and text setter wraps SetValue in Dispatcher.Invoke, which runs synchronously
        /// on the UI thread, so background code can set it. Getters are not marshalled, so read
        /// them only on the UI thread.
        /// </summary>
        public bool ShowErrorText
        {
            get { return (bool)GetValue(ShowErrorTextProperty); }
            set
            {
                Dispatcher.Invoke(() =>
                {
                    SetValue(ShowErrorTextProperty, value);
                });
            }
        }

        public bool ShowInstructionText
        {
            get { return (bool)GetValue(ShowInstructionTextProperty); }
            set
            {
                Dispatcher.Invoke(() =>
                {
                    SetValue(ShowInstructionTextProperty, value);
                });
            }
        }

        public bool ShowStep1
        {
            get { return (bool)GetValue(ShowStep1Property); }
            set
            {
                Dispatcher.Invoke(() =>
                {
                    SetValue(ShowStep1Property, value);
                });
            }
        }

        public bool ShowStep2
        {
            get { return (bool)GetValue(ShowStep2Property); }
            set
            {
                Dispatcher.Invoke(() =>
                {
                    SetValue(ShowStep2Property, value);
                });
            }
        }

        public bool ShowFinish
        {
            get { return (bool)GetValue(ShowFinishProperty); }
            set
            {
                Dispatcher.Invoke(() =>
                {
                    SetValue(ShowFinishProperty, value);
                });
            }
        }

        public bool ShowCommands
        {
            get { return (bool)GetValue(ShowCommandsProperty); }
            set
            {
                Dispatcher.Invoke(() =>
                {
                    SetValue(ShowCommandsProperty, value);
                });
            }
        }

        public bool ShowProgress
        {
            get { return (bool)GetValue(ShowProgressProperty); }
            set
            {
                Dispatcher.Invoke(() =>
                {
                    SetValue(ShowProgressProperty, value);
                });
            }
        }

        public bool NextButtonVisible
        {
            get { return (bool)GetValue(NextButtonVisibleProperty); }
            set
            {
                Dispatcher.Invoke(() =>
                {
                    SetValue(NextButtonVisibleProperty, value);
                });
            }
        }

        /// <summary>
        /// Setting the text also derives both visibility flags. For example, "" hides the error and
        /// shows the instructions, and any non-empty text does the reverse. The nested setters run
        /// inline because this code is already on the dispatcher thread.
        /// </summary>
        public string ErrorText
        {
            get { return (string)GetValue(ErrorTextProperty); }
            set
            {
                Dispatcher.Invoke(() =>
                {
                    SetValue(ErrorTextProperty, value);
                    // Must come after SetValue: the next line reads ShowErrorText back to set the
                    // instruction flag.
                    ShowErrorText = !string.IsNullOrEmpty(value);
                    ShowInstructionText = !ShowErrorText;
                });
            }
        }

        public string InstructionText
        {
            get { return (string)GetValue(InstructionTextProperty); }
            set
            {
                Dispatcher.Invoke(() =>
                {
                    SetValue(InstructionTextProperty, value);
                });
            }
        }

        /// <summary>
        /// Holds the id returned by PairDevice; this is separate from _deviceId, which the
        /// constructor supplies.
        /// </summary>
        public string DeviceId
        {
            get { return (string)GetValue(DeviceIdProperty); }
            set
            {
                Dispatcher.Invoke(() =>
                {
                    SetValue(DeviceIdProperty, value);
                });
            }
        }

        /// <summary>
        /// Read-only list built in LoadValues; it stays null until the constructor has run
        /// LoadValues.
        /// </summary>
        public CollectionView DeviceTypes
        {
            get { return _deviceTypes; }
        }

        /// <summary>
        /// Plain CLR property with no change notification, so setting it in code will not refresh
        /// bound controls; NextButton_Click reads it when choosing the flow.
        /// </summary>
        public DeviceTypes SelectedDeviceType
        {
            get { return _selectedDeviceType; }
            set { _selectedDeviceType = value; }
        }

        // Using a DependencyProperty as the backing store for ShowErrorText.  This lets us databind the object to the GUI elements.
        public static readonly DependencyProperty ShowErrorTextProperty =
            DependencyProperty.Register("ShowErrorText", typeof(bool), typeof(PairDeviceDialog), new PropertyMetadata(false));

        // Using a DependencyProperty as the backing store for ShowInstructionText.  This lets us databind the object to the GUI elements.
        public static readonly DependencyProperty ShowInstructionTextProperty =
            DependencyProperty.Register("ShowInstructionText", typeof(bool), typeof(PairDeviceDialog), new PropertyMetadata(true));

        // Using a DependencyProperty as the backing store for ShowProgress.  This lets us databind the object to the GUI elements.
        public static readonly DependencyProperty ShowProgressProperty =
            DependencyProperty.Register("ShowProgress", typeof(bool), typeof(PairDeviceDialog), new PropertyMetadata(false));

        // Using a DependencyProperty as the backing store for ShowFinish.  This lets us databind the object to the GUI elements.
        public static readonly DependencyProperty ShowFinishProperty =
            DependencyProperty.Register("ShowFinish", typeof(bool), typeof(PairDeviceDialog), new PropertyMetadata(false));

        // Using a DependencyProperty as the backing store for ShowStep1.  This lets us databind the object to the GUI elements.
        public static readonly DependencyProperty ShowStep1Property =
            DependencyProperty.Register("ShowStep1", typeof(bool), typeof(PairDeviceDialog), new PropertyMetadata(true));

        // Using a DependencyProperty as the backing store for ShowStep2.  This lets us databind the object to the GUI elements.
        public static readonly DependencyProperty ShowStep2Property =
            DependencyProperty.Register("ShowStep2", typeof(bool), typeof(PairDeviceDialog), new PropertyMetadata(false));

        // Using a DependencyProperty as the backing store for ShowCommands.  This lets us databind the object to the GUI elements.
        public static readonly DependencyProperty ShowCommandsProperty =
            DependencyProperty.Register("ShowCommands", typeof(bool), typeof(PairDeviceDialog), new PropertyMetadata(true));

        // Using a DependencyProperty as the backing store for NextButtonVisible.  This lets us databind the object to the GUI elements.
        public static readonly DependencyProperty NextButtonVisibleProperty =
            DependencyProperty.Register("NextButtonVisible", typeof(bool), typeof(PairDeviceDialog), new PropertyMetadata(true));

        // Using a DependencyProperty as the backing store for InstructionText.  This lets us databind the object to the GUI elements.
        public static readonly DependencyProperty InstructionTextProperty =
            DependencyProperty.Register("InstructionText", typeof(string), typeof(PairDeviceDialog), new PropertyMetadata(Resource.AddDialogSelectDevice));

        // Using a DependencyProperty as the backing store for ErrorText.  This lets us databind the object to the GUI elements.
        public static readonly DependencyProperty ErrorTextProperty =
            DependencyProperty.Register("ErrorText", typeof(string), typeof(PairDeviceDialog), new PropertyMetadata(""));

        // Using a DependencyProperty as the backing store for DeviceId.  This lets us databind the object to the GUI elements.
        public static readonly DependencyProperty DeviceIdProperty =
            DependencyProperty.Register("DeviceId", typeof(string), typeof(PairDeviceDialog), new PropertyMetadata(""));
    }
}
