/*
 * Implements the AD FS external authentication adapter that asks for a passcode as a second
 * factor. For each sign-in, AD FS calls IsAvailableForUser, then BeginAuthentication to show the
 * form, and then TryEndAuthentication when the form is posted. TryEndAuthentication returns either
 * the authentication method claim or the form again. State for one sign-in travels in the auth
 * context's Data dictionary: IsAvailableForUser stores "AccountName" and "IsMfaUser", and
 * ValidateProofData and OnError read them back. MFA lookups and passcode checks go to the
 * authentication server through Common.AuthenticationServerManager, blocking on its async calls.
 */
using System;
using System.Net;
using System.Security.Claims;
using System.Diagnostics;
using System.Collections.Generic;

using Microsoft.IdentityServer.Web.Authentication.External;

using Fenrirex.Core;

namespace Fenrirex.ADFS.Agent
{
    public class MyAdapter : IAuthenticationAdapter
    {
        public MyAdapter()
        {
            // Runs first so that the shared log exists before the next line writes to it.
            Initialise();
            Common.Log.AddText("Authentication Adapter has been initialised.", true);
        }

        /* *****************************************
         *  Authentication Adapter Metadata
         * ***************************************** */
        public IAuthenticationAdapterMetadata Metadata
        {
            // Builds a new metadata object on every read.
            get
            {
                Common.Log.AddText("Returning Authentication Adapter Metadata.", true);
                return new MyMetadata();
            }
        }

