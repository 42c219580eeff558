/*
 * Walks a user through registering a FIDO2 security key for an account in a WPF window. Step one
 * either sets a new PIN or verifies the existing one. Step two lists, enrolls or removes
 * fingerprints when the key supports them. A discoverable credential is then created on the key
 * and stored through a named-pipe service. Each operation opens its own Yubico session and
 * attaches a KeyCollector delegate that supplies PINs from the password boxes and turns
 * fingerprint-sample progress into instruction text and animated-GIF frames. Long operations run
 * on worker tasks, so every bindable setter marshals through the Dispatcher.
 */
using Fenrirex.WDA.CredentialProvider.Forms.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using Yubico.YubiKey;
using Yubico.YubiKey.Fido2;
using Yubico.YubiKey.Fido2.Commands;
using Color = System.Windows.Media.Color;
using DialogResult = System.Windows.Forms.DialogResult;
using FontFamily = System.Windows.Media.FontFamily;
using Image = System.Windows.Controls.Image;
using Size = System.Windows.Size;

namespace Fenrirex.WDA.CredentialProvider.Forms
{
    /// <summary>
    /// Interaction logic for SecurityKeyDialog.xaml
    /// </summary>
    public partial class SecurityKeyDialog : Window
    {
    private const int MaxFingerprintEnrolmentSteps = 4;
    /// <summary>
    /// SetNewPin and ValidatePin check this minimum PIN length in characters before contacting the
    /// key. A shorter entry only shows the minimum-length error.
    /// </summary>
    private const int MinPinLength = 4;

        /// <summary>
        /// Sent to the named-pipe service in MakeCredential, both to fetch the credential options
        /// and to store the new credential under this account.
        /// </summary>
        private string _accountName;
        /// <summary>
        /// When true, step two lists existing fingerprints with remove buttons, and a finished
        /// enrolment shows Finish instead of re-enabling Next.
        /// </summary>
        private bool _isModify;
        /// <summary>
        /// Null is possible only from the single-argument constructor, when no key was found;
        /// LoadValues then skips reading the device.
        /// </summary>
        private IYubiKeyDevice _fidoDevice;

        /// <summary>
        /// Copied from the key's clientPin option in LoadValues; false makes the dialog show the
        /// new/confirm PIN fields instead of the enter-PIN field.
        /// </summary>
        private bool _hasPin;
        /// <summary>
        /// These three are filled during step one of NextButton_Click, and together decide whether
        /// step two enrolls, lists fingerprints or goes straight to credential creation.
        /// </summary>
        private bool _hasFingerprintBioModality = false;
        private IReadOnlyList<TemplateInfo> _enrollments = null;
        private bool _hasBioEnrollments = false;
        /// <summary>
        /// Null means no good sample has been seen in the current enrolment, so the next good
        /// sample sets up the animation steps from scratch.
        /// </summary>
        private BioEnrollSampleResult _lastGoodBioEnrollSampleResult = null;
        /// <summary>
        /// Animation state: a total of samples, frames per sample and the frame to pause at.
        /// Example: with a 40-frame GIF and 3 samples remaining after the first good one, total is
        /// 4, step is 10 and the first target is frame 10.
        /// </summary>
        private int _animationTargetFrame;
        private int _animationFrameStep;
        private int _animationFrameStepTotal;

