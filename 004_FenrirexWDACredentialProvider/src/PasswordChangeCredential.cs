using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Fenrirex.WDA.CredentialProvider.EmbeddedResources;
using Fenrirex.WDA.CredentialProvider.Forms;
using Fenrirex.WDA.CredentialProvider.Interop;
using Fenrirex.WDA.CredentialProvider.Views;
using System.Windows;
using System.Windows.Interop;
using System.Threading;
using System.Threading.Tasks;

namespace Fenrirex.WDA.CredentialProvider {
    /// <summary>
    /// Represents a credential model used during the password change process.
    /// Handles user interactions related to password changes, interfaces with the Windows Credential Provider system.
    /// </summary>
    public class PasswordChangeCredential : CredentialProviderCredential, IConnectableCredentialProviderCredential {
        private string _sid;
        private List<string> _validationErrors;
        private string _error;
        private string _fullUsername;
        private Dictionary<string, string> _policy;
        private string _passwordResetCode;

        /// <summary>
        /// Initializes an instance of PasswordChangeCredential class.
        /// </summary>
        /// <param name="view">The credential view associated with this credential.</param>
        /// <param name="sid">Securitiy Identifier of the user.</param>
        /// <param name="fullUsername">Full name of the user.</param>
        /// <param name="displayGroups">List of display groups the credential belongs to.</param>
        /// <param name="passwordResetCode">Code used during password reset operation.</param>
        public PasswordChangeCredential(CredentialView view, string sid, string fullUsername, List<string> displayGroups, string passwordResetCode) : base(view, sid, displayGroups) {
            _sid = sid;
            _fullUsername = fullUsername;
            _passwordResetCode = passwordResetCode;
        }


        /// <summary>
        /// Overridden method to handle a link clicked event on the credential view.
        /// </summary>
        /// <param name="dwFieldID">Identifier of the clicked field.</param>
        /// <returns>Indicates success status code of the operation.</returns>
        public override int CommandLinkClicked(uint dwFieldID) {
            Common.Log.AddHeader1("CommandLinkClicked");
            Common.Log.AddText($"Command Link clicked for dwFieldID: {dwFieldID}", true, "CommandLinkClicked");

            // Only the change-device link opens the dialog. Every field ID still reaches the base
            // handler.
            if (View.GetFieldIndex("cmdChangeDevice") == dwFieldID) {
                try {
                    Common.Log.AddText("Getting parent handle", true, "CommandLinkClicked");
                    // Get the window handle of the parent which is the credential window
                    IntPtr hWnd = GetWindowHandle();

                    Common.Log.AddText("Showing form owned by parent", true, "CommandLinkClicked");
                    try {
                        // Create a dialog using the parent window handle
                        FenrirexProvider provider = (FenrirexProvider)View.Provider;
                        MainDialog dialog = new MainDialog(_fullUsername, provider.NamedPipe);
                        WindowInteropHelper windowInteropHelper = new WindowInteropHelper(dialog);
                        // Setting the credential window as owner keeps the WPF dialog above the
                        // logon UI.
                        windowInteropHelper.Owner = hWnd;

                        // Disable the window and show the dialog
                        PInvoke.EnableWindow(hWnd, false);
                        // The parent is disabled just before this call, making the dialog modal to
                        // it. The finally block re-enables the parent even if the dialog throws.
                        dialog.ShowDialog();
                    } finally {
                        // Enable the parent window after dialog closes
                        PInvoke.EnableWindow(hWnd, true);
                    }
                } catch (Exception ex) {
                    Common.Log.AddText($"Exception getting window: {ex}", true, "CommandLinkClicked");
                }
            }

            return base.CommandLinkClicked(dwFieldID);
        }


