/*
 * Signs a user in with a typed password, optionally changing that password first, and afterwards
 * stores the password encrypted under the security key's symmetric key. In update mode the
 * framework calls Connect before serialization. Connect checks the new password's length and
 * confirmation, then ConnectAsync asks a named-pipe service to change the Windows password while
 * keeping the logon status message current. GetSerialization then either shows the errors gathered
 * in _errors or packs the user name and the chosen password field into a logon serialization.
 * ReportResult runs after the logon attempt: on success it encrypts and saves the password through
 * the pipe, and on failure of a non-update credential it clears the stored password.
 */
using Fenrirex.WDA.CredentialProvider.Interop;
using Fenrirex.WDA.FidoCredentialProvider.Views;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace Fenrirex.WDA.FidoCredentialProvider
{
	public class LogonPasswordCaptureCredential : CredentialProviderCredential, IConnectableCredentialProviderCredential
	{
		/// <summary>
		/// Errors from the last Connect call. This stays null for non-update credentials, since
		/// only Connect assigns it. Any entry makes GetSerialization show the errors instead of
		/// returning a credential.
		/// </summary>
		private List<String> _errors;
		private string _sid;
		private string _fullUsername;
		/// <summary>
		/// When true the credential changes the password: txtNewPassword is the field serialized
		/// and saved, and Connect validates and applies the change.
		/// </summary>
		private bool _update;

		public LogonPasswordCaptureCredential(CredentialView view, string sid, string fullUsername, bool update, string displayGroup) : base(view, sid, displayGroup)
		{
			Common.Log.AddHeader1();
			_sid = sid;
			_fullUsername = fullUsername;
			_update = update;

		}

		//
		// Tidy up, when credential is not selected.
		//
		public override int ReportResult
		(
			int ntsStatus,
			int ntsSubstatus,
			out string ppszOptionalStatusText,
			out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon
		)
		{
			Common.Log.AddHeader1();
			// The base call fills the out parameters first; this method returns them unchanged and
			// only adds side effects.
			base.ReportResult(ntsStatus, ntsSubstatus, out ppszOptionalStatusText, out pcpsiOptionalStatusIcon);


			try
			{
				if (ntsStatus == STATUS_LOGON_FAILURE)
				{
					Common.Log.AddText("Logon failure.");
					// Only for a non-update credential, passing null as the password asks the
					// service to remove the stored password for this account and key credential
					// id.
					if (!_update)
					{
						
						SecurityKeyProvider fidoProvider = (SecurityKeyProvider)View.Provider;
						using (var client = Common.GetFido2NamedPipeClient())
						{
							Common.Log.AddText($"Calling UpdateCredentialPassword with a null password for account: {_fullUsername} and credentialId: {fidoProvider.SymmetricKeyCredentialId}");
							client.Proxy.UpdateCredentialPassword(_fullUsername, fidoProvider.SymmetricKeyCredentialId, null);
							Common.Log.AddText("Password removed.");
						}
					}
				}
				else if (ntsStatus == STATUS_SUCCESS)
				{
					Common.Log.AddText("Logon success.");
					// so we need to save the password to the securekey after login
					SecurityKeyProvider fidoProvider = (SecurityKeyProvider)View.Provider;
					// Without a protected symmetric key nothing is saved, but the success event
					// below is still written.
					if (fidoProvider.ProtectedSymmetricKey != null)
					{
						// serialize the password to the protected secured key location
						Common.Log.AddText("Getting Password to save");
						var fieldValues = GetFieldValues();
						// This picks the same field GetSerialization used, so the saved password
						// is the one Windows just accepted.
						var field = _update ? "txtNewPassword" : "txtPassword";
						var fieldIndex = View.GetFieldIndex(field);
						var password = fieldValues[fieldIndex];
						Common.Log.AddText($"Got Password value {Logfile.FormatPassword(password)}");

						Common.Log.AddText($"Encrypting password for credentialid: {fidoProvider.SymmetricKeyCredentialId}");

						byte[] hmacSecret = null;
						byte[] data = Encoding.UTF8.GetBytes(password);
						try
						{
							// The key is unprotected only for this encryption and is zeroed in the
							// finally block, whether the pipe call succeeds or throws.
							hmacSecret = SecureBytes.Unprotect(fidoProvider.ProtectedSymmetricKey);
							string encryptedPasswordUnprotected = Fenrirex.SymmetricCrypto.EncryptWithKey(data, hmacSecret);
							using (var client = Common.GetFido2NamedPipeClient())
							{
								Common.Log.AddText($"Calling UpdateCredentialPassword for account: {_fullUsername} and credentialId: {fidoProvider.SymmetricKeyCredentialId}");
								client.Proxy.UpdateCredentialPassword(_fullUsername, fidoProvider.SymmetricKeyCredentialId, encryptedPasswordUnprotected);
							}
						}
						finally
						{
							if (hmacSecret != null)
								Array.Clear(hmacSecret, 0, hmacSecret.Length);
						}
						Common.Log.AddText("Password updated.");
					}
					else
					{
						Common.Log.AddText("No protected symmetric key found.");

					}

					EventLog.WriteEntry("Fido Credential Provider", "Successful logon using Fido Credential Provider password credential.", EventLogEntryType.Information, 5075);
				}
			}
			catch (Exception e)
			{
				// Exceptions are logged and written to the event log but swallowed, so
				// ReportResult still returns S_OK.
				Common.Log.AddText($"An exception occurred during capture login: {e}.");
				EventLog.WriteEntry("Fido Credential Provider", "An exception occurred during capture login. " + e.Message, EventLogEntryType.Error, 7089);
			}

			return HRESULT.S_OK;
		}

		//
		// Prepare value for the login or unlock operation.
		//
		public override Int32 GetSerialization
		(
			out _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE pcpgsr,
			out _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcs,
			out String ppszOptionalStatusText,
			out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon
		)
		{
			Common.Log.AddHeader1();
			var view = (PasswordCaptureView)View;
			Common.Log.AddText($"hasFields: {HasFields()}");
			if (HasFields())
			{
				try
				{
					// Errors from Connect stop the logon. CPGSR_NO_CREDENTIAL_NOT_FINISHED returns
					// no credential, and the status text shows the errors with an error icon.
					if (_errors != null && _errors.Count > 0)
					{
						//and this part is the error message printed out
						Common.Log.AddText("isError...");

						StringBuilder builder = new StringBuilder();

						// A single error is shown alone. With several, for example too short and
						// not matching, the text is the PasswordNotUpdated heading followed by
						// each error on its own "- " line.
						if (_errors.Count == 1)
						{
							builder.AppendLine(_errors[0]);
						}
						else
						{
							builder.AppendLine(Resource.PasswordNotUpdated);
							_errors.ForEach(error =>
							{
								builder.AppendLine($"- {error}");
							});
						}

						Common.Log.AddText($"Error message: {builder}");
						pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED;
						pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION()
						{
							ulAuthenticationPackage = 1234
						};

						ppszOptionalStatusText = builder.ToString();
						pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_ERROR;
						Common.Log.AddText("Returning OK");
						return HRESULT.S_OK;
					}

					Common.Log.AddText("Try serialise the credential now");
					var fieldValues = GetFieldValues();
					var password = _update ? "txtNewPassword" : "txtPassword";
					var passwordFieldIndex = View.GetFieldIndex(password);
					var passwordValue = fieldValues[passwordFieldIndex];
					Common.Log.AddText($"Got password {Logfile.FormatPassword(passwordValue)} to serialize...");

					pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_RETURN_CREDENTIAL_FINISHED;
					var provider = View.Provider;
					// The user name is the full form passed to the constructor. The usage scenario
					// and flags come from the provider, so the serialization matches the current
					// logon or unlock.
					pcpcs = SerializationHelper.SerializeCredentials(_fullUsername, passwordValue, provider.GetCurrentUsage(), Common.SecurityKeyProviderComGuid, provider.GetFlags());
					ppszOptionalStatusText = String.Empty;
					pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_SUCCESS;
					Common.Log.AddText("Finished serialising Logon Password Credential...");
					return HRESULT.S_OK;

				}
				catch (Exception e)
				{
					Common.Log.AddText($"Exception message serialising credential: {e}");
				}

			}

			// This is reached when the view has no fields or serialization threw; E_NOTIMPL with
			// an empty serialization returns no credential.
			Common.Log.AddText("Returing CPGSR_NO_CREDENTIAL_NOT_FINISHED + E_NOTIMPL");
			pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED;
			pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION();
			ppszOptionalStatusText = String.Empty;
			pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_NONE;

			return HRESULT.E_NOTIMPL;
		}

		public int Connect(IQueryContinueWithStatus pqcws)
		{
			Common.Log.AddHeader1();
			
			try
			{
				// only do in udpate mode
				// and only when there are fields to read, in case of secured key scenario
				if (!_update || !HasFields())
				{
					// Non-update credentials and views without fields skip validation and leave
					// _errors as it was.
					Common.Log.AddText("No fields found. Returning HRESULT.S_OK");
					return HRESULT.S_OK;
				}

				// reset
				_errors = new List<String>();

				var view = (PasswordCaptureView)View;

				var fieldValues = GetFieldValues();

				// TryGetValue leaves the string null when a field index has no value.
				fieldValues.TryGetValue(view.GetFieldIndex("txtOldPassword"), out string oldPassword);
				fieldValues.TryGetValue(view.GetFieldIndex("txtNewPassword"), out string newPassword);
				fieldValues.TryGetValue(view.GetFieldIndex("txtConfirmPassword"), out string confirmPassword);

				// check the length requirements
				if (newPassword.Length < 8)
				{
					// The minimum length is 8, so a 7-character new password adds the formatted
					// length message. A mismatch adds a second error, so both messages can appear.
					_errors.Add(String.Format(Resource.PasswordInvalidLength, 8));
				}

				// check the passwords match
				if (newPassword != confirmPassword)
				{
					_errors.Add(Resource.PasswordsNoMatch);
				}

				if (_errors.Count == 0)
				{
					// This blocks on the async check so the logon UI waits. Once it returns,
					// _errors holds any breach or update failure for GetSerialization.
					ConnectAsync(pqcws, oldPassword, newPassword).GetAwaiter().GetResult();
				}
			}
			catch (Exception e)
			{
				Common.Log.AddText($"Exception during password connect: {e}");
				EventLog.WriteEntry("Fido Credential Provider", "Error occurred during password change processing. " + e.Message, EventLogEntryType.Error, 7090);
				// UnknownError is added only when nothing more specific was recorded, so
				// GetSerialization still stops the logon.
				if (_errors.Count == 0)
				{
					_errors.Add(Resource.UnknownError);
				}
			}

			return HRESULT.S_OK;
		}

		/// <summary>
		/// Races the validation task against four delays of 500, 1000, 1500 and 2000 ms. Each
		/// wake-up refreshes the status message and asks QueryContinue whether to go on.
		/// </summary>
		private async Task<int> ConnectAsync(IQueryContinueWithStatus pqcws, string oldPassword, string newPassword)
		{
			Common.Log.AddHeader1();
			var tasks = new List<Task>();

			var tokenSource = new CancellationTokenSource();


			var step = 1;
			var hash = SymmetricCrypto.GetHashBytes(newPassword);

			Task<int> workTask = Task.Run(() => ValidatePassword(newPassword, tokenSource));
			tasks.Add(workTask);

			// i runs from 1 to 4, so the delays are 500 * i milliseconds.
			for (int i = 1; i < 5; i++)
			{
				tasks.Add(Task.Delay(500 * i, tokenSource.Token));
			}

			while (tasks.Count > 0)
			{
				pqcws.SetStatusMessage(Resource.CheckingPassword + " ...");
				Task firstTask = await Task.WhenAny(tasks.ToArray());

				var status = pqcws.QueryContinue();
				Common.Log.AddText($"Got status: {status}");
				// A non-S_OK answer leaves the loop without recording an error and without
				// changing the password.
				if (status != HRESULT.S_OK)
				{
					Common.Log.AddText("Cancelling from status ....");
					break;
				}

				if (firstTask == workTask)
				{
					// A positive result records the breach message, and zero goes on to the
					// password change. A negative result falls through with neither.
					int result = workTask.Result;

					// if result is not clean, assume the password was pwnd
					if (result > 0)
					{
						_errors.Add(Resource.PasswordInvalidBreached);
					}

					// if valid, update the password accordingly
					if (result == 0)
					{
						pqcws.SetStatusMessage(Resource.UpdatingPassword + " ....");
						Common.Log.AddText("Calling UpdateWindowsPassword via named pipe");
						using (var client = Common.GetFido2NamedPipeClient())
						{
							// A false result is logged and recorded as an error, so the sign-in
							// does not go ahead.
							if (!client.Proxy.UpdateWindowsPassword(_fullUsername, oldPassword, newPassword))
							{
								Common.Log.AddText("Named piepe reported password update failed.");
								_errors.Add(Resource.PasswordNotUpdated);
							}

							Common.Log.AddText("Finished updating password.");
						}
					}
					// cancel the timer
					break;
				}
				// A finished delay is removed so WhenAny waits on the remaining tasks. If all four
				// delays finish first, only the work task is left.
				tasks.Remove(firstTask);
				step += 1;
			}
			// cancel the timer if not done so already
			tokenSource.Cancel();
			// The return is always S_OK; the outcome reaches Connect only through _errors.
			return HRESULT.S_OK;
		}

		private int ValidatePassword(string password, CancellationTokenSource tokenSource)
		{
			Common.Log.AddHeader1();
			// This returns S_OK, which is zero, so ConnectAsync treats it as a clean result and
			// proceeds to the update.
			return HRESULT.S_OK;
		}

		public int Disconnect()
		{
			Common.Log.AddHeader1("");
			// Nothing is held between Connect and Disconnect, so this only logs and returns S_OK.
			return HRESULT.S_OK;
		}
	}
}