        private ObservableCollection<FingerprintModel> _fingerprints;
        /// <summary>
        /// Setting this property raises PropertyChanged with its own name; adds and removes inside
        /// the collection are reported by ObservableCollection itself.
        /// </summary>
        public ObservableCollection<FingerprintModel> Fingerprints
        {
            get => _fingerprints;
            set
            {
                _fingerprints = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Fingerprints)));
            }
        }

        #region Bind-able properties
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Every bindable setter below wraps SetValue in Dispatcher.Invoke, so code on worker tasks
        /// (StartEnrolFingerprint, MakeCredential) can change them; the call blocks until the UI
        /// thread has applied the value.
        /// </summary>
        public static readonly DependencyProperty ShowErrorTextProperty =
            DependencyProperty.Register("ShowErrorText", typeof(bool), typeof(SecurityKeyDialog), new PropertyMetadata(false));
        public bool ShowErrorText
        {
            get => (bool)GetValue(ShowErrorTextProperty);
            set => Dispatcher.Invoke(() => SetValue(ShowErrorTextProperty, value));
        }

        public static readonly DependencyProperty ShowInstructionTextProperty =
            DependencyProperty.Register("ShowInstructionText", typeof(bool), typeof(SecurityKeyDialog), new PropertyMetadata(false));
        public bool ShowInstructionText
        {
            get => (bool)GetValue(ShowInstructionTextProperty);
            set => Dispatcher.Invoke(() => SetValue(ShowInstructionTextProperty, value));
        }

        public static readonly DependencyProperty ShowProgressProperty =
            DependencyProperty.Register("ShowProgress", typeof(bool), typeof(SecurityKeyDialog), new PropertyMetadata(false));

        public bool ShowProgress
        {
            get => (bool)GetValue(ShowProgressProperty);
            set => Dispatcher.Invoke(() => SetValue(ShowProgressProperty, value));
        }

        public static readonly DependencyProperty ShowFinishProperty =
            DependencyProperty.Register("ShowFinish", typeof(bool), typeof(SecurityKeyDialog), new PropertyMetadata(false));
        public bool ShowFinish
        {
            get => (bool)GetValue(ShowFinishProperty);
            set => Dispatcher.Invoke(() => SetValue(ShowFinishProperty, value));
        }

        /// <summary>
        /// Defaults to true so the dialog opens on the PIN step; NextButton_Click uses this flag
        /// and ShowStep2 as its state machine.
        /// </summary>
        public static readonly DependencyProperty ShowStep1Property =
            DependencyProperty.Register("ShowStep1", typeof(bool), typeof(SecurityKeyDialog), new PropertyMetadata(true));

        public bool ShowStep1
        {
            get => (bool)GetValue(ShowStep1Property);
            set => Dispatcher.Invoke(() => SetValue(ShowStep1Property, value));
        }

        public static readonly DependencyProperty ShowStep2Property =
            DependencyProperty.Register("ShowStep2", typeof(bool), typeof(SecurityKeyDialog), new PropertyMetadata(false));

        public bool ShowStep2
        {
            get => (bool)GetValue(ShowStep2Property);
            set => Dispatcher.Invoke(() => SetValue(ShowStep2Property, value));
        }

        public static readonly DependencyProperty ShowCommandsProperty =
            DependencyProperty.Register("ShowCommands", typeof(bool), typeof(SecurityKeyDialog), new PropertyMetadata(true));

        public bool ShowCommands
        {
            get => (bool)GetValue(ShowCommandsProperty);
            set => Dispatcher.Invoke(() => SetValue(ShowCommandsProperty, value));
        }

        public static readonly DependencyProperty ShowNewPinProperty =
                            DependencyProperty.Register("ShowNewPin", typeof(bool), typeof(SecurityKeyDialog), new PropertyMetadata(false));

        public bool ShowNewPin
        {
            get => (bool)GetValue(ShowNewPinProperty);
            set => Dispatcher.Invoke(() => SetValue(ShowNewPinProperty, value));
        }

        /// <summary>
        /// Read-only inverse computed from ShowNewPin on every read; it is not a dependency
        /// property and raises no change notification of its own.
        /// </summary>
        public bool HideNewPin
        {
            get => !(bool)GetValue(ShowNewPinProperty);
        }

        public static readonly DependencyProperty ShowFingerprintProperty =
                    DependencyProperty.Register("ShowFingerprint", typeof(bool), typeof(SecurityKeyDialog), new PropertyMetadata(false));

        public bool ShowFingerprint
        {
            get => (bool)GetValue(ShowFingerprintProperty);
            set => Dispatcher.Invoke(() => SetValue(ShowFingerprintProperty, value));
        }

        public static readonly DependencyProperty ShowFingerprintsProperty =
            DependencyProperty.Register("ShowFingerprints", typeof(bool), typeof(SecurityKeyDialog), new PropertyMetadata(false));

        public bool ShowFingerprints
        {
            get => (bool)GetValue(ShowFingerprintsProperty);
            set => Dispatcher.Invoke(() => SetValue(ShowFingerprintsProperty, value));
        }

        /// <summary>
        /// Next starts visible but disabled; the PasswordChanged handlers enable it once the PIN
        /// boxes hold acceptable lengths.
        /// </summary>
        public static readonly DependencyProperty NextButtonVisibleProperty =
                    DependencyProperty.Register("NextButtonVisible", typeof(bool), typeof(SecurityKeyDialog), new PropertyMetadata(true));

        public bool NextButtonVisible
        {
            get => (bool)GetValue(NextButtonVisibleProperty);
            set => Dispatcher.Invoke(() => SetValue(NextButtonVisibleProperty, value));
        }

        public static readonly DependencyProperty NextButtonEnabledProperty =
            DependencyProperty.Register("NextButtonEnabled", typeof(bool), typeof(SecurityKeyDialog), new PropertyMetadata(false));

        public bool NextButtonEnabled
        {
            get => (bool)GetValue(NextButtonEnabledProperty);
            set => Dispatcher.Invoke(() => SetValue(NextButtonEnabledProperty, value));
        }

        public static readonly DependencyProperty AddFingerprintButtonVisibleProperty =
                    DependencyProperty.Register("AddFingerprintButtonVisible", typeof(bool), typeof(SecurityKeyDialog), new PropertyMetadata(false));

        public bool AddFingerprintButtonVisible
        {
            get => (bool)GetValue(AddFingerprintButtonVisibleProperty);
            set => Dispatcher.Invoke(() => SetValue(AddFingerprintButtonVisibleProperty, value));
        }

        public static readonly DependencyProperty InstructionTextProperty =
                    DependencyProperty.Register("InstructionText", typeof(string), typeof(SecurityKeyDialog), new PropertyMetadata(""));

        public string InstructionText
        {
            get => (string)GetValue(InstructionTextProperty);
            set => Dispatcher.Invoke(() => SetValue(InstructionTextProperty, value));
        }

        public static readonly DependencyProperty ErrorTextProperty =
            DependencyProperty.Register("ErrorText", typeof(string), typeof(SecurityKeyDialog), new PropertyMetadata(""));

        public string ErrorText
        {
            get => (string)GetValue(ErrorTextProperty);
            set => Dispatcher.Invoke(() => SetValue(ErrorTextProperty, value));
        }
        #endregion

        /// <summary>
        /// Add-mode constructor used without a device; LoadValues runs after DataContext is set so
        /// ShowNewPin reaches the bindings.
        /// </summary>
        public SecurityKeyDialog(string accountName)
        {
            Common.Log.AddHeader1("SecurityKeyDialog Constructor (No Device)");
            InitializeComponent();
            _accountName = accountName;

            // Without a given device, the first key found over USB or NFC is used; if none is found the
            // device stays null and LoadValues skips reading it.
            _fidoDevice = YubiKeyDevice.FindByTransport(Transport.HidFido | Transport.NfcSmartCard).FirstOrDefault();

            _isModify = false;
            Title = EmbeddedResources.Resource.AddSecurityKey;
            DataContext = this;
            LoadValues();
            this.Fingerprints = new ObservableCollection<FingerprintModel>();
        }

        /// <summary>
        /// Takes an explicit device and throws ArgumentNullException for null before any window
        /// initialisation; isModify selects the modify title and the fingerprint-list behaviour.
        /// </summary>
        public SecurityKeyDialog(string accountName, IYubiKeyDevice fidoDevice, bool isModify)
        {
            Common.Log.AddHeader1("SecurityKeyDialog Constructor");
            if (fidoDevice == null)
            {
                throw new ArgumentNullException(nameof(fidoDevice));
            }
            InitializeComponent();
            _accountName = accountName;

            _fidoDevice = fidoDevice;

            _isModify = isModify;
            Title = _isModify ? EmbeddedResources.Resource.ModifySecurityKey : EmbeddedResources.Resource.AddSecurityKey;
            DataContext = this;
            LoadValues();
            this.Fingerprints = new ObservableCollection<FingerprintModel>();
        }

        /// <summary>
        /// Opens a short-lived session only to learn whether the key already has a PIN; nothing
        /// happens when no device is present, leaving _hasPin false and ShowNewPin at its default.
        /// </summary>
        private void LoadValues()
        {
            Common.Log.AddHeader2("LoadValues");

            if (_fidoDevice != null)
            {
                using (var fido2Session = new Fido2Session(_fidoDevice))
                {
                    // In CTAP2, clientPin true means a PIN is already set and false means the key
                    // supports a PIN that has not been set yet.
                    _hasPin = fido2Session.AuthenticatorInfo.Options[AuthenticatorOptions.clientPin];
                    ShowNewPin = !_hasPin;
                }
            }
        }

        /// <summary>
        /// KeyCollector for the fingerprint-enrolment session: returning true lets the session
        /// continue, false tells it to stop the current request.
        /// </summary>
        public bool Fido2FingerprintEnrollmentDelegate(KeyEntryData keyEntryData)
        {
            Common.Log.AddHeader2("Fido2FingerprintEnrollmentDelegate");

            if (keyEntryData == null)
            {
                return false;
            }

            // If there is a retry value set, set the status and stop.
            if (keyEntryData.IsRetry)
            {
                // After a rejected PIN, reporting the remaining retries and returning false stops
                // the session, rather than submitting the same box content again and using up
                // another retry.
                if (keyEntryData.RetriesRemaining != null)
                {
                    Common.Log.AddText($"Got retries remaining: {keyEntryData.RetriesRemaining}", true, "Fido2FingerprintEnrollmentDelegate");
                    SetStatus(keyEntryData);
                    return false;
                }
            }

            switch (keyEntryData.Request)
            {
                case KeyEntryRequest.Release:
                    {
                        // The application can do whatever it wants in this case, if anything.
                        Common.Log.AddText("keyEntryData.Request is Release", true, "Fido2FingerprintEnrollmentDelegate");
                        break;
                    }

                // Uses the new-PIN box when it has content, meaning a PIN was just set in this
                // dialog, and the enter-PIN box otherwise; the callback submits whatever value
                // Process gives it.
                case KeyEntryRequest.VerifyFido2Pin:
                    {
                        Common.Log.AddText("keyEntryData.Request is VerifyFido2Pin", true, "Fido2FingerprintEnrollmentDelegate");
                        (this.NewPinPasswordBox.SecurePassword.Length > 0 ? this.NewPinPasswordBox : this.EnterPinPasswordBox).SecurePassword.Process(
                            b =>
                            {
                                keyEntryData.SubmitValue(b);
                                return true;
                            });

                        break;
                    }

                // Called once per sample request; EnrollFingerprint turns the previous sample's
                // result into text and animation progress.
                case KeyEntryRequest.EnrollFingerprint:
                    {
                        Common.Log.AddText("keyEntryData.Request is EnrollFingerprint", true, "Fido2FingerprintEnrollmentDelegate");
                        EnrollFingerprint(keyEntryData);
                        break;
                    }

                // Touch and user-verification requests only go through SetStatus, which logs them;
                // the key itself waits for the finger.
                case KeyEntryRequest.TouchRequest:
                case KeyEntryRequest.VerifyFido2Uv:
                    {
                        Common.Log.AddText("keyEntryData.Request is TouchRequest/VerifyFido2Uv", true, "Fido2FingerprintEnrollmentDelegate");
                        // The application can do whatever it wants in this case, if anything.
                        SetStatus(keyEntryData);
                        break;
                    }

                default:
                    {
                        return false;
                    }
            }

            return true;
        }

        /// <summary>
        /// KeyCollector for PIN set and verify, biometric listing, template removal and
        /// MakeCredential; it follows the same retry and true/false rules as the enrolment
        /// delegate.
        /// </summary>
        public bool PinFunctionsDelegate(KeyEntryData keyEntryData)
        {
            Common.Log.AddHeader2("PinFunctionsDelegate");

            if (keyEntryData == null)
            {
                return false;
            }

            // If there is a retry value set, set the status and stop.
            if (keyEntryData.IsRetry)
            {
                if (keyEntryData.RetriesRemaining != null)
                {
                    Common.Log.AddText($"Got retries remaining: {keyEntryData.RetriesRemaining}", true, "PinFunctionsDelegate");
                    SetStatus(keyEntryData);
                    return false;
                }
            }

            switch (keyEntryData.Request)
            {
                // SetPin raises this request, and the value comes only from the new-PIN box that
                // SetNewPin has already checked.
                case KeyEntryRequest.SetFido2Pin:
                    {
                        Common.Log.AddText("keyEntryData.Request is SetFido2Pin", true, "PinFunctionsDelegate");
                        this.NewPinPasswordBox.SecurePassword.Process(b =>
                        {
                            keyEntryData.SubmitValue(b);
                            return true;
                        });
                        break;
                    }

                case KeyEntryRequest.VerifyFido2Pin:
                    {
                        Common.Log.AddText("keyEntryData.Request is VerifyFido2Pin", true, "PinFunctionsDelegate");
                        (this.NewPinPasswordBox.SecurePassword.Length > 0 ? this.NewPinPasswordBox : this.EnterPinPasswordBox).SecurePassword.Process(
                            b =>
                            {
                                keyEntryData.SubmitValue(b);
                                return true;
                            });

                        break;
                    }

                case KeyEntryRequest.Release:
                    {
                        // The application can do whatever it wants in this case, if anything.
                        Common.Log.AddText("keyEntryData.Request is Release", true, "PinFunctionsDelegate");
                        break;
                    }

                // Accepted by returning true without submitting any value.
                case KeyEntryRequest.ChangeFido2Pin:
                    {
                        Common.Log.AddText("keyEntryData.Request is ChangeFido2Pin", true, "PinFunctionsDelegate");
                        break;
                    }

                default:
                    {
                        return false;
                    }
            }

            return true;
        }

        /// <summary>
        /// Shows the instruction line and hides the error line; ShowProgress is left as it is,
        /// unlike SetErrorText.
        /// </summary>
        public void SetInstructionText(string value)
        {
            InstructionText = value;
            ShowInstructionText = true;
            ShowErrorText = false;
        }

        /// <summary>
        /// Switches the message area to the error line and also hides the progress indicator, so
        /// any failing step ends its busy state here.
        /// </summary>
        public void SetErrorText(string value)
        {
            ErrorText = value;
            ShowInstructionText = false;
            ShowErrorText = true;
            ShowProgress = false;
        }

        /// <summary>
        /// Runs on the enrolment worker thread through the KeyCollector, once per sample request,
        /// and maps each report to text and GIF progress.
        /// </summary>
        private void EnrollFingerprint(
            KeyEntryData keyEntryData)
        {
            Common.Log.AddHeader2("EnrollFingerprint");

            // A null result marks the first request of an enrolment; storing that null below
            // resets the animation state left by any earlier enrolment, such as one started by
            // AddFingerprintButton_Click.
            if (keyEntryData.LastBioEnrollSampleResult == null)
            {
                // There is no error, so it is just requesting a fingerprint sample.
                Common.Log.AddText("No last bio enrollment result.", true, "EnrollFingerprint");
                SetInstructionText(EmbeddedResources.FidoResource.FingerprintSample);
                _lastGoodBioEnrollSampleResult = keyEntryData.LastBioEnrollSampleResult;
            }
            else
            {
                // There is a LastBioEnrollSampleResult. It can be good or it could have failed.
                if (keyEntryData.LastBioEnrollSampleResult.LastEnrollSampleStatus == BioEnrollSampleStatus.FpGood)
                {
                    // Dispatcher.Invoke is needed because the animation controller belongs to the
                    // UI thread while this code runs on the enrolment task.
                    this.Dispatcher.Invoke(() =>
                    {
                        var animationController = WpfAnimatedGif.ImageBehavior.GetAnimationController(AnimatedGif);
                        
                        if (this._lastGoodBioEnrollSampleResult == null)
                        {
                            // The +1 counts the sample just accepted. Example: a first good sample
                            // that reports 3 remaining gives a total of 4.
                            _animationFrameStepTotal = keyEntryData.LastBioEnrollSampleResult.RemainingSampleCount + 1;
                            // Integer division, so spare frames are only played when
                            // StartEnrolFingerprint moves the target to the last frame. Example:
                            // 42 frames over 4 steps gives a step of 10.
                            _animationFrameStep = animationController.FrameCount / _animationFrameStepTotal;
                            _animationTargetFrame = _animationFrameStep;
                            Common.Log.AddText($"Playing gif with animationFrameStepTotal: {_animationFrameStepTotal}, animationFrameStep: {_animationFrameStep}, animationTargetFrame: {_animationTargetFrame}", true, "EnrollFingerprint");
                            animationController.Play();
                        }
                        else if (keyEntryData.LastBioEnrollSampleResult.RemainingSampleCount < _lastGoodBioEnrollSampleResult.RemainingSampleCount)
                        {
                            // Example: a total of 4, 2 remaining and a step of 10 give (4 - 2) *
                            // 10 = frame 20.
                            _animationTargetFrame = (_animationFrameStepTotal - keyEntryData.LastBioEnrollSampleResult.RemainingSampleCount) * _animationFrameStep;
                            // The CurrentFrameChanged handler pauses playback at each target, so
                            // playback is resumed here only when it is paused.
                            if (animationController.IsPaused)
                            {
                                Common.Log.AddText($"Resume playing gif with animationTargetFrame: {_animationTargetFrame}", true, "EnrollFingerprint");
                                animationController.Play();
                            }
                        }

                        // Fills the {n} and {total} placeholders. Example: 2 remaining of a total
                        // of 4 gives n = 2 and total = 4.
                        SetInstructionText(EmbeddedResources.FidoResource.FingerprintEnrolStatus
                            .Replace("{n}", (this._animationFrameStepTotal - keyEntryData.LastBioEnrollSampleResult.RemainingSampleCount).ToString())
                            .Replace("{total}", this._animationFrameStepTotal.ToString()));
                    });
                    // Stored after the UI work so that the comparison above used the previous good
                    // result.
                    _lastGoodBioEnrollSampleResult = keyEntryData.LastBioEnrollSampleResult;
                }
                else
                {
                    // A failed sample keeps the previous good result and the animation target, so
                    // the next good sample continues from the same step.
                    SetInstructionText(EmbeddedResources.FidoResource.FingerprintEnrolFailure);
                }
            }
        }

        /// <summary>
        /// Shows an error with the retry count when a retry carries one; most other requests are
        /// only logged.
        /// </summary>
        private void SetStatus(KeyEntryData keyEntryData)
        {
            Common.Log.AddHeader2("SetStatus");

            if (keyEntryData == null)
            {
                return;
            }

            if (keyEntryData.IsRetry)
            {
                // Terminate the retry loop.
                Common.Log.AddText("Enrollment terminated", true, "SetStatus");
                if (keyEntryData.RetriesRemaining != null)
                {
                    // The nullable count is cast and formatted with invariant culture; for
                    // example, 5 becomes "5" in the {n} placeholder.
                    var retriesRemainingString = ((int)keyEntryData.RetriesRemaining).ToString(
                        "D",
                        CultureInfo.InvariantCulture);
                    SetErrorText(EmbeddedResources.FidoResource.EnrollmentFailed.Replace("{n}", retriesRemainingString));
                    return;
                }
            }

            Common.Log.AddText($"Got keyEntryData request: {keyEntryData?.Request}", true, "SetStatus");
            switch (keyEntryData?.Request)
            {
                case KeyEntryRequest.SetFido2Pin:
                case KeyEntryRequest.VerifyFido2Pin:
                    {
                        Common.Log.AddText("SetFido2Pin / VerifyFido2Pin", true, "SetStatus");
                        break;
                    }

                case KeyEntryRequest.TouchRequest:
                    {
                        Common.Log.AddText("Got touch", true, "SetStatus");
                        break;
                    }

                case KeyEntryRequest.ChangeFido2Pin:
                    {
                        // A change-PIN request raises NotImplementedException from here.
                        throw new NotImplementedException("Change pin not supported");
                    }

                default:
                    {
                        break;
                    }
            }
        }

        /// <summary>
        /// The new-PIN and confirm boxes must be equal by ordinal comparison before the length
        /// check runs, so a short mismatched pair reports the mismatch first.
        /// </summary>
        private bool SetNewPin()
        {
            Common.Log.AddHeader2("SetNewPin");

            if (!NewPinPasswordBox.SecurePassword.EqualsOrdinal(ConfirmPinPasswordBox.SecurePassword))
            {
                SetErrorText(EmbeddedResources.FidoResource.PinValidateNoMatch);
                return false;
            }

            if (NewPinPasswordBox.SecurePassword.Length < MinPinLength)
            {
                SetErrorText(EmbeddedResources.FidoResource.PinValidateMinimumLength);
                return false;
            }

            try
            {
                using (var fido2Session = new Fido2Session(_fidoDevice))
                {
                    fido2Session.KeyCollector += PinFunctionsDelegate;
                    // SetPin asks PinFunctionsDelegate for SetFido2Pin, which reads the new-PIN
                    // box.
                    fido2Session.SetPin();
                }
            }
            catch (Exception e)
            {
                Common.Log.AddText($"Exception occurred setting pin. {e}", true, "SetNewPin");
                SetErrorText(EmbeddedResources.FidoResource.PinValidateInternalError);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Only the enter-PIN box's length is checked locally; correctness is decided by the key
        /// through VerifyPin and the VerifyFido2Pin request.
        /// </summary>
        private bool ValidatePin()
        {
            Common.Log.AddHeader2("ValidatePin");

            if (EnterPinPasswordBox.SecurePassword.Length < MinPinLength)
            {
                SetErrorText(EmbeddedResources.FidoResource.PinValidateMinimumLength);
                return false;
            }

            try
            {
                using (var fido2Session = new Fido2Session(_fidoDevice))
                {
                    fido2Session.KeyCollector += PinFunctionsDelegate;
                    fido2Session.VerifyPin();
                }
            }
            catch (Exception e)
            {
                Common.Log.AddText($"Exception occurred verifying pin. {e}", true, "ValidatePin");
                SetErrorText(EmbeddedResources.FidoResource.PinValidateInternalError);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Runs on a Task.Run worker; the session blocks while the user touches the sensor, and the
        /// enrolment delegate reports each sample through the Dispatcher-safe setters.
        /// </summary>
        private void StartEnrolFingerprint()
        {
            Common.Log.AddHeader2("StartEnrolFingerprint");

            bool createResult = false;
            using (var fido2Session = new Fido2Session(_fidoDevice))
            {
                try
                {
                    fido2Session.KeyCollector += Fido2FingerprintEnrollmentDelegate;

                    // The enrolment is requested with an empty friendly name, so listings show it
                    // through the numbered template-name fallback in NextButton_Click.
                    var templateIdInfo = fido2Session.EnrollFingerprint(string.Empty, 0);            
                    
                    if (templateIdInfo != null)
                    {
                        // Success means the key returned a non-empty template id.
                        createResult = templateIdInfo.TemplateId.Length > 0;
                    }
                }
                catch (Fido2Exception e)
                {
                    Common.Log.AddText($"Fido exception raised. {e}", true, "StartEnrolFingerprint");
                    SetErrorText(EmbeddedResources.FidoResource.FingerprintNotAdded + " " + e.Message);
                    return;
                }
                catch (Exception e)
                {
                    Common.Log.AddText($"Exception raised. {e}", true, "StartEnrolFingerprint");
                    SetErrorText(EmbeddedResources.FidoResource.FingerprintErrorOccurred + " " + e.Message);
                    return;
                }
            }
            Common.Log.AddText($"Finished enrolling fingerprint with success: {createResult}.", true, "StartEnrolFingerprint");

            // On success the GIF's target moves to its last frame and playback resumes if it has
            // not completed, so the animation finishes.
            if (createResult)
            {
                Common.Log.AddText($"Finished enrolling fingerprint", true, "StartEnrolFingerprint");
                SetInstructionText(EmbeddedResources.FidoResource.FingerprintSuccess);
                this.Dispatcher.Invoke(() =>
                {
                    var animationController = WpfAnimatedGif.ImageBehavior.GetAnimationController(AnimatedGif);
                    _animationTargetFrame = animationController.FrameCount;
                    if (!animationController.IsComplete)
                    {
                        animationController.Play();
                    }
                });
            }

            // Reached whenever no exception was thrown, whether or not a template id came back;
            // modify mode can finish, while add mode re-enables Next to go on to credential
            // creation.
            if (_isModify)
            {
                this.ShowFinish = true;
            }
            else
            {
                this.NextButtonVisible = true;
                this.NextButtonEnabled = true;
            }
        }

        /// <summary>
        /// Runs on a worker task. It fetches options for the account from the named-pipe service,
        /// makes a discoverable credential on the key, checks its attestation against the client
        /// data hash, and has the service store it; any failure ends in SetErrorText with the
        /// exception message.
        /// </summary>
        private (bool success, MakeCredentialData makeCredentialData) MakeCredential()
        {
            try
            {
                using (var proxy = Fenrirex.WDA.Common.GetFido2NamedPipeClient())
                {
                    var options = proxy.Proxy.GetCredentialOptions(_accountName);

                    // The service sends the client data hash as Base64; the same bytes are given
                    // to the key and later to VerifyAttestation.
                    byte[] cdh = Convert.FromBase64String(options.ClientDataHash);

                    var rp = new RelyingParty(options.FidoCredentialRp.Id)
                    {
                        Name = options.FidoCredentialRp.Name
                    };

                    var user = new UserEntity(options.FidoCredentialUser.Id)
                    {
                        Name = options.FidoCredentialUser.Name,
                        DisplayName = options.FidoCredentialUser.DisplayName
                    };
                    byte[] publicKeyCose = null;

                    using (var session = new Fido2Session(_fidoDevice))
                    {
                        // Assigned with = rather than +=, so this delegate is the only collector
                        // on this session.
                        session.KeyCollector = PinFunctionsDelegate;
                        var makeCredentialParams = new MakeCredentialParameters(rp, user)
                        {
                            ClientDataHash = cdh
                        };
                        // Each excluded credential id arrives as Base64; the key refuses to create
                        // a new credential if it already holds one of them.
                        foreach (var id in options.ExcludedCredentials)
                        {
                            makeCredentialParams.ExcludeCredential(
                                new CredentialId()
                                {
                                    Id = Convert.FromBase64String(id)
                                });
                        }

                        // rk=true asks for a resident, discoverable credential stored on the key.
                        makeCredentialParams.AddOption(AuthenticatorOptions.rk, true);

                        // hmac-secret is requested only when the key lists that extension in its
                        // AuthenticatorInfo.
                        if (session.AuthenticatorInfo.Extensions.Contains("hmac-secret"))
                        {
                            makeCredentialParams.AddHmacSecretExtension(session.AuthenticatorInfo);
                        }

                        CredProtectPolicy credProtectPolicy = CredProtectPolicy.None;
                        if (credProtectPolicy != CredProtectPolicy.None)
                        {
                            makeCredentialParams.AddCredProtectExtension(
                                credProtectPolicy,
                                session.AuthenticatorInfo);
                        }

                        var makeCredentialData = session.MakeCredential(makeCredentialParams);

                        // A failed attestation check is turned into an exception, which the catch
                        // below shows as the credential-not-valid text.
                        bool success = makeCredentialData.VerifyAttestation(cdh);

                        if (!success)
                        {
                            throw new ApplicationException(EmbeddedResources.FidoResource.CredentialNotValid);
                        }

                        SetInstructionText(EmbeddedResources.FidoResource.AddCredentialToAccount);

                        var idBytes = makeCredentialData.AuthenticatorData.CredentialId.Id.ToArray();
                        // Guid.Empty stands for a key that returned no AAGUID; otherwise the bytes
                        // are converted by MetaData.BytesToGuid.
                        var aaguidGuid = makeCredentialData.AuthenticatorData.Aaguid.HasValue ? Fenrirex.MetaData.BytesToGuid(makeCredentialData.AuthenticatorData.Aaguid.Value.ToArray()) : Guid.Empty;
                        publicKeyCose = makeCredentialData.AuthenticatorData.CredentialPublicKey.Encode();

                        // The service receives the credential id, AAGUID, COSE-encoded public key
                        // and signature counter; a false reply becomes the not-saved error.
                        if (!proxy.Proxy.AddCredential(
                                _accountName,
                                idBytes,
                                aaguidGuid,
                                publicKeyCose,
                                makeCredentialData.AuthenticatorData.SignatureCounter))
                        {
                            throw new ApplicationException(EmbeddedResources.FidoResource.CredentialNotSaved);
                        }

                        // Success switches the dialog to its finish state; this is the only place
                        // the add flow sets ShowFinish.
                        ShowStep2 = false;
                        ShowFinish = true;
                        ShowProgress = false;
                        SetInstructionText(EmbeddedResources.FidoResource.AddCredentialSuccess);
                        return (success: success, makeCredentialData: makeCredentialData);
                    }
                }
            }
            catch (Exception e)
            {
                Common.Log.AddText($"An error occurred creating a credential. {e}", true, "MakeCredential");

                SetErrorText(e.Message);
                return (success: false, makeCredentialData: null);
            }
        }

        /// <summary>
        /// Pushes a TextBox binding to its source when Enter is pressed, instead of waiting for
        /// focus loss; a box without a Text binding is ignored.
        /// </summary>
        private void TextBox_KeyEnterUpdate(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter)
            {
                var binding = BindingOperations.GetBindingExpression((TextBox)sender, TextBox.TextProperty);
                binding?.UpdateSource();
            }
        }

        /// <summary>
        /// Setting DialogResult on a window opened with ShowDialog closes it and returns true to
        /// the caller.
        /// </summary>
        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2("CloseButton_Click");
            Common.Log.AddText("Setting Dialog Result to true", true, "CloseButton_Click");
            DialogResult = true;
        }

        /// <summary>
        /// Two-phase handler. Step one handles the PIN and checks biometrics; step two starts
        /// credential creation. Both phases can run in one click when step one neither starts an
        /// enrolment nor lists fingerprints.
        /// </summary>
        private void NextButton_Click(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2("NextButton_Click");
            if (ShowStep1)
            {
                ShowProgress = true;

                // ShowNewPin was set from the key's clientPin option in LoadValues, so it picks
                // between setting and verifying the PIN.
                if (ShowNewPin)
                {
                    // We are setting a new pin
                    if (!SetNewPin())
                    {
                        // Errors are shown in SetNewPin
                        return;
                    }
                }
                else
                {
                    // validate the pin
                    if (!ValidatePin())
                    {
                        // Errors are shown in ValidatePin
                        return;
                    }
                }

                // Biometric queries need PIN authorisation, so this session also uses
                // PinFunctionsDelegate to supply the PIN already entered.
                using (var fido2Session = new Fido2Session(_fidoDevice))
                {
                    fido2Session.KeyCollector += PinFunctionsDelegate;

                    BioModality bioModality = fido2Session.GetBioModality();
                    if (bioModality == BioModality.Fingerprint)
                    {
                        _hasFingerprintBioModality = true;
                        _enrollments = fido2Session.EnumerateBioEnrollments();

                        // A null enrollment list counts as zero enrollments.
                        _hasBioEnrollments = (_enrollments?.Count ?? 0) > 0;
                    }

                    ShowProgress = false;
                    ShowStep1 = false;
                    ShowStep2 = true;
                    SetInstructionText("");

                    // A fingerprint key with no enrollments starts enrolment at once; in modify
                    // mode, existing enrollments are listed. In any other case execution falls out
                    // of this block with ShowStep2 now true, so the step-two code below creates
                    // the credential in the same click.
                    if (_hasFingerprintBioModality)
                    {
                        if (!_hasBioEnrollments)
                        {
                            ShowFingerprint = true;
                            ShowFingerprints = false;
                            NextButtonEnabled = false;
                            Common.Log.AddText("Starting fingerprint enrollment in new thread", true, "NextButton_Click");
                            // Enrolment runs off the UI thread because the session blocks while
                            // waiting for finger touches; Next stays disabled until
                            // StartEnrolFingerprint finishes.
                            System.Threading.Tasks.Task.Run(() =>
                            {
                                StartEnrolFingerprint();
                            });
                            return;
                        }
                        else if (_isModify)
                        {
                            ShowFingerprint = false;
                            ShowFingerprints = true;
                            AddFingerprintButtonVisible = true;
                            if (Fingerprints == null)
                            {
                                Fingerprints = new ObservableCollection<FingerprintModel>();
                            }

                            // The list is cleared before refilling so a repeat visit does not
                            // duplicate entries.
                            Fingerprints.Clear();

                            foreach (var enrollment in _enrollments)
                            {
                                var detail = new FingerprintModel()
                                {
                                    Name = string.IsNullOrEmpty(enrollment.FriendlyName) ? EmbeddedResources.FidoResource.FingerprintTemplateName.Replace("{n}", (Fingerprints.Count + 1).ToString()) : enrollment.FriendlyName,
                                    Detail = @"",
                                    ImageSource = @"setting-fingerprint.png",
                                    Path = Convert.ToBase64String(enrollment.TemplateId.ToArray()),
                                    ShowAction = true,
                                    ActionContent = EmbeddedResources.FidoResource.ButtonRemoveFingerprint,
                                    ShowAlternateAction = false
                                };
                                Fingerprints.Add(detail);
                            }

                            SetInstructionText(EmbeddedResources.FidoResource.FingerprintsFound);
                            return;
                        }
                    }
                }
            }

            // Hides Next and the add-fingerprint button so credential creation cannot be started
            // twice while MakeCredential runs on a worker.
            if (ShowStep2)
            {
                SetInstructionText(EmbeddedResources.FidoResource.RegisterKeyInstruction);
                ShowProgress = true;
                AddFingerprintButtonVisible = false;
                NextButtonVisible = false;
                ShowStep2 = false;
                // MakeCredential reports success or failure only through the dialog texts and
                // flags it sets.
                System.Threading.Tasks.Task.Run(() =>
                {
                    return MakeCredential();
                });
            }
        }

        /// <summary>
        /// Starts another enrolment on a worker and hides Next; StartEnrolFingerprint later shows
        /// Finish or Next again.
        /// </summary>
        private void AddFingerprintButton_Click(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2("AddFingerprintButton_Click");
            ShowFingerprint = true;
            AddFingerprintButtonVisible = false;
            NextButtonVisible = false;
            Common.Log.AddText("Starting fingerprint enrollment in new thread from AddFingerprintButton_Click", true, "AddFingerprintButton_Click");
            System.Threading.Tasks.Task.Run(() => StartEnrolFingerprint());
        }

        /// <summary>
        /// Each time the animation loads, a frame handler is attached that pauses playback once it
        /// reaches _animationTargetFrame; EnrollFingerprint and StartEnrolFingerprint move that
        /// target and call Play.
        /// </summary>
        private void AnimatedGif_AnimationLoaded(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2("AnimatedGif_AnimationLoaded");
            var animationController = WpfAnimatedGif.ImageBehavior.GetAnimationController(AnimatedGif);
            animationController.CurrentFrameChanged += (object sender2, EventArgs e2) =>
            {
                // Frame 0 is skipped because a target of 0 would otherwise pause playback right at
                // the start or after a wrap.
                if (animationController.CurrentFrame == 0)
                {
                    return;
                }
                if (animationController.CurrentFrame >= _animationTargetFrame)
                {
                    animationController.Pause();
                }
            };
        }

        /// <summary>
        /// Next is enabled only for a non-empty new PIN whose confirm box has the same length;
        /// equal content and the minimum length are checked later in SetNewPin.
        /// </summary>
        private void PasswordBox_PasswordChanged(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2("PasswordBox_PasswordChanged");
            int lengthNew = NewPinPasswordBox.SecurePassword.Length;
            int lengthConfirm = ConfirmPinPasswordBox.SecurePassword.Length;

            NextButtonEnabled = lengthNew > 0 && lengthNew == lengthConfirm;
        }

        /// <summary>
        /// Any non-empty PIN enables Next; the minimum length is enforced in ValidatePin.
        /// </summary>
        private void EnterPinPasswordBox_PasswordChanged(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2("EnterPinPasswordBox_PasswordChanged");
            NextButtonEnabled = EnterPinPasswordBox.SecurePassword.Length > 0;
        }

        /// <summary>
        /// The clicked element must be a SettingsButton whose DataContext is a FingerprintModel;
        /// its decoded Path identifies the template to remove.
        /// </summary>
        private void FingerprintButton_ActionButtonClick(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2("FingerprintButton_ActionButtonClick");
            var data = (FingerprintModel)(((FrameworkElement)(SettingsButton)e.OriginalSource).DataContext);
            var path = Convert.FromBase64String(data.Path);
            try
            {
                using (var fido2Session = new Fido2Session(_fidoDevice))
                {
                    fido2Session.KeyCollector += PinFunctionsDelegate;

                    // The list entry is removed only when the key confirms the removal; a false
                    // result leaves the list unchanged and shows no error.
                    if (fido2Session.TryRemoveBioTemplate(path))
                    {
                        Fingerprints.Remove(data);
                        Common.Refresh(Fingerprints);
                    }
                }
            }
            catch (Exception exception)
            {
                // Any exception, including a failed PIN authorisation through
                // PinFunctionsDelegate, is logged and shown as the removal error, leaving the
                // entry in the list.
                Common.Log.AddText($"Exception occurred removing the fingerprint enrollment. {exception}", true, "FingerprintButton_ActionButtonClick");
                SetErrorText(EmbeddedResources.FidoResource.FingerprintRemoveTemplateError);
            }
        }
    }
}