        /// <summary>
        /// Overridden method to return serialized credential values.
        /// </summary>
        /// <param name="pcpgsr">An output parameter that indicates if credentials were returned successfully.</param>
        /// <param name="pcpcs">An output parameter that contains the credential serialization details.</param>
        /// <param name="ppszOptionalStatusText">An output parameter that contains any optional status text.</param>
        /// <param name="pcpsiOptionalStatusIcon">An output parameter that contains any optional status icon.</param>
        /// <returns>Returns 0 if successful.</returns>
        public override int GetSerialization(out _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE pcpgsr, out _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcs, out string ppszOptionalStatusText, out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon) {
            Common.Log.AddHeader1("GetSerialization");

            try {
                // Without fields Connect cannot have read any input, so the E_NOTIMPL path below
                // is taken.
                if (HasFields()) {
                    // Get the field values. The service window should have all required processing preformed on the fields.
                    Dictionary<int, string> fieldValues = GetFieldValues();
                    Common.Log.AddText($"Got {fieldValues.Count} field values.", true, "GetSerialization");

                    // Check for a generic error or validation errors
                    bool isError = !string.IsNullOrEmpty(_error);
                    // The list is only created by Connect, so this assumes Connect has already run
                    // for this attempt. If it has not, the exception falls to the catch below and
                    // the user sees the generic error.
                    bool isValidationError = _validationErrors.Count > 0;

                    // Obtain the credential provider instance
                    FenrirexProvider provider = (FenrirexProvider)View.Provider;

                    // Errors are checked before any mode branch. A failed attempt therefore never
                    // resets the provider mode, and NOT_FINISHED keeps this tile on screen so the
                    // user can correct the fields and try again.
                    if (isError || isValidationError) {
                        // Handling errors
                        Common.Log.AddText($"Validation error count {_validationErrors.Count}", true, "GetSerialization");
                        Common.Log.AddText($"Preparing to show error. isError: {isError}, isValidationError: {isValidationError}", true, "GetSerialization");

                        // Indicate that no credentials can be returned
                        pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED;

                        // Serialization not required, no credential was found
                        pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION { ulAuthenticationPackage = 1234 };

                        StringBuilder sb = new StringBuilder();

                        // Only one kind of message is shown. A generic error hides any validation
                        // messages gathered in the same attempt.
                        if (isError) {
                            // Append the generic error to the status message
                            sb.AppendLine(_error);
                        } else {
                            // Append the validation errors to the status message
                            sb.AppendLine($"{Resource.PasswordNotValid}:");
                            sb.AppendLine();
                            // Each policy failure becomes a bulleted line under the heading, for
                            // example "- " followed by a minimum-length message with its number
                            // filled in.
                            _validationErrors.ForEach(error => sb.AppendLine($"- {error}"));
                        }

                        ppszOptionalStatusText = sb.ToString();

                        // Show an error icon
                        pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_ERROR;
                    } else if (provider.Mode == ProviderMode.PasswordResetLogon || provider.Mode == ProviderMode.PasswordResetLogonOther) {
                        // A forced password change at logon ends here. The tile is switched back
                        // to the normal password view rather than logging on with the new
                        // password.
                        Common.Log.AddText("Preparing PasswordResetLogon credential finished.", true, "GetSerialization");

                        // Indicate that no credential is returned and the operation is finished
                        pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_FINISHED;

                        // Set an informational message and icon
                        ppszOptionalStatusText = Resource.PasswordUpdated;

                        // Serialization not required, no credential was found
                        pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION { ulAuthenticationPackage = 1234 };

                        // Show a success icon
                        pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_SUCCESS;

                        // Set default credential privider to the password view so that this provider's view is not displayed after successfully updating the password
                        View.SetDefaultCredential(_sid);

                        // Reset the provider mode to default so that this credential provider doesn't look for logon with reset code credential
                        provider.Mode = ProviderMode.Default;

                        // Notify parent window to call Advise method on credentials. This is required as when Advise is called the first time, the ResetCodeLogon credential does not appear
                        provider.AdviseCredentialsChanged();
                    } else if (provider.Mode == ProviderMode.ResetCodeLogon || provider.Mode == ProviderMode.ResetOidcLogon) {
                        // The reset-code and browser-based reset modes also clear the provider's
                        // stored reset code, so a later pass cannot reuse it.
                        Common.Log.AddText("Preparing ResetCodeLogon / ResetOidcLogon credential finished.", true, "GetSerialization");

                        // Indicate that no credential is returned and the operation is finished
                        pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_FINISHED;

                        // Set an informational message and icon
                        ppszOptionalStatusText = Resource.PasswordReset;

                        // Serialization not required, no credential was found
                        pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION { ulAuthenticationPackage = 1234 };

                        // Show a success icon
                        pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_SUCCESS;

                        // Set default credential privider to the password view so that this provider's view is not displayed after successfully setting the new password
                        View.SetDefaultCredential(_sid);

                        // Reset the provider mode to default so that this credential provider doesn't look for logon with reset code credential
                        provider.Mode = ProviderMode.Default;

                        // Reset the password reset code
                        provider.PasswordResetCode = null;

                        // Notify parent window to call Advise method on credentials. This is required as when Advise is called the first time, the ResetCodeLogon credential does not appear
                        provider.AdviseCredentialsChanged();
                    } else {
                        // This branch covers any other mode, such as a plain password change. It
                        // only reports success and leaves the provider mode and default credential
                        // unchanged.
                        Common.Log.AddText("Preparing no credential finished.", true, "GetSerialization");

                        // Indicate that no credential is returned and the operation is finished
                        pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_FINISHED;

                        // Serialization not required, no credential was found
                        pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION { ulAuthenticationPackage = 1234 };

                        // Set an informational message and icon
                        ppszOptionalStatusText = Resource.PasswordUpdated;

                        // Show a success icon
                        pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_SUCCESS;
                    }

                    // Return S_OK
                    return 0;
                } else {
                    // Without fields there is nothing to report. NOT_FINISHED together with
                    // E_NOTIMPL leaves the tile in place.
                    Common.Log.AddText("Returing CPGSR_NO_CREDENTIAL_NOT_FINISHED + E_NOTIMPL", true, "GetSerialization");

                    // Indicate that no credentials can be returned
                    pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED;

                    // Serialization not required, no credential was found
                    pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION();

                    // Set the text and icon
                    ppszOptionalStatusText = string.Empty;
                    // Every out parameter must be assigned before returning, including on this
                    // path.
                    pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_NONE;

                    // Return E_NOTIMPL
                    return Common.E_NOTIMPL;
                }
            } catch (Exception ex) {
                // Prepare an error result
                pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED;

                // Serialization not required, no credential was found
                pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION { ulAuthenticationPackage = 1234 };

                // Update the status text
                ppszOptionalStatusText = "An unknown error occurred";

                // Show an error icon
                pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_ERROR;

                // The exception is logged after the out values are set, so the user still gets a
                // status message if logging throws.
                Common.Log.AddText($"Exception completing password update: {ex}", true, "GetSerialization");

                // Still return S_OK so that credentials will be correctly displayed
                return 0;
            }
        }


