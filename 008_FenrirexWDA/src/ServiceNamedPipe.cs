/*
 * Forwards account, credential, device and policy requests from the desktop side to a service on a
 * named pipe, and returns either the service's answer or a fixed fallback value. Every public
 * method follows the same path. It logs a header and its inputs, opens a fresh pipe client through
 * GetWindowsServiceDesktopChannel, calls the matching method on the client's Proxy, logs the
 * result and disposes the client when its using block ends. The class has no fields, so calls
 * share no state and need no order beyond construction. Exceptions raised inside each try block
 * are logged and replaced by that method's own fallback, so an unreachable service shows up as a
 * value, not as a thrown error.
 */
using Fenrirex.Core;
using ServiceWire.NamedPipes;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Fenrirex.WDA
{
    public class ServiceNamedPipe
    {
        /// <summary>
        /// The constructor only hands the shared Common.Log to Calendar.SetGregorianCalendar.
        /// Nothing is stored on the instance, so every method behaves the same on any instance of
        /// this class.
        /// </summary>
        public ServiceNamedPipe()
        {
            Calendar.SetGregorianCalendar(Common.Log);
        }

        /// <summary>
        /// Asks the service for a phrase for accountName and returns its string unchanged. On any
        /// failure inside the try block, including failure to open the pipe, the exception is
        /// logged and string.Empty is returned. An empty result can therefore come either from the
        /// service or from a failed call.
        /// </summary>
        public string GeneratePhrase(string accountName)
        {
            Common.Log.AddHeader1("GeneratePhrase");
            // The account name is logged as is. Only credential-like values further down go
            // through Logfile.FormatPassword before logging.
            Common.Log.AddText("accountName: " + accountName, true, "GeneratePhrase");
            try
            {
                // The client is created inside the try block, so a failure while creating or using
                // it lands in the catch below. The using block disposes the client, ending this
                // call's pipe connection, even when the proxy call throws.
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    string result = client.Proxy.GeneratePhrase(accountName);
                    Common.Log.AddText("proxyGeneratePhrase: " + result, true, "GeneratePhrase");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                // Interpolating ex writes its ToString form, which includes the exception type,
                // message and stack trace. Nothing is rethrown, and the method goes on to return
                // its fallback.
                Common.Log.AddText($"Exception: {ex}", true, "GeneratePhrase");
                Common.Log.AddLineBlank();
                return string.Empty;
            }
        }

        /// <summary>
        /// Passes accountName and password to the service and returns its string reply. The
        /// password reaches the log only after Logfile.FormatPassword. On failure the method
        /// returns the text produced by 6.ToString(), so a caller that parses the reply as a number
        /// reads 6.
        /// </summary>
        public string StartPushAuthentication(string accountName, string password)
        {
            Common.Log.AddHeader1("StartPushAuthentication");
            Common.Log.AddText("accountName: " + accountName, true, "StartPushAuthentication");
            // The password is run through Logfile.FormatPassword before being appended. This
            // matches every other credential, PIN, token and reset code logged in this class.
            Common.Log.AddText("password: " + Logfile.FormatPassword(password, "Windows Desktop Agent"), true, "StartPushAuthentication");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    string result = client.Proxy.StartPushAuthentication(accountName, password);
                    Common.Log.AddText("proxyStartPushAuthentication: " + result, true, "StartPushAuthentication");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "StartPushAuthentication");
                Common.Log.AddLineBlank();
                // GeneratePhrase falls back to an empty string, but this method and
                // OidcAuthenticate fall back to the one-character text "6".
                return 6.ToString();
            }
        }

        /// <summary>
        /// Sends accountName and an access token to the service and returns the string it replies
        /// with. The token is logged only through Logfile.FormatPassword, while the reply is logged
        /// unformatted. A failed call yields "6", the same fallback as StartPushAuthentication.
        /// </summary>
        public string OidcAuthenticate(string accountName, string accessToken)
        {
            Common.Log.AddHeader1("OidcAuthenticate");
            Common.Log.AddText("accountName: " + accountName, true, "OidcAuthenticate");
            Common.Log.AddText("accessToken: " + Logfile.FormatPassword(accessToken, "Windows Desktop Agent"), true, "OidcAuthenticate");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    string result = client.Proxy.OidcAuthenticate(accountName, accessToken);
                    Common.Log.AddText("proxyStartPushAuthentication: " + result, true, "OidcAuthenticate");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "OidcAuthenticate");
                Common.Log.AddLineBlank();
                return 6.ToString();
            }
        }

        /// <summary>
        /// Checks accountName and PIN through the service and returns its integer code unchanged.
        /// If the pipe cannot be used or the call throws, the method returns 8, the value of
        /// LogonReturnCodesSubset.ServiceNotAvailable. A caller sees the same 8 whether the service
        /// sent it or never answered.
        /// </summary>
        public int ValidateUser(string accountName, string PIN)
        {
            Common.Log.AddHeader1("ValidateUser");
            Common.Log.AddText("accountName: " + accountName, true, "ValidateUser");
            Common.Log.AddText("PIN: " + Logfile.FormatPassword(PIN, "Windows Desktop Agent"), true, "ValidateUser");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.ValidateUser(accountName, PIN);
                    Common.Log.AddText($"proxyValidateUser: {result}", true, "ValidateUser");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "ValidateUser");
                Common.Log.AddLineBlank();
                // The private enum only names the number. The cast turns it into the int 8 that
                // the caller receives.
                return (int)LogonReturnCodesSubset.ServiceNotAvailable;
            }
        }

        /// <summary>
        /// Submits a pattern for accountName together with matrixSize and returns the service's
        /// integer code. matrixSize is logged and forwarded with no range check, so any limits are
        /// applied only by the service. On failure the method returns
        /// ComplexityCheckReturnCodesSubset.ServerUnavailable, the int 9, not the 8 that
        /// ValidateUser uses.
        /// </summary>
        public int PINgridChangePattern(string accountName, int matrixSize, string pattern)
        {
            Common.Log.AddHeader1("PINgridChangePattern");
            Common.Log.AddText("accountName: " + accountName, true, "PINgridChangePattern");
            Common.Log.AddText($"matrixSize: {matrixSize}", true, "PINgridChangePattern");
            Common.Log.AddText("pattern: " + Logfile.FormatPassword(pattern, "Windows Desktop Agent"), true, "PINgridChangePattern");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.PINgridChangePattern(accountName, matrixSize, pattern);
                    Common.Log.AddText($"proxyPINgridChangePattern: {result}", true, "PINgridChangePattern");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "PINgridChangePattern");
                Common.Log.AddLineBlank();
                return (int)ComplexityCheckReturnCodesSubset.ServerUnavailable;
            }
        }

        /// <summary>
        /// Returns the grid size the service reports for accountName. A failed call returns 6.
        /// Unlike GetMinimumPatternSize, this method does not log which value it fell back to.
        /// </summary>
        public int GetUserPatternChangeGridSize(string accountName)
        {
            Common.Log.AddHeader1("GetUserPatternChangeGridSize");
            Common.Log.AddText("accountName: " + accountName, true, "GetUserPatternChangeGridSize");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.GetUserPatternChangeGridSize(accountName);
                    Common.Log.AddText($"proxyGetUserPatternChangeGridSize: {result}", true, "GetUserPatternChangeGridSize");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "GetUserPatternChangeGridSize");
                Common.Log.AddLineBlank();
                // The fallback 6 is returned without a log line of its own, so only the exception
                // entry shows that it was used.
                return 6;
            }
        }

        /// <summary>
        /// Returns the service's minimum pattern size for accountName, or 6 when the call fails.
        /// </summary>
        public int GetMinimumPatternSize(string accountName)
        {
            Common.Log.AddHeader1("GetMinimumPatternSize");
            Common.Log.AddText("accountName: " + accountName, true, "GetMinimumPatternSize");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.GetMinimumPatternSize(accountName);
                    Common.Log.AddText($"proxyGetMinimumPatternSize: {result}", true, "GetMinimumPatternSize");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "GetMinimumPatternSize");
                Common.Log.AddLineBlank();
                // This entry is written after the blank separator line, so in the log "Returning:
                // 6" appears below the gap that ends every other method's block.
                Common.Log.AddText("Returning: 6", true, "GetMinimumPatternSize");
                return 6;
            }
        }

        /// <summary>
        /// Reads the service's bool WorkstationOnLan reply and turns it into an int.
        /// Convert.ToInt32 maps true to 1 and false to 0, and Math.Abs leaves both unchanged, so
        /// the success path returns 0 or 1. A failed call returns Convert.ToInt32(false), which is
        /// also 0, so 0 covers both a false reply and no reply.
        /// </summary>
        public int WorkstationOnlan()
        {
            Common.Log.AddHeader1("WorkstationOnlan");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    bool result = client.Proxy.WorkstationOnLan();
                    Common.Log.AddText($"proxyWorkstationOnLan: {result}", true, "WorkstationOnlan");
                    Common.Log.AddLineBlank();
                    // For example, a true reply is logged as "proxyWorkstationOnLan: True" and
                    // returns Math.Abs(1) = 1. A false reply returns Math.Abs(0) = 0.
                    return Math.Abs(Convert.ToInt32(result));
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "WorkstationOnlan");
                Common.Log.AddLineBlank();
                return Convert.ToInt32(false);
            }
        }

        /// <summary>
        /// Calls the service's SendRealTimeToken for accountName and returns its integer code. On
        /// failure it returns 8, LogonReturnCodesSubset.ServiceNotAvailable, the same fallback as
        /// ValidateUser.
        /// </summary>
        public int SendRealTimeToken(string accountName)
        {
            Common.Log.AddHeader1("SendRealTimeToken");
            Common.Log.AddText("accountName: " + accountName, true, "SendRealTimeToken");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.SendRealTimeToken(accountName);
                    Common.Log.AddText($"proxySendRealTimeToken: {result}", true, "SendRealTimeToken");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "SendRealTimeToken");
                Common.Log.AddLineBlank();
                return (int)LogonReturnCodesSubset.ServiceNotAvailable;
            }
        }

        /// <summary>
        /// Returns the service's own integer status, or 0 when the pipe cannot be opened or the
        /// call throws. Because the fallback is 0, a caller can tell a reachable service from an
        /// unreachable one only if the service itself never replies with 0.
        /// </summary>
        public int ServiceOperational()
        {
            Common.Log.AddHeader1("ServiceOperational");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.ServiceOperational();
                    Common.Log.AddText($"proxyServiceOperational: {result}", true, "ServiceOperational");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "ServiceOperational");
                Common.Log.AddLineBlank();
                return 0;
            }
        }

        /// <summary>
        /// Names the two codes this class produces itself. InvalidAccount is 1 and is returned by
        /// SaveVaultAdPassword. ServiceNotAvailable is 8 and is returned by ValidateUser,
        /// SendRealTimeToken and, as text, ValidateUserAdPasswordless. Because the enum is private,
        /// callers only ever receive the plain numbers.
        /// </summary>
        private enum LogonReturnCodesSubset
        {
            InvalidAccount = 1,
            ServiceNotAvailable = 8
        }

        /// <summary>
        /// Supplies the value 9, returned on failure by PINgridChangePattern, both change-PIN
        /// methods, and the change, add and remove device-hardware methods. Changing this number
        /// changes the failure code of all six at once.
        /// </summary>
        private enum ComplexityCheckReturnCodesSubset
        {
            ServerUnavailable = 9
        }

        /// <summary>
        /// Builds a new ServiceWire named-pipe client for the fixed pipe name on each call. Nothing
        /// is cached, so every public method gets its own connection. The caller owns the returned
        /// client and must dispose it, which each method here does through a using block. This
        /// method also logs its own header, so one request leaves two headers in the log: the
        /// caller's and this one.
        /// </summary>
        private NpClient<IFenrirexWinDLA> GetWindowsServiceDesktopChannel()
        {
            Common.Log.AddHeader1("GetWindowsServiceDesktopChannel");
            Common.Log.AddText("Creating NamedPipe /Fenrirex/Service/DesktopLoginAgentChannel", true, "GetWindowsServiceDesktopChannel");
            // The second NpEndPoint argument, 3000, is ServiceWire's connect timeout in
            // milliseconds. When no service is listening, each call can wait about three seconds
            // before its catch block runs.
            return new NpClient<IFenrirexWinDLA>(new NpEndPoint("/Fenrirex/Service/DesktopLoginAgentChannel", 3000));
        }

        /// <summary>
        /// Returns the minimum PIN length the service reports and takes no account argument. If the
        /// call fails, the method logs the exception, logs that it is returning 4 and returns 4.
        /// Here the fallback line comes before the blank separator.
        /// </summary>
        public int GetMinimumPINPassPinCodeLength()
        {
            Common.Log.AddHeader1("GetMinimumPINPassPinCodeLength");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.GetMinimumPINPassPinCodeLength();
                    Common.Log.AddText($"proxyGetMinimumPINPassPinCodeLength: {result}", true, "GetMinimumPINPassPinCodeLength");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "GetMinimumPINPassPinCodeLength");
                Common.Log.AddText("Returing: 4", true, "GetMinimumPINPassPinCodeLength");
                Common.Log.AddLineBlank();
                return 4;
            }
        }

        /// <summary>
        /// Returns the integer the service reports for accountName, or 0 if the call fails. A 0
        /// from a failure and a 0 from the service look the same to the caller.
        /// </summary>
        public int GetProvisionedProductPerUser(string accountName)
        {
            Common.Log.AddHeader1("GetProvisionedProductPerUser");
            Common.Log.AddText("accountName: " + accountName, true, "GetProvisionedProductPerUser");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.GetProvisionedProductPerUser(accountName);
                    Common.Log.AddText($"proxyGetProvisionedProductPerUser: {result}", true, "GetProvisionedProductPerUser");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "GetProvisionedProductPerUser");
                Common.Log.AddLineBlank();
                return 0;
            }
        }

        /// <summary>
        /// Forwards accountName and returns the service's integer without any mapping or check. A
        /// failed call returns 0.
        /// </summary>
        public int DetermineChangeTechnology(string accountName)
        {
            Common.Log.AddHeader1("DetermineChangeTechnology");
            Common.Log.AddText("accountName: " + accountName, true, "DetermineChangeTechnology");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.DetermineChangeTechnology(accountName);
                    Common.Log.AddText($"proxyDetermineChangeTechnology: {result}", true, "DetermineChangeTechnology");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "DetermineChangeTechnology");
                Common.Log.AddLineBlank();
                return 0;
            }
        }


        /// <summary>
        /// Validates accountName and PIN through the service and returns its string reply. Both the
        /// PIN and the reply go through Logfile.FormatPassword before logging, unlike the other
        /// string replies in this class. On failure it returns "8", the text form of
        /// ServiceNotAvailable, which matches ValidateUser's integer fallback.
        /// </summary>
        public string ValidateUserAdPasswordless(string accountName, string PIN)
        {
            Common.Log.AddHeader1("ValidateUserAdPasswordless");
            Common.Log.AddText("accountName: " + accountName, true, "ValidateUserAdPasswordless");
            Common.Log.AddText("PIN: " + Logfile.FormatPassword(PIN, "Windows Desktop Agent"), true, "ValidateUserAdPasswordless");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    string result = client.Proxy.ValidateUserAdPasswordless(accountName, PIN);
                    Common.Log.AddText("proxyValidateUserAdPasswordless: " + Logfile.FormatPassword(result, "Windows Desktop Agent"), true, "ValidateUserAdPasswordless");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "ValidateUserAdPasswordless");
                Common.Log.AddLineBlank();
                // The enum is cast to int before ToString is called. Calling ToString on the enum
                // value itself would give the member name "ServiceNotAvailable" instead of "8".
                return ((int)LogonReturnCodesSubset.ServiceNotAvailable).ToString();
            }
        }

        /// <summary>
        /// Returns the service's integer for accountName, or 0 when the call fails.
        /// </summary>
        public int DetermineDisplayFields(string accountName)
        {
            Common.Log.AddHeader1("DetermineDisplayFields");
            Common.Log.AddText("accountName: " + accountName, true, "DetermineDisplayFields");

            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.DetermineDisplayFields(accountName);
                    Common.Log.AddText($"proxyDetermineDisplayFields: {result}", true, "DetermineDisplayFields");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "DetermineDisplayFields");
                Common.Log.AddLineBlank();
                return 0;
            }
        }

        /// <summary>
        /// Sends accountName and password to the service and returns its integer code. The password
        /// is logged only through Logfile.FormatPassword. On failure the method returns
        /// InvalidAccount, 1, so a connection problem reports the same number as that enum member.
        /// </summary>
        public int SaveVaultAdPassword(string accountName, string password)
        {
            Common.Log.AddHeader1("SaveVaultAdPassword");
            Common.Log.AddText("accountName: " + accountName, true, "SaveVaultAdPassword");
            Common.Log.AddText("password: " + Logfile.FormatPassword(password, "Windows Desktop Agent"), true, "SaveVaultAdPassword");

            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.SaveVaultAdPassword(accountName, password);
                    Common.Log.AddText($"proxySaveVaultAdPassword: {result}", true, "SaveVaultAdPassword");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "SaveVaultAdPassword");
                Common.Log.AddLineBlank();
                return (int)LogonReturnCodesSubset.InvalidAccount;
            }
        }

        /// <summary>
        /// Converts the service's bool reply the same way as WorkstationOnlan: true gives 1 and
        /// false gives 0. A failed call also returns 0.
        /// </summary>
        public int AdPasswordExistsInVault(string accountName)
        {
            Common.Log.AddHeader1("AdPasswordExistsInVault");
            Common.Log.AddText("accountName: " + accountName, true, "AdPasswordExistsInVault");

            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    bool result = client.Proxy.AdPasswordExistsInVault(accountName);
                    Common.Log.AddText($"proxyAdPasswordExistsInVault: {result}", true, "AdPasswordExistsInVault");
                    Common.Log.AddLineBlank();
                    // Math.Abs has no effect here, because Convert.ToInt32 on a bool already gives
                    // 0 or 1.
                    return Math.Abs(Convert.ToInt32(result));
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "AdPasswordExistsInVault");
                Common.Log.AddLineBlank();
                return 0;
            }
        }

        /// <summary>
        /// Returns the service's integer for accountName unchanged, or 0 when the pipe or the call
        /// fails.
        /// </summary>
        public int DeterminePasswordDisplayFields(string accountName)
        {
            Common.Log.AddHeader1("DeterminePasswordDisplayFields");
            Common.Log.AddText("accountName: " + accountName, true, "DeterminePasswordDisplayFields");

            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.DeterminePasswordDisplayFields(accountName);
                    Common.Log.AddText($"proxyDeterminePasswordDisplayFields: {result}", true, "DeterminePasswordDisplayFields");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "DeterminePasswordDisplayFields");
                Common.Log.AddLineBlank();
                return 0;
            }
        }

        /// <summary>
        /// Sends accountName and password to the service and returns its dictionary, logging each
        /// key and value pair. The returned dictionary is never null. If the service replies with
        /// null, the foreach throws a NullReferenceException, which is caught, and a failure of any
        /// kind returns a new empty dictionary. Callers can therefore enumerate the result without
        /// a null check.
        /// </summary>
        public Dictionary<string, string> ValidatePassword(string accountName, string password)
        {
            Common.Log.AddHeader1("ValidatePassword");
            Common.Log.AddText("accountName: " + accountName, true, "ValidatePassword");
            Common.Log.AddText("password: " + Logfile.FormatPassword(password, "Windows Desktop Agent"), true, "ValidatePassword");

            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    Dictionary<string, string> result = client.Proxy.ValidatePassword(accountName, password);
                    // Each entry becomes one log line of the form "proxyValidatePassword key: K,
                    // value: V". Keys and values are logged as is, not through
                    // Logfile.FormatPassword.
                    foreach (KeyValuePair<string, string> pair in result)
                    {
                        Common.Log.AddText("proxyValidatePassword key: " + pair.Key + ", value: " + pair.Value, true, "ValidatePassword");
                    }
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "ValidatePassword");
                Common.Log.AddLineBlank();
                // A new empty dictionary is built on every failure, so a caller that modifies the
                // result never affects another call.
                return new Dictionary<string, string>();
            }
        }

        /// <summary>
        /// Handles the dictionary the same way as ValidatePassword but takes no input. Every pair
        /// is logged, and both a null reply and a failed call end as an empty dictionary.
        /// </summary>
        public Dictionary<string, string> GetPasswordPolicy()
        {
            Common.Log.AddHeader1("GetPasswordPolicy");

            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    Dictionary<string, string> result = client.Proxy.GetPasswordPolicy();
                    foreach (KeyValuePair<string, string> pair in result)
                    {
                        Common.Log.AddText("proxyGetPasswordPolicy key: " + pair.Key + ", value: " + pair.Value, true, "GetPasswordPolicy");
                    }
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "GetPasswordPolicy");
                Common.Log.AddLineBlank();
                return new Dictionary<string, string>();
            }
        }

        /// <summary>
        /// Passes accountName with the old and new passwords and returns the service's bool. Both
        /// passwords are logged only through Logfile.FormatPassword. A failed call returns false,
        /// the same value as a false reply.
        /// </summary>
        public bool UpdatePassword(string accountName, string oldPassword, string newPassword)
        {
            Common.Log.AddHeader1("UpdatePassword");
            Common.Log.AddText("accountName: " + accountName, true, "UpdatePassword");
            Common.Log.AddText("oldPassword: " + Logfile.FormatPassword(oldPassword, "Windows Desktop Agent"), true, "UpdatePassword");
            Common.Log.AddText("newPassword: " + Logfile.FormatPassword(newPassword, "Windows Desktop Agent"), true, "UpdatePassword");

            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    bool result = client.Proxy.UpdatePassword(accountName, oldPassword, newPassword);
                    Common.Log.AddText($"proxyUpdatePassword: {result}", true, "UpdatePassword");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "UpdatePassword");
                Common.Log.AddLineBlank();
                return false;
            }
        }

        /// <summary>
        /// Sends the combined account and domain name and returns the service's string, or "" on
        /// failure. The result's log entry is labelled proxyGetGridValues, not with this method's
        /// name, so search the log for that label.
        /// </summary>
        public string GenerateGridCap(string accountAndDomainName)
        {
            Common.Log.AddHeader1("GenerateGridCap");
            Common.Log.AddText("accountAndDomainName: " + accountAndDomainName, true, "GenerateGridCap");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    string result = client.Proxy.GenerateGridCap(accountAndDomainName);
                    Common.Log.AddText("proxyGetGridValues: " + result, true, "GenerateGridCap");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "GenerateGridCap");
                Common.Log.AddLineBlank();
                return "";
            }
        }

        /// <summary>
        /// Returns the list of ints the service sends, logged as one comma-joined line. For
        /// example, a reply of 5, 5, 3 is logged as "proxyGetGridSettings: 5,5,3". Unlike the
        /// dictionary methods, this one returns null on failure, so callers must check for null.
        /// </summary>
        public List<int> GetGridSettings()
        {
            Common.Log.AddHeader1("GetGridSettings");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    List<int> result = client.Proxy.GetGridSettings();
                    // string.Join throws ArgumentNullException when given a null list. A null
                    // reply is therefore logged as an exception and comes back as null through the
                    // catch block.
                    Common.Log.AddText("proxyGetGridSettings: " + string.Join(",", result), true, "GetGridSettings");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "GetGridSettings");
                Common.Log.AddLineBlank();
                // Returning null keeps a failure apart from an empty list the service might send.
                return null;
            }
        }

        /// <summary>
        /// Returns the service's list of Device objects for the account and domain name, or null
        /// when the call fails. Each device appears in the log through its ToString form, separated
        /// by commas.
        /// </summary>
        public List<Device> GetDevices(string accountAndDomainName)
        {
            Common.Log.AddHeader1("GetDevices");
            Common.Log.AddText("accountAndDomainName: " + accountAndDomainName, true, "GetDevices");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    List<Device> devices = client.Proxy.GetDevices(accountAndDomainName);
                    Common.Log.AddText("proxyGetDevices: " + string.Join(",", devices), true, "GetDevices");
                    Common.Log.AddLineBlank();
                    return devices;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "GetDevices");
                Common.Log.AddLineBlank();
                // A null reply also reaches this point, because string.Join throws on a null list.
                return null;
            }
        }

        /// <summary>
        /// Sends a new pin for accountName to the service and returns its integer code, or 9 on
        /// failure. The pin is logged only through Logfile.FormatPassword. The result line has no
        /// proxy prefix, so it reads "PINPassChangePin: &lt;code&gt;".
        /// </summary>
        public int PINPassChangePin(string accountName, string pin)
        {
            Common.Log.AddHeader1("PINPassChangePin");
            Common.Log.AddText("accountName: " + accountName, true, "PINPassChangePin");
            Common.Log.AddText("pin: " + Logfile.FormatPassword(pin, "Windows Desktop Agent"), true, "PINPassChangePin");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.PINPassChangePin(accountName, pin);
                    Common.Log.AddText($"PINPassChangePin: {result}", true, "PINPassChangePin");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "PINPassChangePin");
                Common.Log.AddLineBlank();
                return (int)ComplexityCheckReturnCodesSubset.ServerUnavailable;
            }
        }

        /// <summary>
        /// Follows the same flow as PINPassChangePin against the proxy's other change-PIN call. The
        /// pin is logged through Logfile.FormatPassword, the integer reply is returned unchanged,
        /// and 9 is returned on failure.
        /// </summary>
        public int YubiKeyOtpChangePin(string accountName, string pin)
        {
            Common.Log.AddHeader1("YubiKeyOtpChangePin");
            Common.Log.AddText("accountName: " + accountName, true, "YubiKeyOtpChangePin");
            Common.Log.AddText("pin: " + Logfile.FormatPassword(pin, "Windows Desktop Agent"), true, "YubiKeyOtpChangePin");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.YubiKeyOtpChangePin(accountName, pin);
                    Common.Log.AddText($"YubiKeyOtpChangePin: {result}", true, "YubiKeyOtpChangePin");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "YubiKeyOtpChangePin");
                Common.Log.AddLineBlank();
                return (int)ComplexityCheckReturnCodesSubset.ServerUnavailable;
            }
        }

        /// <summary>
        /// Returns the service's integer for accountName, or 0 when the call fails. The 0 fallback
        /// matches the other Determine methods.
        /// </summary>
        public int DetermineFormDisplayFields(string accountName)
        {
            Common.Log.AddHeader1("DetermineFormDisplayFields");
            Common.Log.AddText("accountName: " + accountName, true, "DetermineFormDisplayFields");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.DetermineFormDisplayFields(accountName);
                    Common.Log.AddText($"proxyDetermineFormDisplayFields: {result}", true, "DetermineFormDisplayFields");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "DetermineFormDisplayFields");
                Common.Log.AddLineBlank();
                return 0;
            }
        }

        /// <summary>
        /// Forwards the account and domain name, the enabled flag and deviceId, and returns the
        /// service's integer code. A failed call returns 9. deviceId and enabled are logged as is.
        /// </summary>
        public int ChangeDeviceHardware(string accountAndDomainName, bool enabled, string deviceId)
        {
            Common.Log.AddHeader1("ChangeDeviceHardware");
            Common.Log.AddText("accountAndDomainName: " + accountAndDomainName, true, "ChangeDeviceHardware");
            Common.Log.AddText($"enabled: {enabled}", true, "ChangeDeviceHardware");
            Common.Log.AddText("deviceId: " + deviceId, true, "ChangeDeviceHardware");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.ChangeDeviceHardware(accountAndDomainName, enabled, deviceId);
                    Common.Log.AddText($"proxyChangeDeviceHardware: {result}", true, "ChangeDeviceHardware");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "ChangeDeviceHardware");
                Common.Log.AddLineBlank();
                return (int)ComplexityCheckReturnCodesSubset.ServerUnavailable;
            }
        }

        /// <summary>
        /// Sends the account and domain name, enabled flag, DeviceTypes value, device id and remote
        /// seed, and returns the service's integer code, or 9 on failure. Only remoteSeed goes
        /// through Logfile.FormatPassword, and it is given "" as the second argument rather than
        /// the label the other methods pass. deviceType is logged by its enum name through
        /// interpolation.
        /// </summary>
        public int AddDeviceHardware(string accountAndDomainName, bool enabled, DeviceTypes deviceType, string deviceId, string remoteSeed)
        {
            Common.Log.AddHeader1("AddDeviceHardware");
            Common.Log.AddText("accountAndDomainName: " + accountAndDomainName, true, "AddDeviceHardware");
            Common.Log.AddText($"enabled: {enabled}", true, "AddDeviceHardware");
            Common.Log.AddText($"deviceType: {deviceType}", true, "AddDeviceHardware");
            Common.Log.AddText("deviceId: " + deviceId, true, "AddDeviceHardware");
            Common.Log.AddText("remoteSeed: " + Logfile.FormatPassword(remoteSeed, ""), true, "AddDeviceHardware");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.AddDeviceHardware(accountAndDomainName, enabled, deviceType, deviceId, remoteSeed);
                    Common.Log.AddText("proxyAddDeviceHardware: " + result.ToString(), true, "AddDeviceHardware");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "AddDeviceHardware");
                Common.Log.AddLineBlank();
                return (int)ComplexityCheckReturnCodesSubset.ServerUnavailable;
            }
        }

        /// <summary>
        /// Forwards the account and domain name with deviceId and returns the service's integer
        /// code. A failed call returns 9, like the other device-hardware methods.
        /// </summary>
        public int RemoveDeviceHardware(string accountAndDomainName, string deviceId)
        {
            Common.Log.AddHeader1("RemoveDeviceHardware");
            Common.Log.AddText("accountAndDomainName: " + accountAndDomainName, true, "RemoveDeviceHardware");
            Common.Log.AddText("deviceId: " + deviceId, true, "RemoveDeviceHardware");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.RemoveDeviceHardware(accountAndDomainName, deviceId);
                    Common.Log.AddText($"proxyRemoveDeviceHardware: {result}", true, "RemoveDeviceHardware");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "RemoveDeviceHardware");
                Common.Log.AddLineBlank();
                return (int)ComplexityCheckReturnCodesSubset.ServerUnavailable;
            }
        }

        /// <summary>
        /// Passes the cpus count to the service and returns its integer, or 0 on failure. cpus is
        /// sent as given, with no check for zero or negative values.
        /// </summary>
        public int DetermineUsage(int cpus)
        {
            Common.Log.AddHeader1("DetermineUsage");
            Common.Log.AddText($"cpus: {cpus}", true, "DetermineUsage");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.DetermineUsage(cpus);
                    Common.Log.AddText($"proxyDetermineUsage: {result}", true, "DetermineUsage");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "DetermineUsage");
                Common.Log.AddLineBlank();
                return 0;
            }
        }

        /// <summary>
        /// Requests QR code URL data for the account and domain name, a DeviceTypes value and a
        /// version number, and returns the service's string array as received, with no length
        /// check.
        /// </summary>
        public string[] GetQrCodeUrl(string accountAndDomainName, DeviceTypes deviceType, int version)
        {
            Common.Log.AddHeader1("GetQrCodeUrl");
            Common.Log.AddText("accountAndDomainName: " + accountAndDomainName, true, "GetQrCodeUrl");
            Common.Log.AddText($"deviceType: {deviceType}", true, "GetQrCodeUrl");
            Common.Log.AddText($"version: {version}", true, "GetQrCodeUrl");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    string[] url = client.Proxy.GetQrCodeUrl(accountAndDomainName, deviceType, version);
                    Common.Log.AddText($"proxyGetQrCodeUrl: {url}", true, "GetQrCodeUrl");
                    Common.Log.AddLineBlank();
                    return url;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "GetQrCodeUrl");
                Common.Log.AddLineBlank();
                // The fallback array has two empty strings, so a caller reading indices 0 and 1
                // gets "" rather than an IndexOutOfRangeException.
                return new string[2] { "", "" };
            }
        }

        /// <summary>
        /// Returns the service's integer for accountName, or 0 on failure. It differs from the push
        /// and OIDC variants below only in the proxy method it calls.
        /// </summary>
        public int DeterminePasswordLogonDisplayFields(string accountName)
        {
            Common.Log.AddHeader1("DeterminePasswordLogonDisplayFields");
            Common.Log.AddText("accountName: " + accountName, true, "DeterminePasswordLogonDisplayFields");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.DeterminePasswordLogonDisplayFields(accountName);
                    Common.Log.AddText($"proxyDeterminePasswordLogonDisplayFields: {result}", true, "DeterminePasswordLogonDisplayFields");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "DeterminePasswordLogonDisplayFields");
                Common.Log.AddLineBlank();
                return 0;
            }
        }

        /// <summary>
        /// Returns the service's integer for accountName, or 0 when the pipe or the call fails.
        /// </summary>
        public int DeterminePushLogonDisplayFields(string accountName)
        {
            Common.Log.AddHeader1("DeterminePushLogonDisplayFields");
            Common.Log.AddText("accountName: " + accountName, true, "DeterminePushLogonDisplayFields");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.DeterminePushLogonDisplayFields(accountName);
                    Common.Log.AddText($"proxyDeterminePushLogonDisplayFields: {result}", true, "DeterminePushLogonDisplayFields");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "DeterminePushLogonDisplayFields");
                Common.Log.AddLineBlank();
                return 0;
            }
        }

        /// <summary>
        /// Returns the service's integer for accountName, or 0 on failure, through the same
        /// log-call-log flow as the two methods above.
        /// </summary>
        public int DetermineOidcLogonDisplayFields(string accountName)
        {
            Common.Log.AddHeader1("DetermineOidcLogonDisplayFields");
            Common.Log.AddText("accountName: " + accountName, true, "DetermineOidcLogonDisplayFields");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.DetermineOidcLogonDisplayFields(accountName);
                    Common.Log.AddText($"proxyDetermineOidcLogonDisplayFields: {result}", true, "DetermineOidcLogonDisplayFields");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "DetermineOidcLogonDisplayFields");
                Common.Log.AddLineBlank();
                return 0;
            }
        }

        /// <summary>
        /// Returns the URL string the service gives for accountName. The failure value is null,
        /// unlike GenerateGridCap, which falls back to "".
        /// </summary>
        public string GetOathUrl(string accountName)
        {
            Common.Log.AddHeader1("GetOathUrl");
            Common.Log.AddText("accountName: " + accountName, true, "GetOathUrl");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    string url = client.Proxy.GetOathUrl(accountName);
                    Common.Log.AddText("proxyGetOathUrl: " + url, true, "GetOathUrl");
                    Common.Log.AddLineBlank();
                    return url;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "GetOathUrl");
                Common.Log.AddLineBlank();
                // Callers must handle null here, whether it comes from a failed call or from the
                // service itself.
                return null;
            }
        }

        /// <summary>
        /// Returns the authority string the service reports and takes no input. A failed call
        /// returns null.
        /// </summary>
        public string GetServerAuthority()
        {
            Common.Log.AddHeader1("GetServerAuthority");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    string url = client.Proxy.GetServerAuthority();
                    Common.Log.AddText("proxyGetServerAuthority: " + url, true, "GetServerAuthority");
                    Common.Log.AddLineBlank();
                    return url;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "GetServerAuthority");
                Common.Log.AddLineBlank();
                return null;
            }
        }

        /// <summary>
        /// Returns the PairKeyParameters object for accountName, or null on failure. The object is
        /// logged through its ToString form. A null reply is logged with nothing after the colon,
        /// because interpolating null produces an empty string.
        /// </summary>
        public PairKeyParameters GetPairKeyParameters(string accountName)
        {
            Common.Log.AddHeader1("GetPairKeyParameters");
            Common.Log.AddText("accountName: " + accountName, true, "GetPairKeyParameters");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    PairKeyParameters url = client.Proxy.GetPairKeyParameters(accountName);
                    Common.Log.AddText($"proxyGetPairKeyParameters: {url}", true, "GetPairKeyParameters");
                    Common.Log.AddLineBlank();
                    return url;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "GetPairKeyParameters");
                Common.Log.AddLineBlank();
                return null;
            }
        }

        /// <summary>
        /// Forwards the account name, message id, device type as a string, update flag and device
        /// id, and returns the service's string. A null reply is returned as null, and a failed
        /// call also returns null. Only the log shows which of the two happened.
        /// </summary>
        public string PairDevice(string accountName, string messageId, string deviceType, bool isUpdate, string deviceId)
        {
            Common.Log.AddHeader1("PairDevice");
            Common.Log.AddText("accountName: " + accountName, true, "PairDevice");
            Common.Log.AddText("messageId: " + messageId, true, "PairDevice");
            Common.Log.AddText("deviceType: " + deviceType, true, "PairDevice");
            Common.Log.AddText($"isUpdate: {isUpdate}", true, "PairDevice");
            Common.Log.AddText("deviceId: " + deviceId, true, "PairDevice");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    string result = client.Proxy.PairDevice(accountName, messageId, deviceType, isUpdate, deviceId);
                    // The explicit null check writes "(null)". Plain concatenation would leave
                    // nothing after the colon, which would look the same as an empty-string reply.
                    Common.Log.AddText("proxyPairDevice: " + (result == null ? "(null)" : result), true, "PairDevice");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "PairDevice");
                Common.Log.AddLineBlank();
                return null;
            }
        }

        /// <summary>
        /// Forwards accountName and deviceId and returns the service's bool. A failed call returns
        /// false, the same as a false reply.
        /// </summary>
        public bool SyncDevice(string accountName, string deviceId)
        {
            Common.Log.AddHeader1("SyncDevice");
            Common.Log.AddText("accountName: " + accountName, true, "SyncDevice");
            Common.Log.AddText("deviceId: " + deviceId, true, "SyncDevice");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    bool result = client.Proxy.SyncDevice(accountName, deviceId);
                    Common.Log.AddText($"proxySyncDevice: {result}", true, "SyncDevice");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "SyncDevice");
                Common.Log.AddLineBlank();
                return false;
            }
        }

        /// <summary>
        /// Returns the day count the service reports for accountName, or 0 when the call fails. The
        /// count is passed through unchanged, so any negative values come from the service.
        /// </summary>
        public int GetAccountExpiryDays(string accountName)
        {
            Common.Log.AddHeader1("GetAccountExpiryDays");
            Common.Log.AddText("accountName: " + accountName, true, "GetAccountExpiryDays");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.GetAccountExpiryDays(accountName);
                    Common.Log.AddText($"proxyGetAccountExpiryDays: {result}", true, "GetAccountExpiryDays");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "GetAccountExpiryDays");
                Common.Log.AddLineBlank();
                return 0;
            }
        }

        /// <summary>
        /// Works like GetAccountExpiryDays against the password expiry call: the integer is
        /// returned unchanged, and 0 is returned on failure.
        /// </summary>
        public int GetPasswordExpiryDays(string accountName)
        {
            Common.Log.AddHeader1("GetPasswordExpiryDays");
            Common.Log.AddText("accountName: " + accountName, true, "GetPasswordExpiryDays");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.GetPasswordExpiryDays(accountName);
                    Common.Log.AddText($"proxyGetPasswordExpiryDays: {result}", true, "GetPasswordExpiryDays");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "GetPasswordExpiryDays");
                Common.Log.AddLineBlank();
                return 0;
            }
        }

        /// <summary>
        /// Forwards accountName and the PasswordResetTypes value, which is logged by name, and
        /// returns the service's bool.
        /// </summary>
        public bool SendPasswordResetCode(string accountName, PasswordResetTypes resetOption)
        {
            Common.Log.AddHeader1("SendPasswordResetCode");
            Common.Log.AddText("accountName: " + accountName, true, "SendPasswordResetCode");
            Common.Log.AddText($"resetOption: {resetOption}", true, "SendPasswordResetCode");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    bool result = client.Proxy.SendPasswordResetCode(accountName, resetOption);
                    Common.Log.AddText($"proxySendPasswordResetCode: {result}", true, "SendPasswordResetCode");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "SendPasswordResetCode");
                Common.Log.AddLineBlank();
                // Convert.ToBoolean(0) is false, because only zero converts to false. The fallback
                // therefore equals a false reply.
                return Convert.ToBoolean(0);
            }
        }

        /// <summary>
        /// Sends accountName, the reset code and the new password, and returns the service's bool.
        /// Both the code and the password are logged only through Logfile.FormatPassword. A failure
        /// returns false.
        /// </summary>
        public bool ResetPassword(string accountName, string resetCode, string newPassword)
        {
            Common.Log.AddHeader1("ResetPassword");
            Common.Log.AddText("accountName: " + accountName, true, "ResetPassword");
            Common.Log.AddText("resetCode: " + Logfile.FormatPassword(resetCode, "Windows Desktop Agent"), true, "ResetPassword");
            Common.Log.AddText("newPassword: " + Logfile.FormatPassword(newPassword, "Windows Desktop Agent"), true, "ResetPassword");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    bool result = client.Proxy.ResetPassword(accountName, resetCode, newPassword);
                    Common.Log.AddText($"proxyResetPassword: {result}", true, "ResetPassword");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "ResetPassword");
                Common.Log.AddLineBlank();
                return false;
            }
        }

        /// <summary>
        /// Returns the string array the service gives for accountName, logged comma-joined. For
        /// example, a reply of "a", "b", "c" is logged as "a,b,c". A null reply makes string.Join
        /// throw, so both that case and any other failure end in the fallback below.
        /// </summary>
        public string[] GetPasswordResetValues(string accountName)
        {
            Common.Log.AddHeader1("GetPasswordResetValues");
            Common.Log.AddText("accountName: " + accountName, true, "GetPasswordResetValues");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    string[] result = client.Proxy.GetPasswordResetValues(accountName);
                    Common.Log.AddText("proxyGetPasswordResetValues: " + string.Join(",", result), true, "GetPasswordResetValues");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "GetPasswordResetValues");
                Common.Log.AddLineBlank();
                // The fallback always has three empty strings, so callers reading indices 0 to 2
                // get "" rather than an IndexOutOfRangeException.
                return new string[3] { "", "", "" };
            }
        }

        /// <summary>
        /// Returns the service's bool for accountName, or false on failure, so an unreachable
        /// service reads as not throttled. The result line is labelled "IsPushThrottled:" without
        /// the proxy prefix.
        /// </summary>
        public bool IsPushThrottled(string accountName)
        {
            Common.Log.AddHeader1("IsPushThrottled");
            Common.Log.AddText("accountName: " + accountName, true, "IsPushThrottled");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    bool result = client.Proxy.IsPushThrottled(accountName);
                    Common.Log.AddText("IsPushThrottled: " + result.ToString(), true, "IsPushThrottled");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "IsPushThrottled");
                Common.Log.AddLineBlank();
                return false;
            }
        }




        /// <summary>
        /// Follows the same flow as GetMinimumPINPassPinCodeLength against the proxy's other
        /// minimum-length call. It takes no account, returns the service's integer, and on failure
        /// logs "Returing: 4" before the separator and returns 4.
        /// </summary>
        public int GetMinimumYubiKeyOtpPinCodeLength()
        {
            Common.Log.AddHeader1("GetMinimumYubiKeyOtpPinCodeLength");
            try
            {
                using (NpClient<IFenrirexWinDLA> client = GetWindowsServiceDesktopChannel())
                {
                    int result = client.Proxy.GetMinimumYubiKeyOtpPinCodeLength();
                    Common.Log.AddText($"proxyGetMinimumYubiKeyOtpPinCodeLength: {result}", true, "GetMinimumYubiKeyOtpPinCodeLength");
                    Common.Log.AddLineBlank();
                    return result;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}", true, "GetMinimumYubiKeyOtpPinCodeLength");
                Common.Log.AddText("Returing: 4", true, "GetMinimumYubiKeyOtpPinCodeLength");
                Common.Log.AddLineBlank();
                return 4;
            }
        }
    }
}
