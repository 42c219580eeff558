/*
 * Manages one account's sign-in factors in a WPF window. A service reached through
 * Common.NamedPipe returns flags that decide which setup buttons are shown and enabled, and it
 * also returns the account's registered devices. A separate FIDO2 pipe client supplies the
 * account's passkeys. A YubiKey listener re-runs security-key detection whenever a key arrives or
 * is removed. The constructor must merge the resource dictionary and initialise the pipe before
 * calling LoadValues, because LoadValues reads the pipe and the channel flags. Closing or
 * minimising only hides the window, and the tray icon toggles it back. Row buttons call the
 * service first and then update the bound models in place.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using Fenrirex.Core;
using Fenrirex.Core.Models;
using Fenrirex.Core.Models.Fido2;
using Fenrirex.WDA.CredentialProvider.Forms.Models;
using ServiceWire.NamedPipes;
using System.Windows;
using Yubico.YubiKey;
using Yubico.YubiKey.Fido2;
using SettingsButton = Fenrirex.WDA.CredentialProvider.Forms.SettingsButton;
using System.Drawing;
using System.Windows.Forms;
using Fenrirex.WDA.Models;

namespace Fenrirex.WDA.CredentialProvider.Forms
{
    public partial class MainDialog : Window, IDisposable
    {
        #region Dependency Proerties

        /// <summary>
        /// The Show* properties start false and the *Enabled properties start true, so no setup
        /// button is visible until LoadValues sets them. ShowNoDevicesText and HasNoConnection
        /// start true, so the empty and offline texts appear until LoadValues recomputes them.
        /// </summary>
        public static readonly DependencyProperty ShowNoDevicesTextProperty =
            DependencyProperty.Register("ShowNoDevicesText", typeof(bool), typeof(MainDialog), new PropertyMetadata(true));

        public static readonly DependencyProperty ShowPatternButtonProperty =
            DependencyProperty.Register("ShowPatternButton", typeof(bool), typeof(MainDialog), new PropertyMetadata(false));

        public static readonly DependencyProperty ShowPinButtonProperty =
            DependencyProperty.Register("ShowPinButton", typeof(bool), typeof(MainDialog), new PropertyMetadata(false));

        public static readonly DependencyProperty ShowDeviceButtonProperty =
            DependencyProperty.Register("ShowDeviceButton", typeof(bool), typeof(MainDialog), new PropertyMetadata(false));

        public static readonly DependencyProperty ShowPairDeviceButtonProperty =
            DependencyProperty.Register("ShowPairDeviceButton", typeof(bool), typeof(MainDialog), new PropertyMetadata(false));

        public static readonly DependencyProperty PatternButtonEnabledProperty =
            DependencyProperty.Register("PatternButtonEnabled", typeof(bool), typeof(MainDialog), new PropertyMetadata(true));

        public static readonly DependencyProperty PinButtonEnabledProperty =
            DependencyProperty.Register("PinButtonEnabled", typeof(bool), typeof(MainDialog), new PropertyMetadata(true));

        public static readonly DependencyProperty DeviceButtonEnabledProperty =
            DependencyProperty.Register("DeviceButtonEnabled", typeof(bool), typeof(MainDialog), new PropertyMetadata(true));

        public static readonly DependencyProperty PairDeviceButtonEnabledProperty =
            DependencyProperty.Register("PairDeviceButtonEnabled", typeof(bool), typeof(MainDialog), new PropertyMetadata(true));

        public static readonly DependencyProperty ShowYubiKeyOtpPinButtonProperty =
            DependencyProperty.Register("ShowYubiKeyOtpPinButton", typeof(bool), typeof(MainDialog), new PropertyMetadata(false));

        public static readonly DependencyProperty YubiKeyOtpPinButtonEnabledProperty =
            DependencyProperty.Register("YubiKeyOtpButtonEnabled", typeof(bool), typeof(MainDialog), new PropertyMetadata(true));

        public static readonly DependencyProperty ShowAddSecurityKeyButtonProperty =
                DependencyProperty.Register("ShowAddSecurityKeyButton", typeof(bool), typeof(MainDialog), new PropertyMetadata(false));

        public static readonly DependencyProperty AddSecurityKeyButtonEnabledProperty =
                DependencyProperty.Register("AddSecurityKeyButtonEnabled", typeof(bool), typeof(MainDialog), new PropertyMetadata(true));

        /// <summary>
        /// DetectSecurityKey fills this with the connected key's metadata description, or with the
        /// unknown-key label when there is no metadata. It stays an empty string until a key has
        /// been found.
        /// </summary>
        public static readonly DependencyProperty AddSecurityKeyButtonDetailProperty =
                DependencyProperty.Register("AddSecurityKeyButtonDetail", typeof(string), typeof(MainDialog), new PropertyMetadata(""));

        /// <summary>
        /// LoadValues recomputes this on every call. It is true only when neither service channel
        /// gives a usable connection.
        /// </summary>
        public static readonly DependencyProperty HasNoConnectionProperty =
            DependencyProperty.Register("HasNoConnection", typeof(bool), typeof(MainDialog), new PropertyMetadata(true));

        #endregion Dependency Proerties

        #region Accessors Setters

        public bool ShowNoDevicesText
        {
            get { return (bool)GetValue(ShowNoDevicesTextProperty); }
            set { SetValue(ShowNoDevicesTextProperty, value); }
        }

        public bool ShowPatternButton
        {
            get { return (bool)GetValue(ShowPatternButtonProperty); }
            set { SetValue(ShowPatternButtonProperty, value); }
        }

        public bool ShowPinButton
        {
            get { return (bool)GetValue(ShowPinButtonProperty); }
            set { SetValue(ShowPinButtonProperty, value); }
        }

        public bool ShowDeviceButton
        {
            get { return (bool)GetValue(ShowDeviceButtonProperty); }
            set { SetValue(ShowDeviceButtonProperty, value); }
        }

        public bool ShowPairDeviceButton
        {
            get { return (bool)GetValue(ShowPairDeviceButtonProperty); }
            set { SetValue(ShowPairDeviceButtonProperty, value); }
        }


        public bool PatternButtonEnabled
        {
            get { return (bool)GetValue(PatternButtonEnabledProperty); }
            set { SetValue(PatternButtonEnabledProperty, value); }
        }

        public bool PinButtonEnabled
        {
            get { return (bool)GetValue(PinButtonEnabledProperty); }
            set { SetValue(PinButtonEnabledProperty, value); }
        }

        public bool ShowYubiKeyOtpPinButton
        {
            get { return (bool)GetValue(ShowYubiKeyOtpPinButtonProperty); }
            set { SetValue(ShowYubiKeyOtpPinButtonProperty, value); }
        }

        public bool YubiKeyOtpPinButtonEnabled
        {
            get { return (bool)GetValue(YubiKeyOtpPinButtonEnabledProperty); }
            set { SetValue(YubiKeyOtpPinButtonEnabledProperty, value); }
        }

        public bool DeviceButtonEnabled
        {
            get { return (bool)GetValue(DeviceButtonEnabledProperty); }
            set { SetValue(DeviceButtonEnabledProperty, value); }
        }

        public bool PairDeviceButtonEnabled
        {
            get { return (bool)GetValue(PairDeviceButtonEnabledProperty); }
            set { SetValue(PairDeviceButtonEnabledProperty, value); }
        }

        public bool ShowAddSecurityKeyButton
        {
            get { return (bool)GetValue(ShowAddSecurityKeyButtonProperty); }
            set { SetValue(ShowAddSecurityKeyButtonProperty, value); }
        }

        public string AddSecurityKeyButtonDetail
        {
            get { return (string)GetValue(AddSecurityKeyButtonDetailProperty); }
            set { SetValue(AddSecurityKeyButtonDetailProperty, value); }
        }

        public bool AddSecurityKeyButtonEnabled
        {
            get { return (bool)GetValue(AddSecurityKeyButtonEnabledProperty); }
            set { SetValue(AddSecurityKeyButtonEnabledProperty, value); }
        }

        public bool HasNoConnection
        {
            get { return (bool)GetValue(HasNoConnectionProperty); }
            set { SetValue(HasNoConnectionProperty, value); }
        }

        /// <summary>
        /// Computed on each read as the inverse of HasNoConnection. It is a plain read-only
        /// property, not a dependency property of its own.
        /// </summary>
        public bool HasConnection
        {
            get { return !(bool)GetValue(HasNoConnectionProperty); }
        }

        #endregion Accessors Setters

        #region Private Variables

        /// <summary>
        /// These backing collections are created only the first time they are needed. After that,
        /// LoadDevices and LoadCredentials clear and refill the same instances, so list bindings
        /// keep pointing at one collection.
        /// </summary>
        private ObservableCollection<DeviceModel> _devices;
        private ObservableCollection<CredentialModel> _credentials;
        /// <summary>
        /// The account whose factors are managed. It comes from the constructor argument, or from
        /// the current Windows identity when that argument is null or empty. It is passed to every
        /// pipe call and to every child dialog.
        /// </summary>
        private string _accountName;
        /// <summary>
        /// Holds the flags from the last LoadValues run while the DLA channel was operational. It
        /// keeps its default value otherwise. LoadDevices and the row handlers read ModifyDevice
        /// from it, and AddDeviceButton_Click reads OathSupport from it.
        /// </summary>
        private FormDisplayFields _formDisplayFields;
        private NotifyIcon _notifyIcon;
        /// <summary>
        /// Taken from the OnlinePairing flag. It chooses between the add-device and pair-device
        /// buttons, and it gates the resync and rescan row action for OTP devices.
        /// </summary>
        private bool _onlinePairing;
        private bool _disposed;
        /// <summary>
        /// The key found by the last DetectSecurityKey run, or null when none was found.
        /// AddSecurityKeyButton_Click hands it to the security-key dialog.
        /// </summary>
        private IYubiKeyDevice _connectedYubiKeyDevice;
        private YubiKeyDeviceListener _listener;

        #endregion Private Variables

        /// <summary>
        /// Raised only by the Devices and Credentials setters, which means only when a collection
        /// instance is replaced, not when its items change.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        #region Accessors Setters

        public ObservableCollection<DeviceModel> Devices
        {
            get
            {
                return _devices;
            }
            set
            {
                _devices = value;
                if (this.PropertyChanged != null)
                    this.PropertyChanged(this, new PropertyChangedEventArgs("Devices"));
            }
        }

        public ObservableCollection<CredentialModel> Credentials
        {
            get
            {
                return _credentials;
            }
            set
            {
                _credentials = value;
                if (this.PropertyChanged != null)
                    this.PropertyChanged(this, new PropertyChangedEventArgs("Credentials"));
            }
        }

        #endregion Accessors Setters

        #region Public Methods

        /// <summary>
        /// Chains to the main constructor with a null account and a null pipe, so the current
        /// Windows identity is used. It then adds a tray icon. Only this constructor creates the
        /// tray icon, so a window built with the two-argument constructor has none, and Dispose has
        /// no icon to release.
        /// </summary>
        public MainDialog() : this(null, null)
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("MainDialog Constructor ()");

            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText("Setting up notification icon.");
            _notifyIcon = new NotifyIcon();
            _notifyIcon.Click += notifyIcon_Click;
            _notifyIcon.DoubleClick += notifyIcon_DoubleClick;
            // The name must be the embedded icon's full manifest resource name.
            // GetManifestResourceStream returns null for an unknown name, and then the Icon cannot
            // be built.
            Stream iconStream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(@"Fenrirex.WDA.CredentialProvider.Forms.fenrirex-tray.ico");
            Icon icon = new Icon(iconStream);
            _notifyIcon.Icon = icon;
            // The icon appears in the tray at once and stays there until Dispose releases it.
            // Clicking it is the only way shown here to bring the window back after it is hidden.
            _notifyIcon.Visible = true;
            _notifyIcon.Text = Fenrirex.WDA.CredentialProvider.Forms.EmbeddedResources.Resource.SysTrayTooltip;

            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText("Setting up main window.");
        }

        /// <summary>
        /// Order matters. Resources are merged after InitializeComponent, the pipe is initialised
        /// before LoadValues, the account is resolved before any pipe call uses it, and the
        /// listener is subscribed only after the first load.
        /// </summary>
        public MainDialog(string accountName, ServiceNamedPipe namedPipe)
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("MainDialog Constructor (NamedPipe)");
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText("accountName: " + (string.IsNullOrEmpty(accountName) ? "" : accountName));
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText("namedPipe: " + (namedPipe == null ? "(null)" : "(object)"));

            InitializeComponent();

            Uri resourceDictionaryUri = null;

            // When no WPF Application object exists, a relative URI cannot be resolved against an
            // application. In that case a pack URI that names this assembly locates the dictionary
            // instead.
            if (System.Windows.Application.Current == null)
            {
                // Loading using a packed uri
                Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText("Using a pack uri.");
                resourceDictionaryUri = new Uri(@"pack://application:,,,/Fenrirex.WDA.CredentialProvider.Forms;component/ResourceDictionary.xaml", UriKind.RelativeOrAbsolute);
            }
            else
            {
                Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText("Using regular uri.");
                resourceDictionaryUri = new Uri(@"ResourceDictionary.xaml", UriKind.Relative);
            }

            // Clearing first ensures that only this one dictionary is merged, whatever
            // InitializeComponent left in place.
            this.Resources.MergedDictionaries.Clear();
            this.Resources.MergedDictionaries.Add(new ResourceDictionary() { Source = resourceDictionaryUri });

            Fenrirex.WDA.CredentialProvider.Forms.Common.InitialiseNamedPipe(namedPipe);

            // A null or empty account name falls back to the Name of the process's current Windows
            // identity.
            if (string.IsNullOrEmpty(accountName))
            {
                System.Security.Principal.WindowsIdentity wi = System.Security.Principal.WindowsIdentity.GetCurrent();
                _accountName = wi.Name;
                Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText("Got windows identity: " + _accountName);
            }
            else
            {
                _accountName = accountName;
            }

            // The window is its own binding source, so the XAML binds directly to the properties
            // declared here.
            this.DataContext = this;

            LoadValues();

            // DetectSecurityKey marshals its work onto this window's dispatcher, so these handlers
            // may be raised on any thread.
            _listener = YubiKeyDeviceListener.Instance;
            _listener.Arrived += listener_Arrived;
            _listener.Removed += listener_Removed;
        }

        /// <summary>
        /// Minimising hides the window and drops its taskbar entry, leaving the tray icon as the
        /// way back. Every other state restores the taskbar entry.
        /// </summary>
        protected override void OnStateChanged(EventArgs e)
        {
            if (WindowState == WindowState.Minimized)
            {
                Hide();
                ShowInTaskbar = false;
            }
            else
            {
                ShowInTaskbar = true;
            }

            base.OnStateChanged(e);
        }

        /// <summary>
        /// Close is always cancelled. The window is only hidden, so the same instance and its
        /// loaded lists survive, to be shown again from the tray.
        /// </summary>
        protected override void OnClosing(CancelEventArgs e)
        {
            e.Cancel = true;
            this.Hide();
            ShowInTaskbar = false;
            base.OnClosing(e);
        }

        /// <summary>
        /// Combines two independent sources. For example, flags SetPattern|Offline give
        /// ShowPatternButton true but PatternButtonEnabled false, and AddDevice with OnlinePairing
        /// shows the pair button instead of the device button. The no-devices text needs both
        /// collections to exist and be empty. A null collection makes its ?.Count == 0 test false,
        /// so the text stays hidden whenever either channel was never loaded.
        /// </summary>
        public void LoadValues()
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("LoadValues");

            FormDisplayFields formDisplayFields = FormDisplayFields.None;

            // When this channel is down, the button properties keep their earlier values and
            // Devices is not reloaded. On the first call that leaves Devices null.
            if (Fenrirex.WDA.CredentialProvider.Forms.Common.DlaChannelOperational)
            {
                formDisplayFields = (FormDisplayFields)Fenrirex.WDA.CredentialProvider.Forms.Common.NamedPipe.DetermineFormDisplayFields(_accountName);
                _onlinePairing = formDisplayFields.HasFlag(FormDisplayFields.OnlinePairing);
                _formDisplayFields = formDisplayFields;

                ShowPatternButton = formDisplayFields.HasFlag(FormDisplayFields.SetPattern);
                PatternButtonEnabled = formDisplayFields.HasFlag(FormDisplayFields.SetPattern) && !formDisplayFields.HasFlag(FormDisplayFields.Offline);
                ShowPinButton = formDisplayFields.HasFlag(FormDisplayFields.SetOtcPin);
                PinButtonEnabled = formDisplayFields.HasFlag(FormDisplayFields.SetOtcPin) && !formDisplayFields.HasFlag(FormDisplayFields.Offline);
                ShowDeviceButton = formDisplayFields.HasFlag(FormDisplayFields.AddDevice) && !_onlinePairing;
                DeviceButtonEnabled = formDisplayFields.HasFlag(FormDisplayFields.AddDevice) && !formDisplayFields.HasFlag(FormDisplayFields.Offline);
                ShowPairDeviceButton = formDisplayFields.HasFlag(FormDisplayFields.AddDevice) && _onlinePairing;
                PairDeviceButtonEnabled = formDisplayFields.HasFlag(FormDisplayFields.AddDevice) && !formDisplayFields.HasFlag(FormDisplayFields.Offline);
                ShowYubiKeyOtpPinButton = formDisplayFields.HasFlag(FormDisplayFields.SetYubiKeyOtpPin);
                YubiKeyOtpPinButtonEnabled = formDisplayFields.HasFlag(FormDisplayFields.SetYubiKeyOtpPin) && !formDisplayFields.HasFlag(FormDisplayFields.Offline);

                LoadDevices();
            }

            if (Common.FidoChannelOperational)
            {
                Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText("Checking for connected yubico devices");

                DetectSecurityKey();
                LoadCredentials();
            }

            // Show the  no device text if not device or credentials found
            ShowNoDevicesText = Devices?.Count == 0 && Credentials?.Count == 0;

            // Offline is compared by equality, not by HasFlag. Offline alone counts as no
            // connection, but Offline|SetPattern does not. In any case the whole result is true
            // only when the FIDO channel is also down.
            HasNoConnection = (!Fenrirex.WDA.CredentialProvider.Forms.Common.DlaChannelOperational || formDisplayFields == FormDisplayFields.Offline) &&
                                !Common.FidoChannelOperational;
        }

        #endregion Public Methods

        #region Private Methods

        /// <summary>
        /// Rebuilds the device rows from the service. It uses the flags recorded by the last
        /// LoadValues to decide which row actions are offered.
        /// </summary>
        private void LoadDevices()
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("LoadDevices");

            if (Devices == null)
            {
                Devices = new ObservableCollection<DeviceModel>();
            }

            // The list is cleared before the channel and null checks. A failed reload therefore
            // leaves it empty rather than showing stale rows.
            Devices.Clear();

            if (!Fenrirex.WDA.CredentialProvider.Forms.Common.DlaChannelOperational)
            {
                Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText("DlaChannelOperational is false. Exiting.");
                return;
            }

            // Rows are added in the order the service returns them. No sorting happens here.
            List<Device> sortedDevices = Fenrirex.WDA.CredentialProvider.Forms.Common.NamedPipe.GetDevices(_accountName);
            if (sortedDevices == null)
            {
                Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText("Common.NamedPipe.GetDevices returned null. Exiting.");
                return;
            }

            foreach (Device device in sortedDevices)
            {
                bool isEnabled = device.Enabled;
                string name = Device.DeviceTypeToString(device.DeviceType);
                // Only YubiKey and Yoti devices count as OTP. Only those can get the resync or
                // rescan action while enabled.
                bool isOtp = device.DeviceType == DeviceTypes.YubiKey || device.DeviceType == DeviceTypes.Yoti;

                // A stored device name replaces the type string. For a disabled device, " (" plus
                // the lowercased TokenDisabled text plus ")" is then appended.
                if (string.IsNullOrEmpty(device.DeviceName) == false)
                    name = device.DeviceName;

                if (isEnabled == false)
                    name = name + " (" + EmbeddedResources.Resource.TokenDisabled.ToLower() + ")";

                // Path and Detail both carry the device id, and Path is what the row handlers send
                // back to the service. SecurityKey devices get the key image, and every other type
                // gets the phone image.
                DeviceModel deviceItem = new DeviceModel
                {
                    Name = name,
                    Path = device.DeviceId,
                    Detail = device.DeviceId,
                    ShowAction = _formDisplayFields.HasFlag(FormDisplayFields.ModifyDevice),
                    ActionContent = isEnabled ? EmbeddedResources.Resource.TokenDisable : EmbeddedResources.Resource.TokenEnable,
                    Enabled = isEnabled,
                    DeviceTypeDescription = Device.DeviceTypeToString(device.DeviceType),
                    ImageSource = device.DeviceType == DeviceTypes.SecurityKey ? @"setting-security-key-icon.png" : @"smartphone-icon.png",
                    RegistrationType = device.RegistrationType
                };

                // An enabled row offers Resync for Seed registrations and Rescan otherwise, shown
                // only with ModifyDevice, online pairing and an OTP type. A disabled row offers
                // Remove whenever ModifyDevice is set.
                if (isEnabled == true)
                {
                    deviceItem.AlternateActionContent = device.RegistrationType == TokenRegistrationType.Seed ? EmbeddedResources.Resource.TokenResync : EmbeddedResources.Resource.TokenRescan;
                    deviceItem.ShowAlternateAction = _formDisplayFields.HasFlag(FormDisplayFields.ModifyDevice) && _onlinePairing && isOtp;
                }
                else
                {
                    deviceItem.AlternateActionContent = EmbeddedResources.Resource.TokenRemove;
                    deviceItem.ShowAlternateAction = _formDisplayFields.HasFlag(FormDisplayFields.ModifyDevice);
                }

                Devices.Add(deviceItem);
            }
        }

        /// <summary>
        /// Rebuilds the passkey rows through a FIDO2 pipe client. The using declaration disposes
        /// that client when the method returns, including on the early null return.
        /// </summary>
        private void LoadCredentials()
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("LoadCredentials");

            if (Credentials == null)
            {
                Credentials = new ObservableCollection<CredentialModel>();
            }

            Credentials.Clear();

            if (!Fenrirex.WDA.CredentialProvider.Forms.Common.FidoChannelOperational)
            {
                Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText("FidoChannelOperational is false. Exiting.");
                return;
            }

            using NpClient<IWindowsServiceFido2Channel> channel = Fenrirex.WDA.Common.GetFido2NamedPipeClient();

            List<FidoCredential> credentials = channel.Proxy.GetUserCredentials(_accountName);
            if (credentials == null)
            {
                Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText("channel.Proxy.GetUserCredentials returned null. Exiting.");
                return;
            }

            foreach (FidoCredential credential in credentials)
            {
                bool isEnabled = credential.Enabled;
                bool isDevice = credential.BE;
                // A set BE value selects the mobile-device label and the phone image. Otherwise
                // the row is labelled and drawn as a security key.
                string name = isDevice ? EmbeddedResources.Resource.MobileDevice : EmbeddedResources.Resource.SecurityKey;

                // Converts the id bytes to lowercase hex with no separators; for example, bytes
                // 0x0A,0xFF become "0aff". This string becomes Path, the identifier used later to
                // enable or remove the credential.
                var credIdHex = BitConverter.ToString(credential.Id).Replace("-", "").ToLower();

                // Only a non-empty AAGUID is looked up in the metadata, and its description then
                // replaces the generic label.
                if (credential.AaGuid != Guid.Empty)
                {
                    name = MetaData.GetSecurityKey(credential.AaGuid.ToString(), Fenrirex.WDA.CredentialProvider.Forms.Common.Log).Description;
                }

                if (isEnabled == false)
                    name = name + " (" + EmbeddedResources.Resource.TokenDisabled.ToLower() + ")";

                CredentialModel credentialItem = new CredentialModel
                {
                    Name = name,
                    Path = credIdHex,
                    Detail = EmbeddedResources.Resource.Passkey,
                    ShowAction = true,
                    ActionContent = isEnabled ? EmbeddedResources.Resource.TokenDisable : EmbeddedResources.Resource.TokenEnable,
                    Enabled = isEnabled,
                    DeviceTypeDescription = EmbeddedResources.Resource.Passkey,
                    ImageSource = isDevice ? @"smartphone-icon.png" : @"setting-security-key-icon.png",
                };

                // Every credential row gets Remove as its always-visible alternate action,
                // regardless of the display flags.
                credentialItem.AlternateActionContent = EmbeddedResources.Resource.TokenRemove;
                credentialItem.ShowAlternateAction = true;

                Credentials.Add(credentialItem);
            }
        }

        /// <summary>
        /// Used when the pair dialog redirects. It opens the add-device dialog already set to the
        /// type the user picked, and it reloads the devices only if that dialog finished.
        /// </summary>
        private void ShowAddDeviceDialogSelected(DeviceTypes deviceType)
        {
            AddDeviceDialog dialog = new AddDeviceDialog(_accountName, deviceType);
            dialog.Owner = this;
            dialog.ShowDialog();
            if (dialog.ShowFinish)
            {
                Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText("Calling load values to reload devices");
                LoadDevices();
                ShowNoDevicesText = false;
            }
        }

        /// <summary>
        /// Any visibility other than Hidden, including Collapsed, is treated as shown and becomes
        /// Hidden.
        /// </summary>
        private void ShowHideMainForm()
        {
            if (this.Visibility == Visibility.Hidden)
            {
                this.Visibility = Visibility.Visible;
                this.ShowInTaskbar = true;
            }
            else
            {
                this.Visibility = Visibility.Hidden;
                this.ShowInTaskbar = false;
            }
        }

        /// <summary>
        /// Invoke runs the body synchronously on the UI thread. This is needed because dependency
        /// properties can only be set there, and the listener events that call this method may come
        /// from elsewhere.
        /// </summary>
        private void DetectSecurityKey()
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("DetectSecurityLKey");

            this.Dispatcher.Invoke(() =>
            {
                try
                {
                    Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText("Checking for connected yubico devices on the dispatcher");

                    // Only the first key found on these transports is kept. With several keys
                    // plugged in, the others are ignored, and the add-key dialog later receives
                    // this one.
                    _connectedYubiKeyDevice = YubiKeyDevice.FindByTransport(Transport.HidFido | Transport.NfcSmartCard).FirstOrDefault();

                    // The add-key button appears exactly when a key was found on the HID FIDO or
                    // NFC smart-card transports.
                    this.ShowAddSecurityKeyButton = _connectedYubiKeyDevice != null;

                    if (this.ShowAddSecurityKeyButton)
                    {
                        using Fido2Session fido2Session = new Fido2Session(_connectedYubiKeyDevice);
                        
                        // The AAGUID is passed as a byte array so the metadata lookup can resolve
                        // the key model.
                        SecurityKey securityKey = MetaData.GetSecurityKey(fido2Session.AuthenticatorInfo.Aaguid.ToArray(), Fenrirex.WDA.CredentialProvider.Forms.Common.Log);

                        this.AddSecurityKeyButtonDetail = securityKey.IsEmpty() ?
                                EmbeddedResources.Resource.UnknownSecurityKey :
                                securityKey.Description;
                    }
                }
                catch (Exception ex)
                {
                    // Any failure hides the button. If the key was found before the failure,
                    // _connectedYubiKeyDevice keeps that value.
                    Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText($"An exception occurred detecting a security key. Key may have been removed. {ex}");
                    this.ShowAddSecurityKeyButton = false;
                }
            });
        }

        /// <summary>
        /// Both arrival and removal ignore the event's device and re-run the full detection. The
        /// window therefore always reflects the first key currently present.
        /// </summary>
        private void listener_Arrived(object sender, YubiKeyDeviceEventArgs e)
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("listener_Arrived");

            DetectSecurityKey();
        }

        private void listener_Removed(object sender, YubiKeyDeviceEventArgs e)
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("listener_Removed");

            DetectSecurityKey();
        }

        #endregion Private Methods

        #region Events

        private void notifyIcon_Click(object sender, EventArgs e)
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("notifyIcon_Click");

            ShowHideMainForm();

        }

        private void notifyIcon_DoubleClick(object sender, EventArgs e)
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("notifyIcon_DoubleClick");

            ShowHideMainForm();
        }

        /// <summary>
        /// The pattern, PIN and OTP PIN dialogs are modal and trigger no reload, because they
        /// change no listed rows.
        /// </summary>
        private void SetPatternButton_Click(object sender, RoutedEventArgs e)
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("SetPatternButton_Click");

            SetPatternDialog dialog = new SetPatternDialog(_accountName);
            dialog.Owner = this;
            dialog.ShowDialog();
        }

        private void SetPinButton_Click(object sender, RoutedEventArgs e)
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("SetPinButton_Click");

            SetPinDialog dialog = new SetPinDialog(_accountName);
            dialog.Owner = this;
            dialog.ShowDialog();
        }

        private void SetYubiKeyOtpPinButton_Click(object sender, RoutedEventArgs e)
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("SetYubiKeyOtpPinButton_Click");

            SetYubikeyOtpPinDialog dialog = new SetYubikeyOtpPinDialog(_accountName);
            dialog.Owner = this;
            dialog.ShowDialog();
        }

        /// <summary>
        /// The OathSupport flag from the last load is passed to the dialog. Only a finished dialog
        /// triggers a device reload and hides the empty text, since a device was just added.
        /// </summary>
        private void AddDeviceButton_Click(object sender, RoutedEventArgs e)
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("AddDeviceButton_Click");

            AddDeviceDialog dialog = new AddDeviceDialog(_accountName, _formDisplayFields.HasFlag(FormDisplayFields.OathSupport));
            dialog.Owner = this;
            dialog.ShowDialog();

            if (dialog.ShowFinish)
            {
                Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText("Calling load values to reload devices");
                LoadDevices();
                ShowNoDevicesText = false;
            }
        }

        /// <summary>
        /// A redirect hands over to the add-device dialog and returns at once, so this dialog's
        /// finish state is then ignored.
        /// </summary>
        private void PairDeviceButton_Click(object sender, RoutedEventArgs e)
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("PairDeviceButton_Click");

            PairDeviceDialog dialog = new PairDeviceDialog(_accountName, false, null);
            dialog.Owner = this;
            dialog.ShowDialog();

            if (dialog.DialogRedirect)
            {
                ShowAddDeviceDialogSelected(dialog.SelectedDeviceType);
                return;
            }

            if (dialog.ShowFinish)
            {
                Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText("Calling load values to reload devices");
                LoadDevices();
                ShowNoDevicesText = false;
            }
        }

        /// <summary>
        /// The action toggles the row's enabled state. The service call comes first, so if it
        /// throws, the row is left unchanged and only a log entry is written.
        /// </summary>
        private void SettingsButton_ActionButtonClick(object sender, RoutedEventArgs e)
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("SettingsButton_ActionButtonClick");

            DeviceModel deviceItem = (DeviceModel)((SettingsButton)e.OriginalSource).DataContext;

            try
            {
                bool action = !deviceItem.Enabled;
                Fenrirex.WDA.CredentialProvider.Forms.Common.NamedPipe.ChangeDeviceHardware(_accountName, action, deviceItem.Path);

                // The name is reset to the type description, which drops any stored device name
                // from LoadDevices. For example, a row with a stored name becomes the type text
                // plus the disabled suffix when disabled.
                deviceItem.Name = deviceItem.DeviceTypeDescription;
                if (action == false)
                    deviceItem.Name = deviceItem.Name + " (" + EmbeddedResources.Resource.TokenDisabled.ToLower() + ")";

                deviceItem.Enabled = action;
                deviceItem.ActionContent = action ? EmbeddedResources.Resource.TokenDisable : EmbeddedResources.Resource.TokenEnable;

                if (action == true)
                {
                    deviceItem.ShowAlternateAction = true;
                    deviceItem.AlternateActionContent = deviceItem.RegistrationType == TokenRegistrationType.Seed ? EmbeddedResources.Resource.TokenResync : EmbeddedResources.Resource.TokenRescan;
                }
                else
                {
                    deviceItem.ShowAlternateAction = _formDisplayFields.HasFlag(FormDisplayFields.ModifyDevice);
                    deviceItem.AlternateActionContent = EmbeddedResources.Resource.TokenRemove;
                }

                Fenrirex.WDA.CredentialProvider.Forms.Common.Refresh(Devices);
            }
            catch (Exception ex)
            {
                Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText($"An exception occurred changing token hardware. {ex}");
            }
        }

        /// <summary>
        /// The action is chosen by comparing the row's displayed text with the resource strings set
        /// by LoadDevices or by the toggle handler. Any change to those labels must therefore stay
        /// in step with these comparisons.
        /// </summary>
        private void SettingsButton_AlternateActionButtonClick(object sender, RoutedEventArgs e)
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("SettingsButton_AlternateActionButtonClick");

            DeviceModel deviceItem = (DeviceModel)((SettingsButton)e.OriginalSource).DataContext;

            try
            {
                if (deviceItem.AlternateActionContent == EmbeddedResources.Resource.TokenRemove)
                {
                    // The device is removed from the service first. The local row is dropped only
                    // if that call succeeds.
                    Fenrirex.WDA.CredentialProvider.Forms.Common.NamedPipe.RemoveDeviceHardware(_accountName, deviceItem.Path);
                    Devices.Remove(deviceItem);

                    Fenrirex.WDA.CredentialProvider.Forms.Common.Refresh(Devices);
                }
                else if (deviceItem.AlternateActionContent == EmbeddedResources.Resource.TokenResync)
                {
                    SyncDeviceDialog dialog = new SyncDeviceDialog(_accountName, deviceItem.Path);
                    dialog.Owner = this;
                    dialog.ShowDialog();
                    if (dialog.ShowFinish)
                    {
                        Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText("Calling load devices to reload devices");
                        LoadDevices();
                    }
                }
                else if (deviceItem.AlternateActionContent == EmbeddedResources.Resource.TokenRescan)
                {
                    PairDeviceDialog dialog = new PairDeviceDialog(_accountName, true, deviceItem.Path);
                    dialog.Owner = this;
                    // Converts the stored type description back to a device type, so the rescan
                    // dialog opens for the right kind of device.
                    dialog.SelectedDeviceType = Device.DeviceToType(deviceItem.DeviceTypeDescription);
                    dialog.ShowDialog();
                    if (dialog.ShowFinish)
                    {
                        Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText("Calling load values to reload devices");
                        LoadDevices();
                        ShowNoDevicesText = false;
                    }
                }

                // Recomputed after every branch. A null Credentials collection counts as empty
                // here, unlike in LoadValues.
                ShowNoDevicesText = Devices.Count == 0 && (Credentials == null || Credentials.Count == 0);
            }
            catch (Exception ex)
            {
                Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText($"An exception occurred changing token hardware. {ex}");
            }
        }

        /// <summary>
        /// The dialog receives the key from the last detection. GetValueOrDefault treats a null
        /// dialog result as false, so passkeys are reloaded only on an explicit true result.
        /// </summary>
        private void AddSecurityKeyButton_Click(object sender, RoutedEventArgs e)
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("AddSecurityKeyButton_Click");

            SecurityKeyDialog dialog = new SecurityKeyDialog(_accountName, _connectedYubiKeyDevice, false)
            {
                Owner = this
            };
            if (dialog.ShowDialog().GetValueOrDefault())
            {
                LoadCredentials();
            }
        }

        /// <summary>
        /// Each click opens its own FIDO2 pipe client, which is disposed when the try block ends.
        /// </summary>
        private void CredentialButton_ActionButtonClick(object sender, RoutedEventArgs e)
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("CredentialButton_ActionButtonClick");

            CredentialModel credential = (CredentialModel)((SettingsButton)e.OriginalSource).DataContext;

            try
            {
                using NpClient<IWindowsServiceFido2Channel> channel = Fenrirex.WDA.Common.GetFido2NamedPipeClient();

                bool enabled = !credential.Enabled;
                channel.Proxy.EnableCredential(_accountName, credential.Path, enabled);

                // The name is reset to DeviceTypeDescription, which LoadCredentials set to the
                // Passkey label. After a toggle, a row named from the metadata therefore shows the
                // Passkey label instead.
                credential.Name = credential.DeviceTypeDescription;
                if (!enabled)
                    credential.Name = credential.Name + " (" + EmbeddedResources.Resource.TokenDisabled.ToLower() + ")";

                credential.Enabled = enabled;
                credential.ActionContent = enabled ? EmbeddedResources.Resource.TokenDisable : EmbeddedResources.Resource.TokenEnable;

                Fenrirex.WDA.CredentialProvider.Forms.Common.Refresh(Credentials);
            }
            catch (Exception ex)
            {
                Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText($"An exception occurred changing a credential. {ex}");
            }
        }

        private void CredentialButton_AlternateActionButtonClick(object sender, RoutedEventArgs e)
        {
            Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddHeader2("CredentialButton_AlternateActionButtonClick");

            CredentialModel credential = (CredentialModel)((SettingsButton)e.OriginalSource).DataContext;

            try
            {
                // Remove is the only alternate action handled for credentials. The service is
                // called before the row is dropped.
                if (credential.AlternateActionContent == EmbeddedResources.Resource.TokenRemove)
                {
                    using NpClient<IWindowsServiceFido2Channel> channel = Fenrirex.WDA.Common.GetFido2NamedPipeClient();

                    channel.Proxy.RemoveCredential(_accountName, credential.Path);
                    Credentials.Remove(credential);

                    Fenrirex.WDA.CredentialProvider.Forms.Common.Refresh(Credentials);
                }

                // A null Devices collection makes this false. The empty text therefore stays
                // hidden when devices were never loaded.
                ShowNoDevicesText = Devices?.Count == 0 && Credentials.Count == 0;
            }
            catch (Exception ex)
            {
                Fenrirex.WDA.CredentialProvider.Forms.Common.Log.AddText($"An exception occurred removing a credential. {ex}");
            }
        }

        #endregion Events

        #region Destructors

        /// <summary>
        /// The finalizer runs the same cleanup as Dispose. The _disposed guard stops the icon from
        /// being released twice.
        /// </summary>
        ~MainDialog()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
        }

        /// <summary>
        /// The icon field is cleared before the icon is disposed, so any later call sees null. The
        /// tray icon is released whether or not disposing is true.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (_disposed)
            {
                return;
            }

            _disposed = true;

            NotifyIcon notifyIcon = _notifyIcon;
            _notifyIcon = null;
            notifyIcon?.Dispose();

            // Suppress finalization.
            GC.SuppressFinalize(this);
        }

        #endregion Destructors
    }
}