        /// <summary>
        /// Sets the initial deselected credential state. The password change credential is deselected when another credential of this provider is initially selected.
        /// </summary>
        /// <returns>S_OK if successful, an error code otherwise.</returns>
        public override int SetDeselected() {
            Common.Log.AddHeader1("SetDeselected (PasswordChangeCredential)");

            try {
                FenrirexProvider provider = (FenrirexProvider)View.Provider;

                // Only change provider mode if it isn't default.
                if (provider.Mode != ProviderMode.Default) {
                    // This only runs in a non-default mode, so deselecting the tile in the normal
                    // view causes no extra re-advise.
                    Common.Log.AddText($"Setting provider mode back to ProviderMode. Default from {provider.Mode}", true, "SetDeselected");
                    provider.Mode = ProviderMode.Default;

                    // Provider mode has changed so the credentials need to be readvised.
                    Common.Log.AddText("Advising that credentials have changed.", true, "SetDeselected");
                    // A mode change alters which credentials the provider enumerates. The host
                    // must be told to enumerate them again.
                    provider.AdviseCredentialsChanged();
                }
            } catch (Exception ex) {
                Common.Log.AddText($"An exception occured during credential deselection. {ex}", true, "SetDeselected");
            }

            // Return S_OK
            return 0;
        }


