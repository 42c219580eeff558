/*
 * Drives a multi-step sign-in posted as JSON to dostep. The blank first step checks the password
 * unless AD passwordless is on, then returns the password and account name sealed with
 * MachineKey.Protect. The push step unseals them and starts a push approval; when it is accepted,
 * a sealed hash goes back for the 'submit' step. The client carries state between calls in
 * flowStep, flowStepUser and flowStepData. GetSession and SetUpdateSession keep a per-account
 * cookie that maps a protected account GUID to a protected random key, and GetSession's result
 * decides between push and 'otc'.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Web;
using System.Web.Security;
using Fenrirex.ExchangeAgent.Compatibility;
using System.Web.Script.Serialization;

namespace Fenrirex.ExchangeAgent
{
    public static class Push
    {
        /// <summary>
        /// Expects the account name from the query string and a JSON body with flowStep,
        /// flowStepUser and flowStepData; a missing key throws KeyNotFoundException. Every
        /// exception is caught at the bottom, logged and written to the event log, but no body is
        /// written there.
        /// </summary>
        public static async Task DoStep(HttpContext context, string queryString)
        {
            try
            {
                // Server calls here use this query-string name, not the client-sent flowStepUser,
                // which is only compared against it.
                string accountName = queryString;

                //read the JSON packet from the client
                byte[] b = new byte[context.Request.InputStream.Length];
                // Reads the body into a buffer sized by the stream length, then rewinds the stream
                // so later readers start from the beginning.
                context.Request.InputStream.Read(b, 0, b.Length);
                context.Request.InputStream.Position = 0;
                // UTF32Encoding.UTF8 is the static Encoding.UTF8 inherited through Encoding, so
                // the body is decoded as UTF-8.
                string jsonStr = UTF32Encoding.UTF8.GetString(b);

                //convert the JSON to a Dictionary object
                JavaScriptSerializer ser = new JavaScriptSerializer();
                // A JSON object deserializes to Dictionary<string, object>; a top-level array or
                // scalar makes this cast throw.
                var formData = (Dictionary<string, object>)ser.DeserializeObject(jsonStr);

                //get data from the JSON Dictionary
                string flowStep = formData["flowStep"].ToString();
                string flowStepUser = formData["flowStepUser"].ToString();
                string flowStepData = formData["flowStepData"].ToString();

                //default output dave in case of error
                string outputFlowStep = flowStep;
                string outputFlowStepUser = flowStepUser;
                string outputFlowStepData = flowStepData;
                
                string result = "";

                Common.Log.AddText("Got flowStep: " + flowStep + ", flowStepUser: " + flowStepUser, true, "DoStep");

                // One request fetches all four properties, and the index reads below depend on the
                // reply following this names order.
                var postDataForProperty = new Dictionary<string, string>
                {
                    {"accountName", accountName},
                    {"names", "AccountGuid,HasPushDevices,PushEnabled,PushThrottled"}
                };
                Common.Log.AddText("Calling PostDataToServerAsync() for GetUserProperty (AccountGuid,HasPushDevices,PushEnabled,PushThrottled)", true, "DoStep");
                var ServerResult = await Common.AuthenticationServerManager.PostDataToServerAsync("GetUserProperty", postDataForProperty).ConfigureAwait(false);
                Common.Log.AddText($"Got GetUserProperty result: {ServerResult}", true, "DoStep");
                // For example, '<guid>,True,True,False' gives push devices, push enabled and not
                // throttled. Each flag must be exactly 'True' to count, and a short reply makes an
                // index throw.
                var resultArr = ServerResult.ParseResult().Split(',');
                string userAccountGuid = resultArr[0];
                bool hasPushDevices = (resultArr[1] == "True");
                bool isPushEnabled = (resultArr[2] == "True");
                bool isPushThrottled = (resultArr[3] == "True");

                Common.Log.AddText("GetUserProperty userAccountGuid " + userAccountGuid, true, "DoStep");
                Common.Log.AddText($"GetUserProperty hasPushDevices {hasPushDevices}", true, "DoStep");
                Common.Log.AddText($"GetUserProperty isPushAllowed {isPushEnabled}", true, "DoStep");
                Common.Log.AddText($"GetUserProperty isPushThrottled {isPushThrottled}", true, "DoStep");

                // GetSession returns null for a missing cookie, no matching entry or any error,
                // and hasSession is just that null test; the key bytes are not otherwise used
                // here.
                byte[] sessionBytes = GetSession(context, userAccountGuid);
                bool hasSession = sessionBytes != null;

                // This check runs before any step, so an account without push devices gets an
                // error reply with all flow fields cleared, whatever step the client was on.
                if (!hasPushDevices)
                {
                    Common.Log.AddText("No push devices found.", true, "DoStep");
                    result = "{\"flowError\":\"No devices\", \"flowStep\":\"\", \"flowStepUser\":\"\", \"flowStepData\":\"\"}";
                    Common.Log.AddText("Returning JSON: " + result, true, "DoStep");
                    context.Response.Write(result);
                    context.Response.End();
                    return;
                }

                // A blank flowStep marks the first call, where flowStepData holds the password as
                // typed.
                if (flowStep == "")
                {
                    Common.Log.AddText("flowStep is blank.", true, "DoStep");
                    Common.Log.AddText("flowStepData supplied = " + !string.IsNullOrEmpty(flowStepData) + ".", true, "DoStep");
                    Common.Log.AddText($"Common.Policy.EnableAdPasswordless = {Common.Policy.EnableAdPasswordless}.", true, "DoStep");
                    // With AD passwordless on, no password check runs, and whatever flowStepData
                    // holds is sealed below unchanged.
                    if (!Common.Policy.EnableAdPasswordless)
                    {
                        Common.Log.AddText("Validating password.", true, "DoStep");

                        var postDataForValidate = new Dictionary<string, string>
                        {
                            {"accountName", accountName},
                            {"password", flowStepData}
                        };
                        Common.Log.AddText("Calling PostDataToServerAsync() for ValidateAdPassword", true, "DoStep");
                        var validateResult = await Common.AuthenticationServerManager.PostDataToServerAsync("ValidateAdPassword", postDataForValidate).ConfigureAwait(false);
                        Common.Log.AddText($"Got ValidateAdPassword result: {validateResult}", true, "DoStep");
                        Common.Log.AddText("ParseResult = " + validateResult.ParseResult(), true, "DoStep");
                        // Any parsed reply other than exactly 'true' counts as a wrong password,
                        // including error replies.
                        if (validateResult.ParseResult() != "true")
                        {
                            Common.Log.AddText("Password not valid.", true, "DoStep");
                            result = "{\"flowError\":\"Invalid user or password\", \"flowStep\":\"\", \"flowStepUser\":\"\", \"flowStepData\":\"\"}";
                            Common.Log.AddText("Returning JSON: " + result, true, "DoStep");
                            context.Response.Write(result);
                            context.Response.End();
                            return;
                        }
                    }
                    //the browser is known at the user's next sign-in; this one goes by the session found above
                    SetUpdateSession(context, userAccountGuid);
 
                    // The 'password' purpose must match the one given to Unprotect in the push
                    // step, because data protected under one purpose will not unprotect under
                    // another. UrlTokenEncode yields URL-safe Base64.
                    Common.Log.AddText("Remembering the password for future use.", true, "DoStep");
                    //encode the password in byte[] format for encryption
                    byte[] flowStepDataBytes = MachineKey.Protect(Encoding.UTF8.GetBytes(flowStepData), "password");
                    //encode as Base-64 to transfer
                    outputFlowStepData = HttpServerUtility.UrlTokenEncode(flowStepDataBytes);
                    Common.Log.AddText("outputFlowStepData = " + outputFlowStepData, true, "DoStep");


                    //encode the account name in byte[] format for encryption
                    byte[] outputFlowStepUserBytes = MachineKey.Protect(Encoding.UTF8.GetBytes(accountName), "username");
                    //encode as Base-64 to transfer
                    outputFlowStepUser = HttpServerUtility.UrlTokenEncode(outputFlowStepUserBytes);
                    // The name is sealed under its own 'username' purpose and is compared with the
                    // query-string account in the push step.
                    Common.Log.AddText("outputFlowStepUser = " + outputFlowStepUser, true, "DoStep");

                    Common.Log.AddText($"hasSession = {hasSession}", true, "DoStep");
                    Common.Log.AddText($"isPushEnabled = {isPushEnabled}", true, "DoStep");
                    Common.Log.AddText($"isPushThrottled = {isPushThrottled}", true, "DoStep");
                    // Push is offered only when this request already carried a session cookie for
                    // the account, push is enabled and push is not throttled; otherwise the next
                    // step is 'otc'.
                    if (hasSession && isPushEnabled && !isPushThrottled)
                    {
                        //go next to push step
                        outputFlowStep = "push";
                    }
                    else
                    {
                        //go next to TOTP step
                        outputFlowStep = "otc";
                    }
                }
                else if (flowStep == "push")
                {
                    Common.Log.AddText("Processing push step.", true, "DoStep");

                    // UserHostAddress is the address of the direct peer as the server sees it.
                    string userIp = context.Request.UserHostAddress;

                    Common.Log.AddText("Got Ip Address: " + userIp + ".", true, "DoStep");

                    //decode flowStepUser
                    byte[] flowStepUserBytes1= MachineKey.Unprotect(HttpServerUtility.UrlTokenDecode(flowStepUser), "username");
                    //convert to string
                    string flowStepUser2 = Encoding.UTF8.GetString(flowStepUserBytes1);

                    Common.Log.AddText("Got decrypted username: " + flowStepUser2 + ".", true, "DoStep");

                    // The name sealed in the first step must equal this request's account name. A
                    // mismatch throws, as does Unprotect on altered or wrong-purpose data, and
                    // both end in the catch below with no body written.
                    if (flowStepUser2 != accountName)
                        throw new ApplicationException("Account name does not match supplied user name.");

                    //decode flowStepData
                    byte[] flowStepDataBytes2 = MachineKey.Unprotect(HttpServerUtility.UrlTokenDecode(flowStepData), "password");
                    //convert to string
                    string password = Encoding.UTF8.GetString(flowStepDataBytes2);

                    Common.Log.AddText("Got decrypted password.", true, "DoStep");

                    Common.Log.AddText("pushAccountName: " + flowStepUser2, true, "DoStep");
                    Common.Log.AddText("userAgent: " + context.Request.UserAgent, true, "DoStep");
                    Common.Log.AddText("Host: " + context.Request.Url.Host, true, "DoStep");
                    Common.Log.AddText("OutlookWebAccessIconUrl: https://download.vendor.example/appicons/exchange-owa.png", true, "DoStep");
                    Common.Log.AddText("ipAddress: " + userIp, true, "DoStep");

                    Common.Log.AddText("Building pushData dictionary", true, "DoStep");
                    // description and iconUrl are fixed values, and transactionData and client are
                    // sent empty.
                    Dictionary<string, string> pushPostData = new Dictionary<string, string> {
                        {"accountName", flowStepUser2},
                        {"transactionData", ""},
                        {"description", "Outlook Web Access"},
                        {"userAgent", context.Request.UserAgent},
                        {"client", ""},
                        {"host", context.Request.Url.Host},
                        {"iconUrl", "https://download.vendor.example/appicons/exchange-owa.png"},
                        {"clientIpAddress", userIp}
                    };

                    Common.Log.AddText("pushData loaded. Loading accountValues.", true, "DoStep");
                    Common.GetAccountNameAndDomain(flowStepUser2);

                    Common.Log.AddText("Calling PostDataToServerAsync() for StartPushAuthentication in anonymous mode.", true, "DoStep");
                    // Only this call passes a timeout, three minutes as TimeSpan(hours, minutes,
                    // seconds).
                    Compatibility.ServerResponse pushLogonResult = await Common.AuthenticationServerManager.PostDataToServerAsync("StartPushAuthentication", pushPostData, new TimeSpan(0, 3, 0)).ConfigureAwait(false);
                    Common.Log.AddText($"Got StartPushAuthentication result: {pushLogonResult}", true, "DoStep");

                    // On a failed call the client is moved to 'otc'. outputFlowStepUser and
                    // outputFlowStepData still hold the sealed values it sent, so the client keeps
                    // them.
                    if (!pushLogonResult.Success)
                    {
                        Common.Log.AddText($"Push not successful. Status code: {pushLogonResult.StatusCode}", true, "DoStep");

                        //return error
                        result = "{\"flowError\":\"Push was not successful\", \"flowStep\":\"otc\", \"flowStepUser\":\"" + outputFlowStepUser + "\", \"flowStepData\":\"" + outputFlowStepData + "\"}";
                        Common.Log.AddText("Returning JSON: " + result, true, "DoStep");
                        context.Response.Write(result);
                        context.Response.End();
                        return;
                    }

                    // The reply is 'code,hash'. The code must parse as a PushLogonReturnCodes name
                    // or value, or Enum.Parse throws, and the second part becomes base64Hash.
                    var pushResults = pushLogonResult.ParseResult().Split(',');
                    Core.PushLogonReturnCodes pushLogonReturnCodes = (Core.PushLogonReturnCodes)Enum.Parse(typeof(Core.PushLogonReturnCodes), pushResults[0]);
                    string base64Hash = pushResults[1];

                    // On Accept the hash is sealed under the 'otc' purpose and the client moves to
                    // 'submit'; flowStepUser keeps the sealed name it sent.
                    if (pushLogonReturnCodes == Core.PushLogonReturnCodes.Accept)
                    {
                        //encode the hash in byte[] format for encryption
                        byte[] flowStepDataBytes = MachineKey.Protect(Encoding.UTF8.GetBytes(base64Hash), "otc");
                        //encode as Base-64 to transfer
                        outputFlowStepData = HttpServerUtility.UrlTokenEncode(flowStepDataBytes);

                        //go next to submit TOTP step
                        outputFlowStep = "submit";
                    }
                    else
                    {
                        // Any code other than Accept resets the flow, with every field cleared.
                        Common.Log.AddText($"Push not accepted. Push return code: {pushLogonReturnCodes}", true, "DoStep");
                        
                        //return error
                        result = "{\"flowError\":\"Invalid password\", \"flowStep\":\"\", \"flowStepUser\":\"\", \"flowStepData\":\"\"}";
                        Common.Log.AddText("Returning JSON: " + result, true, "DoStep");
                        context.Response.Write(result);
                        context.Response.End();
                        return;
                    }
                }
                // Reached by a blank step that passed, an accepted push, or any other flowStep
                // value. An unrecognised step skips both branches and echoes the client's three
                // values back with no error.
                result = "{\"flowError\":\"\", \"flowStep\":\"" + outputFlowStep + "\", \"flowStepUser\":\"" + outputFlowStepUser + "\", \"flowStepData\":\"" + outputFlowStepData + "\"}";
                Common.Log.AddText("Returning successful step JSON: " + result, true, "DoStep");
                context.Response.Write(result);
                context.Response.End();
            }
            catch (Exception ex)
            {
                // Unlike the early returns, this catch writes no body.
                Common.Log.AddText($"Exception in DoStep.{Environment.NewLine}{ex}", true, "DoStep");
                EventLog.WriteEntry("Fenrirex Exchange Agent", $"Unexpected error in Exchange Agent processing a push step. {ex}", EventLogEntryType.Error, 4521);
            }
        }

        /// <summary>
        /// Looks up this account's entry in the 'signal-sessions-&lt;guid&gt;' cookie, where each
        /// subkey is a protected account GUID and each value a protected session key, both under
        /// the 'sessionId' purpose. Returns the unprotected key of the first subkey whose GUID
        /// bytes match. Returns null when the cookie is absent, nothing matches or any error
        /// occurs; a userAccountGuid that is not a GUID throws FormatException, which the last
        /// catch logs.
        /// </summary>
        public static byte[] GetSession(HttpContext context, string userAccountGuid)
        {
            Common.Log.AddHeader2("GetSession");
            Common.Log.AddText("userAccountGuid: " + userAccountGuid, true, "GetSession");
            try
            {
                Common.Log.AddText("Retrieving userAccountGuid", true, "GetSession");
                var guidBytes = new Guid(userAccountGuid);
                var userBytes = guidBytes.ToByteArray();
                Common.Log.AddText($"userBytes len: {userBytes.Length}", true, "GetSession");
                // Get session
                var cookie = context.Request.Cookies["signal-sessions-" + userAccountGuid];
                if (cookie == null || cookie.Values == null)
                {
                    Common.Log.AddText("Cookie is NULL. Returning.", true, "GetSession");
                    return null;
                }
                Common.Log.AddText($"cookie: {cookie}", true, "GetSession");
                // Subkeys holding another GUID are skipped; one that cannot be unprotected throws
                // and ends the loop in the catch.
                foreach (var key in cookie.Values.AllKeys)
                {
                    //convert key string to base-64
                    Common.Log.AddText("Getting decrypt key.", true, "GetSession");
                    var userEncryptedBytes = HttpServerUtility.UrlTokenDecode(key);
                    Common.Log.AddText($"userEncryptedBytes len: {userEncryptedBytes.Length}", true, "GetSession");
                    var userKeyBytes = MachineKey.Unprotect(userEncryptedBytes, "sessionId");
                    Common.Log.AddText($"userKeyBytes len: {userKeyBytes.Length}", true, "GetSession");
                    if (userBytes.SequenceEqual(userKeyBytes))
                    {
                        //match
                        Common.Log.AddText("userBytes equals userKeyBytes.", true, "GetSession");
                        return MachineKey.Unprotect(HttpServerUtility.UrlTokenDecode(cookie.Values[key]), "sessionId");
                    }
                }
            }
            catch (System.Security.Cryptography.CryptographicException ex)
            {
                // A cryptographic failure, such as a cookie sealed under a different machine key,
                // expires the whole cookie by sending it back dated one day in the past, then
                // falls through to return null.
                Common.Log.AddText($"GetSession crytographic exception. Deleting session cookie.{Environment.NewLine}{ex}", true, "GetSession");
                var cookie = context.Request.Cookies["signal-sessions-" + userAccountGuid];
                if (cookie == null || cookie.Values == null)
                {
                    Common.Log.AddText("Cookie is NULL. Returning.", true, "GetSession");
                    return null;
                }
                Common.Log.AddText("Setting cookie expiry date to expired.", true, "GetSession");
                cookie.Expires = DateTime.Now.AddDays(-1);
                context.Response.SetCookie(cookie);
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"GetSession exception.{Environment.NewLine}{ex}", true, "GetSession");
            }
            return null;
        }

        /// <summary>
        /// Creates or refreshes this account's session cookie and returns the raw session key. A
        /// new cookie gets a fresh 16-byte random key and lasts 180 days. A matching existing entry
        /// is re-sent with a 30-day expiry. Returns null on any error, or when the cookie exists
        /// but has no entry for this account, in which case nothing is added.
        /// </summary>
        public static byte[] SetUpdateSession(HttpContext context, string userAccountGuid)
        {
            Common.Log.AddHeader2("SetSession");
            Common.Log.AddText("userAccountGuid: " + userAccountGuid, true, "SetUpdateSession");
            try
            {
                var guidBytes = new Guid(userAccountGuid);
                var userBytes = guidBytes.ToByteArray();
                var cookie = context.Request.Cookies["signal-sessions-" + userAccountGuid];
                if (cookie == null || cookie.Values == null)
                {
                    //user doesn't have sessions. Create.
                    var cookieKey = HttpServerUtility.UrlTokenEncode(MachineKey.Protect(userBytes, "sessionId"));
                    var sessionKey = SymmetricCrypto.GetRandomBytes(16);
                    var encryptedSessionKey = HttpServerUtility.UrlTokenEncode(MachineKey.Protect(sessionKey, "sessionId"));
                    cookie = new HttpCookie("signal-sessions-" + userAccountGuid)
                    {
                        Path = "/; SameSite=Strict", // Mono's HttpCookie has no SameSite: the attribute follows the path in the header
                        HttpOnly = true,
                        Expires = DateTime.Now.AddDays(180)
                    };
                    cookie.Values.Add(cookieKey, encryptedSessionKey);
                    context.Response.SetCookie(cookie);
                    return sessionKey;
                }
                else
                {
                    //look for existing session.
                    foreach (var key in cookie.Values.AllKeys)
                    {
                        var userKeyBytes = MachineKey.Unprotect(HttpServerUtility.UrlTokenDecode(key), "sessionId");
                        if (userBytes.SequenceEqual(userKeyBytes))
                        {
                            // A refresh sets expiry to 30 days from now, shorter than the 180 days
                            // a new cookie gets.
                            cookie.Expires = DateTime.Now.AddDays(30);
                            context.Response.SetCookie(cookie);
                            return MachineKey.Unprotect(HttpServerUtility.UrlTokenDecode(cookie.Values[key]), "sessionId");
                        }
                    }
                }
            }
            catch (System.Security.Cryptography.CryptographicException ex)
            {
                // The request cookie is re-sent dated one day back so the browser drops it, then
                // the method returns null.
                Common.Log.AddText($"SetUpdateSession crytographic exception. Deleting session cookie.{Environment.NewLine}{ex}", true, "SetUpdateSession");
                //delete session
                var cookie = context.Request.Cookies["signal-sessions-" + userAccountGuid];
                cookie.Expires = DateTime.Now.AddDays(-1);
                context.Response.SetCookie(cookie);
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"SetUpdateSession exception.{Environment.NewLine}{ex}", true, "SetUpdateSession");
            }
            return null;
        }
        
    }
}
