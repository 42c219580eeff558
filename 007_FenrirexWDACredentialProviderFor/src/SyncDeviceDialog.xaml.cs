/*
 * Walks the user through resyncing a device for an account over `Common.NamedPipe`. Next moves
 * from step 1 to step 2 and starts `DoResync` on a thread-pool task. `DoResync` calls `SyncDevice`
 * and then shows either the finish step or an error with the commands restored. Because `DoResync`
 * runs off the UI thread, every property setter marshals through `Dispatcher.Invoke`, while the
 * getters do not. XAML binds to these properties through `DataContext = this`.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Fenrirex.WDA.CredentialProvider.Forms.EmbeddedResources;
using Task = System.Threading.Tasks.Task;

namespace Fenrirex.WDA.CredentialProvider.Forms
{
    /// <summary>
    /// Interaction logic for SyncDeviceDialog.xaml
    /// </summary>
    public partial class SyncDeviceDialog : Window
    {
        public static readonly DependencyProperty ShowErrorTextProperty = DependencyProperty.Register("ShowErrorText", typeof(Boolean), typeof(SyncDeviceDialog), new PropertyMetadata(false));
        public Boolean ShowErrorText
        {
            get { return (bool)GetValue(ShowErrorTextProperty); }
            // `Invoke` is synchronous: a worker thread waits until the UI thread has applied the
            // value, and a call made on the UI thread runs directly.
            set { Dispatcher.Invoke(() => SetValue(ShowErrorTextProperty, value)); }
        }
        public static readonly DependencyProperty ShowInstructionTextProperty = DependencyProperty.Register("ShowInstructionText", typeof(Boolean), typeof(SyncDeviceDialog), new PropertyMetadata(true));
        public Boolean ShowInstructionText
        {
            get { return (bool)GetValue(ShowInstructionTextProperty); }
            set { Dispatcher.Invoke(() => SetValue(ShowInstructionTextProperty, value)); }
        }
        /// <summary>
        /// Step flags: step 1 starts visible, Next switches to step 2, and success switches to
        /// finish. No code here returns to step 1.
        /// </summary>
        public static readonly DependencyProperty ShowStep1Property = DependencyProperty.Register("ShowStep1", typeof(Boolean), typeof(SyncDeviceDialog), new PropertyMetadata(true));
        public Boolean ShowStep1
        {
            get { return (bool)GetValue(ShowStep1Property); }
            set { Dispatcher.Invoke(() => SetValue(ShowStep1Property, value)); }
        }
        public static readonly DependencyProperty ShowStep2Property = DependencyProperty.Register("ShowStep2", typeof(Boolean), typeof(SyncDeviceDialog), new PropertyMetadata(false));
        public Boolean ShowStep2
        {
            get { return (bool)GetValue(ShowStep2Property); }
            set { Dispatcher.Invoke(() => SetValue(ShowStep2Property, value)); }
        }
        public static readonly DependencyProperty ShowFinishProperty = DependencyProperty.Register("ShowFinish", typeof(Boolean), typeof(SyncDeviceDialog), new PropertyMetadata(false));
        public Boolean ShowFinish
        {
            get { return (bool)GetValue(ShowFinishProperty); }
            set { Dispatcher.Invoke(() => SetValue(ShowFinishProperty, value)); }
        }
        /// <summary>
        /// Hidden while the sync runs and shown again when it fails.
        /// </summary>
        public static readonly DependencyProperty ShowCommandsProperty = DependencyProperty.Register("ShowCommands", typeof(Boolean), typeof(SyncDeviceDialog), new PropertyMetadata(true));
        public Boolean ShowCommands
        {
            get { return (bool)GetValue(ShowCommandsProperty); }
            set { Dispatcher.Invoke(() => SetValue(ShowCommandsProperty, value)); }
        }
        public static readonly DependencyProperty ShowProgressProperty = DependencyProperty.Register("ShowProgress", typeof(Boolean), typeof(SyncDeviceDialog), new PropertyMetadata(false));
        public Boolean ShowProgress
        {
            get { return (bool)GetValue(ShowProgressProperty); }
            set { Dispatcher.Invoke(() => SetValue(ShowProgressProperty, value)); }
        }
        public static readonly DependencyProperty ErrorTextProperty = DependencyProperty.Register("ErrorText", typeof(String), typeof(SyncDeviceDialog), new PropertyMetadata(""));
        public String ErrorText
        {
            get { return (String)GetValue(ErrorTextProperty); }
            set {
                // The whole setter, including the read of the `ShowErrorText` getter, runs inside
                // one `Invoke`, because `GetValue` must run on the UI thread. The nested setter
                // invokes inside it execute directly.
                Dispatcher.Invoke(() => {
                    SetValue(ErrorTextProperty, value);
                    ShowErrorText = !String.IsNullOrEmpty(value);
                    ShowInstructionText = !ShowErrorText;
                });
            }
        }
        /// <summary>
        /// The default text comes from the resources when the property is registered.
        /// </summary>
        public static readonly DependencyProperty InstructionTextProperty = DependencyProperty.Register("InstructionText", typeof(String), typeof(SyncDeviceDialog), new PropertyMetadata(Resource.ResyncDeviceInstructions));
        public String InstructionText
        {
            get { return (String)GetValue(InstructionTextProperty); }
            set
            {
                Dispatcher.Invoke(() => {
                    SetValue(InstructionTextProperty, value);
                });
            }
        }
        public static readonly DependencyProperty DeviceIdProperty = DependencyProperty.Register("DeviceId", typeof(String), typeof(SyncDeviceDialog), new PropertyMetadata(""));
        public String DeviceId
        {
            get { return (String)GetValue(DeviceIdProperty); }
            set
            {
                Dispatcher.Invoke(() => {
                    SetValue(DeviceIdProperty, value);
                });
            }
        }
        private string _accountName;
        /// <summary>
        /// `SyncDevice` receives this field, not the `DeviceId` dependency property, which this
        /// code never sets.
        /// </summary>
        private string _deviceId;
        public SyncDeviceDialog(string accountName, string deviceId)
        {
            Common.Log.AddHeader1("SyncDeviceDialog Constructor");
            Common.Log.AddText("    accountName: " + accountName, true, ".ctor");
            InitializeComponent();
            DataContext = this;
            _accountName = accountName;
            _deviceId = deviceId;
            LoadValues();
        }
        private void LoadValues()
        {
            // Only writes a log header; nothing is loaded.
            Common.Log.AddHeader2("LoadValues");
        }
        private void TextBox_KeyEnterUpdate(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter)
            {
                // On Enter, pushes the box's bound text to its source right away. A box without a
                // binding on `Text` is left alone.
                var target = ((TextBox)sender).GetBindingExpression(TextBox.TextProperty);
                if (target != null)
                    target.UpdateSource();
            }
        }
        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2("CloseButton_Click");
            Common.Log.AddText("Setting Dialog Result to true", true, "CloseButton_Click");
            // Closes the dialog with a true result whatever the resync outcome.
            DialogResult = true;
        }
        private void NextButton_Click(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2("NextButton_Click");
            // The step switch happens on the UI thread before the task starts.
            ShowStep1 = false;
            ShowStep2 = true;
            try
            {
                InstructionText = Resource.ResyncDeviceProgress;
                // The task is not awaited, so this catch only covers setting the text and
                // scheduling the task. `DoResync` handles its own exceptions.
                Task.Run(() => DoResync());
            }
            catch(Exception e1)
            {
                Common.Log.AddText($"An exception occurred. {e1}", true, "NextButton_Click");
            }
        }
        private void DoResync()
        {
            Common.Log.AddHeader2("DoResync");
            try
            {
                // Clearing the error also makes the instruction text visible again.
                ErrorText = "";
                ShowProgress = true;
                ShowCommands = false;
                // This blocks the worker thread, not the UI thread.
                bool result = Common.NamedPipe.SyncDevice(_accountName, _deviceId);
                Common.Log.AddText($"Got response from SyncDevice: {result}", true, "DoResync");
                // Any result other than true counts as failure. Step 2 stays visible and the
                // commands come back.
                if (result != true)
                {
                    Common.Log.AddText($"False response was returned from SyncDevice", true, "DoResync");
                    ErrorText = Resource.ResyncDeviceError;
                    ShowProgress = false;
                    ShowCommands = true;
                    return;
                }
                // On success, step 2 is swapped for the finish view and the instruction text is
                // forced visible so the success message shows.
                ShowStep2 = false;
                ShowFinish = true;
                ShowProgress = false;
                ShowInstructionText = true;
                InstructionText = Resource.ResyncDeviceSuccess;
            }
            catch (Exception e1)
            {
                // An exception leaves the same UI state as a false result.
                Common.Log.AddText($"An exception occurred whilst syncing. {e1}", true, "DoResync");
                ErrorText = Resource.ResyncDeviceError;
                ShowProgress = false;
                ShowCommands = true;
            }
        }
    }
}