        /// <summary>
        /// Connect is called when it is appropriate for the credential to serialize itself.
        /// This implementation validates the new password and, if valid, updates the user's password through the service using the old password or the reset code.
        /// </summary>
        /// <param name="pqcws">An out parameter to query for whether to continue or cancel waiting for the task.</param>
        /// <returns>Returns HRESULT.S_OK in all cases. If an error occurs during the connection process, the error is set locally.</returns>
        public int Connect(IQueryContinueWithStatus pqcws) {
            Common.Log.AddHeader1("Connect");

            try {
                // Ensure credentials were loaded
                if (HasFields() == false) {
                    Common.Log.AddText("No fields found. Returning HRESULT.S_OK", true, "Connect");
                    return Common.S_OK;
                }

                // Initialize the error lists
                _validationErrors = new List<string>();
                // Both error holders are reset on every attempt, so GetSerialization only reports
                // the outcome of this Connect.
                _error = null;

                PasswordChangeView view = (PasswordChangeView)View;

                // Get the values from the fields
                Dictionary<int, string> values = GetFieldValues();
                // When a field index is missing from the dictionary, TryGetValue leaves the
                // variable null rather than throwing.
                values.TryGetValue(view.GetFieldIndex("txtUsername"), out string username);
                values.TryGetValue(view.GetFieldIndex("txtOldPassword"), out string oldPassword);
                values.TryGetValue(view.GetFieldIndex("txtResetCode"), out string resetCode);
                values.TryGetValue(view.GetFieldIndex("txtNewPassword"), out string newPassword);
                values.TryGetValue(view.GetFieldIndex("txtConfirmPassword"), out string confirmPassword);
                FenrirexProvider provider = (FenrirexProvider)View.Provider;

                // In the forced-reset modes the username and old password are read straight from
                // the view, replacing whatever the dictionary held.
                if (provider.Mode == ProviderMode.PasswordResetLogon || provider.Mode == ProviderMode.PasswordResetLogonOther) {
                    // Get the fields directly since the values from the regular GetFieldValues are not populated correctly during forced password reset logon.
                    Common.Log.AddText("Provider mode is PasswordResetLogon. Manually getting values.", true, "Connect");
                    username = view.GetStringValue(view.GetFieldIndex("txtUsername"));
                    oldPassword = view.GetStringValue(view.GetFieldIndex("txtOldPassword"));
                    Common.Log.AddText($"Got username {username} and oldPassword '{Logfile.FormatPassword(oldPassword, "Windows Desktop Agent")}'", true, "Connect");
                }

                // Check that the new and confirm passwords match
                if (newPassword != confirmPassword) {
                    // A mismatch stops here, before any service call. Returning 0, which is S_OK,
                    // lets GetSerialization display the message. Two null values compare as equal,
                    // so they pass this check.
                    _validationErrors.Add(Resource.PasswordsDontMatch);
                    return 0;
                }

                // In the browser-based reset mode, the code captured when this credential was
                // created replaces anything typed into the reset code field.
                if (provider.Mode == ProviderMode.ResetOidcLogon) {
                    Common.Log.AddText("Setting resetCode to code returned from the oidc connect browser session.", true, "Connect");
                    resetCode = _passwordResetCode;
                }

                // Prepare and run tasks to check statusParam
                ConnectAsync(pqcws: pqcws, username: username, oldPassword: oldPassword, resetCode: resetCode, newPassword: newPassword).GetAwaiter().GetResult();
            } catch (Exception ex) {
                // Any failure while reading fields or waiting on the update becomes the generic
                // error. Connect still returns S_OK.
                Common.Log.AddText($"Exception during password connect: {ex}", true, "Connect");

                // Set a generic error
                _error = Resource.UnexpectedError;
            }

            return Common.S_OK;
        }