        /// <summary>
        /// Returns true whenever it completes, so the adapter is offered to every user. The server
        /// lookup only records whether the user is flagged for MFA.
        /// </summary>
        public bool IsAvailableForUser(Claim identityClaim, IAuthenticationContext authContext)
        {
            // Override.
            Common.Log.AddHeader1("IsAvailableForUser");
            Common.Log.AddText("Start of authentication process", true);

            // Log information about the identity claim that was passed in.
            try
            {
                if (identityClaim == null)
                {
                    Common.Log.AddText("identityClaim is NULL", true);
                }
                else
                {
                    Common.Log.AddText("identityClaim Value : " + identityClaim.Value, true);
                    Common.Log.AddText("identityClaim Issuer : " + identityClaim.Issuer, true);
                    Common.Log.AddText("identityClaim Type : " + identityClaim.Type, true);
                    Common.Log.AddText("identityClaim ValueType : " + identityClaim.ValueType, true);
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText("Exception raised - IdentityClaim " + ex.Message, true);
            }

            // Store the account name in the auth context so that it is available to the later calls
            // of the authentication sequence.
            Common.Log.AddText("Adding AccountName " + identityClaim.Value + " to the auth context.", true);
            // ValidateProofData and OnError read this entry back later in the same sign-in.
            authContext.Data.Add("AccountName", identityClaim.Value);

            // Asks the server for the "exists" property of this account.
            var args = new Dictionary<string, string>() {
                { "accountName", identityClaim.Value },
                { "names", "exists" }
            };

            Common.Log.AddText("Calling PostDataToServerAsync", true);
            // GetAwaiter().GetResult() blocks this call. A failure surfaces as the original
            // exception, not as an AggregateException.
            var result = Common.AuthenticationServerManager.PostDataToServerAsync("GetUserProperty", args).GetAwaiter().GetResult();

            Common.Log.AddText($"Got result: {result}", true);

            // The comparison is exact and case-sensitive. "True" marks an MFA user, while "true"
            // or "False" do not.
            bool isMfaUser = result.ParseResult() == "True";
            // Shared static that any concurrent sign-in can overwrite.
            Common.isMfaUser = isMfaUser;

            // Keep the MFA status with this sign-in so that later calls of the sequence read their own value.
            authContext.Data["IsMfaUser"] = isMfaUser;

            Common.Log.AddText($"isMfaUser : {isMfaUser}", true);
            Common.Log.AddText($"RequireMFA is disabled : IsAvailableForUser set to true.", true);
            Common.Log.AddLineBlank();
            return true;
        }

        /// <summary>
        /// Only logs diagnostic details and then returns the passcode form. Each logging block has
        /// its own try/catch, so a missing value logs an error line instead of failing the sign-in.
        /// </summary>
        public IAdapterPresentation BeginAuthentication(Claim identityClaim, HttpListenerRequest request, IAuthenticationContext authContext)
        {
            // Override. Returns the form that asks the user for their passcode.
            Common.Log.AddHeader1("BeginAuthentication");

            // Log some info found in the HTTPListenerRequest object to see if we can work out where the request came from.
            try
            {
                Common.Log.AddText("UserHostName : " + request.UserHostName, true);
                Common.Log.AddText("UserHostAddress : " + request.UserHostAddress, true);
                Common.Log.AddText("ServiceName : " + request.ServiceName, true);
                Common.Log.AddText("IsAuthenticated : " + request.IsAuthenticated.ToString(), true);

                Common.Log.AddLineBlank();
            } catch (Exception ex)
            {
                Common.Log.AddText("Request Error : " + ex.Message, true);
            }

            // Log information about the identity claim that was passed in.
            try
            {
                Common.Log.AddText("Issuer : " + identityClaim.Issuer, true);
                Common.Log.AddText("OriginalIssuer : " + identityClaim.OriginalIssuer, true);
                Common.Log.AddText("Subject : " + identityClaim.Subject?.ToString(), true);
                Common.Log.AddLineBlank();
            }
            catch (Exception ex )
            {
                Common.Log.AddText("Request Error 2: " + ex.Message, true);
            }


            if (identityClaim == null)
            {
                Common.Log.AddText("identityClaim is NULL", true);
            }
            else
            {
                try
                {
                    Common.Log.AddText("Global AccountName : " + identityClaim.Value, true);
                    Common.Log.AddText("identityClaim Issuer : " + identityClaim.Issuer, true);
                    Common.Log.AddText("identityClaim Type : " + identityClaim.Type, true);
                    Common.Log.AddText("identityClaim ValueType : " + identityClaim.ValueType, true);
                }
                catch (Exception ex)
                {
                    Common.Log.AddText("Exception raised - IdentityClaim " + ex.Message, true);
                }
            }

            if (identityClaim == null)
            {
                Common.Log.AddText("BeginAuthentication  identityClaim is NULL ", true);
            }
            else
            {
                Common.Log.AddText("Properties Count = " + identityClaim.Properties.Count.ToString(), true);
            }

            try
            {
                // The Properties indexer throws KeyNotFoundException when a key is absent. The
                // catch below turns that into a log line.
                Common.Log.AddText(identityClaim.Properties["upn"], true);
                Common.Log.AddText(identityClaim.Properties["username"], true);
                Common.Log.AddText(identityClaim.Properties["name"], true);
                Common.Log.AddLineBlank();
            }
            catch (Exception ex)
            {
                Common.Log.AddText("Request Error 3: " + ex.Message, true);
            }

            try
            {
                Common.Log.AddText("Issuer : " + request.UserHostAddress, true);
                Common.Log.AddText("UserHostName : " + request.UserHostName, true);
                Common.Log.AddText("ServiceName : " + request.ServiceName, true);
                Common.Log.AddText("IsAuthenticated : " + request.IsAuthenticated.ToString(), true);
                Common.Log.AddText("UserHostAddress : " + request.UserHostAddress, true);

                Common.Log.AddLineBlank();
            }
            catch (Exception ex)
            {
                Common.Log.AddText("Request Error 4: " + ex.Message, true);
            }

            try
            {
                Common.Log.AddText("Lcid : " + authContext.Lcid.ToString(), true);
                Common.Log.AddText("Context : " + authContext?.ToString(), true);
                Common.Log.AddLineBlank();
            }
            catch (Exception ex)
            {
                Common.Log.AddText("Request Error 4: " + ex.Message, true);
            }

            Common.Log.AddText("Returning new instance of MyPresentationForm", true);
            // Passes 0 for the initial form. The error and retry paths pass 1.
            return new MyPresentationForm(0, identityClaim.Value);
        }

        // AD FS calls the OnAuthenticationPipelineLoad method to initialize the authentication provider 
        // with the configuration data for the external authentication provider 
        // from the configuration database.
        public void OnAuthenticationPipelineLoad(IAuthenticationMethodConfigData configData)
        {
            // Override. Initialises logging, the policy and the authentication server manager.
            Common.Log.AddHeader1("OnAuthenticationPipelineLoad");

            try
            {
                Common.Log.AddText("Calling InitialiseLog, InitialisePolicy, InitialiseAsm", true);

                // Log comes first because the other two write to it. InitialiseAsm reads the
                // Policy that InitialisePolicy creates. Each call does nothing once its object
                // already exists, as after the constructor.
                Common.InitialiseLog();
                Common.InitialisePolicy();
                Common.InitialiseAsm();

            }
            catch (Exception ex)
            {
                // Recorded with event id 3849. Pipeline load then continues.
                EventLog.WriteEntry("Fenrirex ADFS Agent", "An unexpected error occurred initialising registry, logging and asm: " + ex.Message, EventLogEntryType.Error, 3849);
            }


            Common.Log.AddText("InitialiseRegistry call complete", true);
        }

        /// <summary>
        /// Only logs. The shared static objects stay in place.
        /// </summary>
        public void OnAuthenticationPipelineUnload()
        {
            // Override. This is a cleanup method that is called when the authentication provider is unloaded.
            Common.Log.AddHeader1("OnAuthenticationPipelineUnload");
        }


        /// <summary>
        /// AD FS calls this with the ExternalAuthenticationException thrown from ValidateProofData.
        /// </summary>
        public IAdapterPresentation OnError(HttpListenerRequest request, ExternalAuthenticationException ex)
        {
            // Override. It is called when we explicitly throw an exception.
            Common.Log.AddHeader1("OnError");
            Common.Log.AddText(ex.ToString(), true);

            // Write an entry in the Windows Event log to inform the administrator that the error occurred:
            EventLog.WriteEntry("Fenrirex ADFS Agent", "An unexpected error occurred creating ADFS claim. " + ex.Message, EventLogEntryType.Error, 3842);

            // Generate an error response page.
            string accountName = (string)ex.Context.Data["AccountName"];

            // The account name comes from the exception's context, where IsAvailableForUser stored
            // it.
            return new MyPresentationForm(1, accountName); // Error condition.
        }


        /// <summary>
        /// Returning null along with claims ends authentication successfully. Returning a form
        /// shows that form to the user again.
        /// </summary>
        public IAdapterPresentation TryEndAuthentication(IAuthenticationContext authContext, IProofData proofData, HttpListenerRequest request, out Claim[] outgoingClaims)
        {
            // Override. It is called when the user submits the form. Validates the answer
            // and returns the authentication method claim on success.
            Common.Log.AddHeader1("TryEndAuthentication");

            // Starts empty, so every path that is not a success hands back no claims.
            outgoingClaims = new Claim[0];

            // Verify the answer before passing back the result through
            if (ValidateProofData(proofData, authContext))
            {
                Common.Log.AddText("Authentication is complete. Returning claim.", true);

                // Set the claim result so that the login will succeed
                outgoingClaims = new Claim[]
                {
                    new Claim("http://schemas.microsoft.com/ws/2008/06/identity/claims/authenticationmethod", "http://schemas.microsoft.com/ws/2012/12/authmethod/otp")
                };

                Common.Log.AddText("New claim created.", true);
                // A null presentation tells AD FS this step has finished.
                return null;
            }

            string accountName = (string)authContext.Data["AccountName"];
            Common.Log.AddText("Authentication not complete - return new instance of IAdapterPresentationForm derived class with accountName " + accountName + ".", true);

            // A failed or empty answer shows the form again in its error/retry form, kind 1.
            return new MyPresentationForm(1, accountName);
        }

        /* *********************************************************************
         * Initialise both the text and Windows Logs, the registry policy Object
         * and the Authentication Server manager objects.
         * ********************************************************************* */
        private void Initialise() 
        {
            // Ensure that the event source in the event viewer is created.
            if (!EventLog.SourceExists("Fenrirex ADFS Agent"))
                EventLog.CreateEventSource("Fenrirex ADFS Agent", "Application");

            // The event source is checked or created just above, so the Event log writes here and
            // in Common have a source to use.
            try
            {
                Common.InitialiseLog();
                Common.InitialisePolicy();
                Common.InitialiseAsm();
            }
            catch (Exception ex)
            {
                // Log something, but continue:
                EventLog.WriteEntry("Fenrirex ADFS Agent", "An unexpected error occurred initialising registry or logging : " + ex.Message, EventLogEntryType.Warning, 3845);
            }
        }

        /// <summary>
        /// Sends the account and passcode to the server and converts the reply into a
        /// LogonReturnCodes value.
        /// </summary>
        private LogonReturnCodes AuthenticateUserOnline(string accountname, string passcode)
        {
            Common.Log.AddHeader2("AuthenticateUserOnline");
            Common.Log.AddText("Received values accountname = " + accountname, true);

            try
            {
                var args = new Dictionary<string, string>()
                {
                    { "accountName", accountname },
                    { "passcode", passcode }
                };

                Common.Log.AddText("Calling PostDataToServerAsync", true);
                var result = Common.AuthenticationServerManager.PostDataToServerAsync("AuthenticateUser", args).GetAwaiter().GetResult();

                Common.Log.AddText($"Got AuthenticateUser result: {result}", true);

                var parsedResult = result.ParseReturnCode();

                Common.Log.AddText($"Got logon return code: {parsedResult}", true);

                return parsedResult;
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Error in AuthenticateUserOnline.{Environment.NewLine}{ex}", true);

                EventLog.WriteEntry("Fenrirex ADFS Agent", "An unexpected error occurred authenticating user " + accountname + ". " + ex.Message, EventLogEntryType.Error, 3841);
                // Any exception, including a server that cannot be reached, becomes
                // ServiceFailures, which ValidateProofData treats as a failed logon.
                return LogonReturnCodes.ServiceFailures;
            }
        }


        /// <summary>
        /// Decides whether the posted answer completes authentication. It may skip the check, throw
        /// to reach OnError, return false for a retry, or return true.
        /// </summary>
        private bool ValidateProofData(IProofData proofData, IAuthenticationContext authContext)
        {

            Common.Log.AddHeader2("ValidateProofData");

            // Defaults to true unless the context holds a real bool. A missing key gives true,
            // false gives false, and the string "False" gives true.
            bool isMfaUser = !authContext.Data.ContainsKey("IsMfaUser") || !(authContext.Data["IsMfaUser"] is bool) || (bool)authContext.Data["IsMfaUser"];

            // The passcode is skipped only when both the policy and the user flag are off. In that
            // case it returns true without contacting the server.
            if (Common.Policy.RequireMFA == false && isMfaUser == false)
            {
                Common.Log.AddText("User is not an MFA user and RequireMFA is Off. Returning True.", true);
                return true;
            }

            // Do we have an answer from the user?
            if (proofData == null || proofData.Properties == null || !proofData.Properties.ContainsKey("ChallengeQuestionAnswer"))
            {
                Common.Log.AddText("proofData is null. No PIN code received.", true);

                // The exception is routed by AD FS to OnError, which shows the error form.
                throw new ExternalAuthenticationException("Error - no answer found", authContext);
            }

            Common.Log.AddText("ActivityId : " + authContext.ActivityId, true);

            // Enumerate properties in proofData.
            Common.Log.AddText("Enumerating proof data properties.", true);

            try
            {
                // Logs only the key names, not the submitted answer.
                foreach (var kv in proofData.Properties)
                {
                    Common.Log.AddText($"Got proof data key: {kv.Key}", true);
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText("Error enumerating proof data: " + ex, true);
            }

            // Enumerate properties in authContext.
            Common.Log.AddText("Enumerating authContext data properties.", true);

            try
            {
                // Logs every key with its value, including AccountName and IsMfaUser.
                foreach (var kv in authContext.Data)
                {
                    Common.Log.AddText($"Got authContext data key: {kv.Key} with value: {kv.Value}", true);
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText("Error enumerating authContext data: " + ex, true);
            }

            if (!authContext.Data.ContainsKey("AccountName"))
            {
                Common.Log.AddText("No account name was found in the authorisation context.", true);
                // Thrown rather than returning false, so the user gets the error form and not a
                // retry.
                throw new ExternalAuthenticationException("No account name was found in the authorisation context.", authContext);
            }

            string accountName = (string)authContext.Data["AccountName"];

            Common.Log.AddLineBlank();

            // An empty account name or empty answer fails here without any server call.
            // TryEndAuthentication then re-shows the form.
            if (accountName == "" || (string)proofData.Properties["ChallengeQuestionAnswer"] == "")
            {
                return false;
            }

            Common.Log.AddText("Calling AuthenticateUserOnline", true);

            LogonReturnCodes retcode = AuthenticateUserOnline(accountName, (string)proofData.Properties["ChallengeQuestionAnswer"]);

            // A supplied next logon string also counts as success.
            if (retcode == LogonReturnCodes.Success || retcode == LogonReturnCodes.NextLogonStringSupplied)
            {
                // Success is also recorded as event 1840 below.
                Common.Log.AddText("PIN code authentication is TRUE", true);
                EventLog.WriteEntry("Fenrirex ADFS Agent", "User " + accountName + " successfully authenticated to ADFS server.", EventLogEntryType.Information, 1840);
                Common.Log.AddText("Authentication complete. ", true);
                return true;
            }

            Common.Log.AddText("PIN code authentication is False", true);

            // Failures are recorded as warning event 2840.
            EventLog.WriteEntry("Fenrirex ADFS Agent", "User " + accountName + " failed to authenticate to ADFS server.", EventLogEntryType.Warning, 2840);

            return false;
        }
    }
}