        /// <summary>
        /// Attempts connection to update a user's password using an asynchronous approach.
        /// This method validates the new password against the server policy and then updates the user's password through the service.
        /// </summary>
        /// <param name="pqcws">An out parameter to query for whether to continue or cancel waiting for the task.</param>
        /// <param name="username">The username for which to connect.</param>
        /// <param name="oldPassword">The old password to verify before connecting.</param>
        /// <param name="resetCode">The reset code for reset password connections.</param>
        /// <param name="newPassword">The new password that the user wants to set.</param>
        /// <returns>Returns S_OK in all cases. If an error occurs during the connection process, the error is set locally.</returns>
        private async Task<int> ConnectAsync(IQueryContinueWithStatus pqcws, string username, string oldPassword, string resetCode, string newPassword) {
            Common.Log.AddHeader1("ConnectAsync");

            // Get a list of tasks used to report progress and return credentials asynchronously
            List<Task> tasks = new List<Task>();
            // Cancelling this token at the end stops any progress delays that have not yet fired.
            CancellationTokenSource tokenSource = new CancellationTokenSource();
            int step = 1;

            // An empty username falls back to the full username supplied with the SID, as in the
            // case where the username field was left blank.
            if (string.IsNullOrEmpty(username)) {
                Common.Log.AddText("Detected that username was not entered. Setting username to " + _fullUsername + " from SID.", true, "ConnectAsync");
                username = _fullUsername;
            }

            // Setup a task to verify password and perform the update
            Task<int> workTask = Task.Run(() => {
                // Validation runs on the thread pool so this loop can keep refreshing the status
                // and polling QueryContinue while the service call is in progress.
                return ValidatePassword(username, newPassword, tokenSource);
            });

            // Add the work tasks as the first task
            tasks.Add(workTask);

            // Add tasks to report progress every 500ms
            for (int i = 1; i < 5; i++) {
                // The delays fire at 500, 1000, 1500 and 2000 ms. Each one wakes the loop to
                // refresh the status and check for cancellation. After 2 s only the work task is
                // left, so the loop waits on it alone.
                tasks.Add(Task.Delay(500 * i, tokenSource.Token));
            }

            // Loop until all tasks have finished or have been cancelled
            while (tasks.Count > 0) {
                // Update the status immediately
                pqcws.SetStatusMessage(Resource.ValidatingPassword + " ...");

                // Wait for the first task to finish
                Task task = await Task.WhenAny(tasks.ToArray());

                // Check whether any cancellation or abort signals have been sent
                int result = pqcws.QueryContinue();
                Common.Log.AddText($"Got status: {result}", true, "ConnectAsync");

                // A cancel or abort leaves the loop right away. The validation task is not
                // awaited, and no update is attempted.
                if (result != Common.S_OK) {
                    // Cancel or abort the process
                    Common.Log.AddText("Cancelling from status ....", true, "ConnectAsync");
                    _error = Resource.PasswordNotUpdated + ".";
                    break;
                }

                // The password is changed only after validation reports zero problems, and the
                // change runs on this thread, not the pool thread.
                if (task == workTask) {
                    // Check if there was an error validating the password
                    int errorCount = workTask.Result;
                    Common.Log.AddText($"Validated password with {errorCount} issues.", true, "ConnectAsync");

                    // A non-zero count means the messages are already in _validationErrors or
                    // _error for GetSerialization to display.
                    if (errorCount != 0) {
                        break;
                    }

                    // Update the status message
                    pqcws.SetStatusMessage(Resource.UpdatingPassword + " ....");

                    // Validation passed, update the user's password
                    if (!UpdateWindowsPassword(username, oldPassword, resetCode, newPassword)) {
                        Common.Log.AddText("Adding password update error.", true, "ConnectAsync");
                        // This message replaces anything UpdateWindowsPassword stored in _error,
                        // including its unexpected-error text.
                        _error = Resource.PasswordNotUpdated + ". " + Resource.PasswordCheckExisting + ".";
                        break;
                    }

                    Common.Log.AddText("Finished updating password with no errors.", true, "ConnectAsync");
                    break;
                } else {
                    // Remove the task from the list of tasks
                    tasks.Remove(task);
                    // Removing a finished delay ensures WhenAny does not return the same completed
                    // task again.
                    step++;
                }
            }

            // Always cancel the token
            tokenSource.Cancel();
            // The result always comes back through the fields, never through the return value.
            return Common.S_OK;
        }


        /// <summary>
        /// Disconnect is called when this credential has been selected and was previously connected by a call to Connect.
        /// </summary>
        /// <returns>Returns 0 if successful, an error code if not.</returns>
        public int Disconnect() {
            Common.Log.AddHeader1("Disconnect");

            // Return S_OK
            return Common.S_OK;
        }


        /// <summary>
        /// Unadvises the credential provider from receiving events.
        /// </summary>
        /// <returns>Returns S_OK if successful, an error code otherwise.</returns>
        public override int UnAdvise() {
            Common.Log.AddHeader1("UnAdvise (PasswordChangeCredential)");
            FenrirexProvider provider = (FenrirexProvider)View.Provider;

            if (provider.Mode == ProviderMode.PasswordResetLogon || provider.Mode == ProviderMode.PasswordResetLogonOther) {
                // Reset the provider mode so that the default provider view will be displayed
                Common.Log.AddText("Resetting provider mode to default.", true, "UnAdvise");
                // Leaving the forced-reset view drops the other username and old password held by
                // the provider, so they are not carried into the default view.
                provider.Mode = ProviderMode.Default;
                provider.OtherUsername = null;
                provider.OldPassword = null;
            }

            return base.UnAdvise();
        }


        /// <summary>
        /// Validates a new password against the server defined password policy.
        /// </summary>
        /// <param name="username">Username to check password against.</param>
        /// <param name="password">Password to validate.</param>
        /// <param name="tokenSource">To check for task cancellation.</param>
        /// <returns>Result of validation.</returns>
        private int ValidatePassword(string username, string password, CancellationTokenSource tokenSource) {
            Common.Log.AddHeader1("ValidatePassword");
            FenrirexProvider provider = (FenrirexProvider)View.Provider;

            // Policy only required if PSM usage.
            if (!provider.UsageFlags.HasFlag(UsageFlags.Psm)) {
                Common.Log.AddText("PSM usage not found. Returning no errors.", true, "ValidatePassword");
                return 0;
            }

            // The policy is fetched once and reused for every later attempt with this credential
            // instance.
            if (_policy == null) {
                // Get the policy
                Common.Log.AddText("Policy not found. Getting policy.", true, "ValidatePassword");
                _policy = provider.NamedPipe.GetPasswordPolicy();

                // A null policy is not cached, so the next attempt asks the service again.
                if (_policy == null) {
                    Common.Log.AddText("Null policy so assume server is offline. Returning 1.", true, "ValidatePassword");
                    _error = Resource.PasswordServerUnavailable;
                    return 1;
                }

                Common.Log.AddText($"Got policy with: {_policy.Keys.Count()} keys.", true, "ValidatePassword");

                if (Common.Log.Enabled) {
                    foreach (var pair in _policy) {
                        Common.Log.AddText("Got policy result key: " + pair.Key + ", value: " + pair.Value, true, "ValidatePassword");
                    }
                }
            }

            // An empty policy means there are no rules to check, and the service is not asked to
            // validate.
            if (_policy.Keys.Count() == 0) {
                // If password policy has no keys then return no errors
                Common.Log.AddText("No policy keys found. Assuming valid password at this stage. Returning 0.", true, "ValidatePassword");
                return 0;
            }
            // Validate the password
            Common.Log.AddText("Calling ValidatePassword with username: " + username + ", password: " + Logfile.FormatPassword(password, "Windows Desktop Agent"), true, "ValidatePassword");
            Dictionary<string, string> result = provider.NamedPipe.ValidatePassword(username, password);

            Common.Log.AddText($"Got result with: {result.Keys.Count()} keys. Converting to policy compatible collection.", true, "ValidatePassword");
            // The check results are renamed to match the policy keys, so the two can be compared
            // by key below.
            Dictionary<string, string> convertedResult = Fenrirex.WDA.Common.ConvertCheckResults(result);

            // Check the results
            int invalidCount = 0;

            foreach (var pair in convertedResult) {
                // Log the result
                Common.Log.AddText("Got converted check result key: " + pair.Key + ", value: " + pair.Value, true, "ValidatePassword");

                // The comparison ignores case, so "False" and "FALSE" also count as failures. Any
                // other value counts as passed.
                if (pair.Value.ToLower() == "false") {
                    // A failed check with no matching policy entry is not reported and does not
                    // add to the count.
                    if (!_policy.ContainsKey(pair.Key)) {
                        Common.Log.AddText("A false converted check result with key '" + pair.Key + "' did not have a corresponding policy value. Skipping.", true, "ValidatePassword");
                        continue;
                    }
                    Common.Log.AddText("Setting PasswordPolicyResource.ResourceManager IgnoreCase to True", true, "ValidatePassword");
                    // This setting applies to the shared resource manager, so it also affects
                    // other lookups made through it.
                    PasswordPolicyResource.ResourceManager.IgnoreCase = true;
                    string message = PasswordPolicyResource.ResourceManager.GetString(pair.Key);

                    if (message == null) {
                        Common.Log.AddText("A resource message was not found for false converted check result key '" + pair.Key + "'", true, "ValidatePassword");
                        continue;
                    }
                    // Found a message
                    string policyValue = _policy[pair.Key];

                    // For example, with a policy value of "8", "at least {value}" becomes "at
                    // least 8". The offset forms below give 9 and 7.
                    message = message.Replace("{value}", policyValue);

                    // Some messages can have {value+1} and {value-1}
                    int value;

                    // A non-integer policy value leaves the {value+1} and {value-1} placeholders
                    // in the message as they are.
                    if (int.TryParse(policyValue, out value)) {
                        message = message.Replace("{value+1}", (value + 1).ToString());
                        message = message.Replace("{value-1}", (value - 1).ToString());
                    }

                    Common.Log.AddText("Adding message: " + message, true, "ValidatePassword");
                    _validationErrors.Add(message);
                    invalidCount++;
                }
            }

            return invalidCount;
        }


        /// <summary>
        /// Updates a user's password through the service, using either the supplied old password or the reset code.
        /// </summary>
        /// <param name="username">Username of user to change password.</param>
        /// <param name="oldPassword">Old password to attempt auth with before changing password.</param>
        /// <param name="resetCode">Reset code used for change password operation.</param>
        /// <param name="newPassword">New password to set.</param>
        /// <returns>Returns true if the password update succeeded, false if invalid.</returns>
        private bool UpdateWindowsPassword(string username, string oldPassword, string resetCode, string newPassword) {
            Common.Log.AddHeader2("UpdateWindowsPassword");

            try {
                // Authenticate the user
                FenrirexProvider provider = (FenrirexProvider)View.Provider;
                Common.Log.AddText($"Got provider mode: {provider.Mode}", true, "UpdateWindowsPassword");

                // Both reset modes authenticate with the reset code. Every other mode uses the old
                // password.
                if (provider.Mode == ProviderMode.ResetCodeLogon || provider.Mode == ProviderMode.ResetOidcLogon) {
                    Common.Log.AddText($"Updating user password over named pipe using resetCode: {Logfile.FormatPassword(resetCode, "Windows Desktop Agent")}, newPassword: {Logfile.FormatPassword(newPassword, "Windows Desktop Agent")}.", true, "UpdateWindowsPassword");
                    bool opResult = provider.NamedPipe.ResetPassword(username, resetCode, newPassword);
                    Common.Log.AddText($"Named pipe ResetPassword returned: {opResult}", true, "UpdateWindowsPassword");
                    return opResult;
                } else {
                    Common.Log.AddText($"Updating user password over named pipe using oldPassword: {Logfile.FormatPassword(oldPassword, "Windows Desktop Agent")}, newPassword: {Logfile.FormatPassword(newPassword, "Windows Desktop Agent")}.", true, "UpdateWindowsPassword");
                    bool opResult = provider.NamedPipe.UpdatePassword(username, oldPassword, newPassword);
                    Common.Log.AddText($"Named pipe UpdatePassword returned: {opResult}", true, "UpdateWindowsPassword");
                    return opResult;
                }
            } catch (Exception ex) {
                Common.Log.AddText($"Unexpected exception in UpdateWindowsPassword: {ex}", true, "UpdateWindowsPassword");
                // The returned false makes ConnectAsync overwrite this with the
                // password-not-updated message.
                _error = Resource.UnexpectedError;
                return false;
            }
        }
    }
}
