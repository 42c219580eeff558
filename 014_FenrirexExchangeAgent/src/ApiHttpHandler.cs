/*
 * Serves a small set of plain-text API endpoints, chosen by how the request path ends:
 * getsettings, gettoken, getlogo, getpushlogo/getpushotplogo and dostep. Each branch reads the
 * shared Common.Policy settings, may call the authentication server through
 * Common.AuthenticationServerManager, then writes a JSON or text body and ends the response. The
 * URL-decoded query string, minus its leading '?', is treated as the account name for those server
 * calls and is handed to Push.DoStep. ProxyRequest fetches and unwraps a server result for the
 * gettoken branch. Any exception other than a thread abort is logged, written to the event log and
 * echoed as the body.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Web;
using System.Web.Security;
using Fenrirex.ExchangeAgent.Compatibility;

namespace Fenrirex.ExchangeAgent
{
    /// <summary>
    /// IsReusable is true, so ASP.NET may serve several requests with one instance; the class holds
    /// no fields, and all per-request data stays in locals and the HttpContext.
    /// </summary>
    public class ApiHttpHandler : HttpTaskAsyncHandler
    {
        public override bool IsReusable
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Status 200 and text/plain are set before routing, so every outcome answers 200,
        /// including errors. A path that matches no branch gets an empty body, as does a getlogo
        /// call that skips its inner block.
        /// </summary>
        public override async Task ProcessRequestAsync(HttpContext context)
        {
            Common.Log.AddHeader1("ApiHttpHandler.ProcessRequest");
            context.Response.StatusCode = 200;
            context.Response.ContentType = "text/plain";
            // Only the path is lowercased, so the EndsWith checks below ignore URL casing; the
            // query string keeps its case.
            var path = context.Request.Path.ToLower();
            try
            {
                // The ASHX handler will call GetSetting to retrieve the force 2FA setting (MFA or 2FA only)
                // and also to check if the username is a valid MFA enrolled user.
                string queryString = context.Server.UrlDecode(context.Request.Url.Query);
                // Decoding happens before the '?' is stripped, and the strip runs only when
                // something follows the '?'. For '?jdoe' the result is 'jdoe'; an empty query
                // stays empty, and a string of length one is kept unchanged.
                if (queryString.Length > 1)
                {
                    queryString = queryString.Substring(1);
                }
                if (path.EndsWith("/getsettings"))
                {
                    Common.Log.AddText("Processing getsettings with querystring " + queryString + ".", true, "ProcessRequestAsync");
                    
                    // This is a prefix match: any account name starting with HealthMailbox gets a
                    // fixed reply with every flag false and isHealthMailbox true. That reply has
                    // no authenticationType field, and no server call is made.
                    if (queryString.StartsWith("HealthMailbox"))
                    {
                        // Called by a monitoring system, if it contains the keyword
                        // "HealthMailbox" then return before any further processing
                        Common.Log.AddText("Detected health mailbox from querystring " + queryString + ". No further processing.", true, "ProcessRequestAsync");
                        context.Response.Write("{\"force2Fa\":false, \"isMfaUser\":false, \"hasPassword\":false, \"isHealthMailbox\":true}");
                        context.Response.End();
                        return;
                    }
                    
                    // These JSON literals are held as strings so they can be spliced into the
                    // reply text below; both stay "false" unless a server reply sets them.
                    string isMfaUserJson = "false";
                    string hasPasswordJson = "false";

                    // force2Fa in the reply mirrors DisableDeviceless, not RequireMFA.
                    string disableDeviceless = Common.Policy.DisableDeviceless ? "true" : "false";

                    var userExists = false;

                    var psmOnly = false;
                    // The lookup runs only when MFA is optional or AD passwordless is on. When
                    // RequireMFA is set without passwordless, userExists and psmOnly stay false,
                    // and the user counts as MFA purely by policy.
                    if (!Common.Policy.RequireMFA || Common.Policy.EnableAdPasswordless)
                    {
                        var postData = new Dictionary<string, string>
                        {
                            {"accountName", queryString},
                            {"names", "Exists, PsmOnly"}
                        };
                        Common.Log.AddText("Calling PostDataToServerAsync() for GetUserProperty (Exists, PsmOnly)", true, "ProcessRequestAsync");
                        // Posts the account name and the list of property names under the
                        // GetUserProperty action.
                        var getUserResult = await Common.AuthenticationServerManager.PostDataToServerAsync("GetUserProperty", postData).ConfigureAwait(false);
                        Common.Log.AddText($"Got getUserResult result: {getUserResult}", true, "ProcessRequestAsync");
                        if (getUserResult.Success)
                        {
                            string resultData = getUserResult.ParseResult();
                            Common.Log.AddText("resultData: " + resultData, true, "ProcessRequestAsync");
                            // The reply is read as comma-separated values in the order requested.
                            // For example, 'True,False' gives userExists true and psmOnly false. A
                            // reply without a comma makes index 1 throw, which lands in the catch
                            // below.
                            userExists = (resultData.ToLower().Split(',')[0] == "true");
                            psmOnly = (resultData.ToLower().Split(',')[1] == "true");
                        }
                        else
                        {
                            Common.Log.AddText("getUserResult. Success is false. Setting userExists to false.", true, "ProcessRequestAsync");
                            // A failed call also leaves psmOnly false, so the user is then treated
                            // as MFA only if RequireMFA is set.
                            userExists = false;
                        }

                        Common.Log.AddText($"userExists: {userExists}", true, "ProcessRequestAsync");
                        Common.Log.AddText($"psmOnly: {psmOnly}", true, "ProcessRequestAsync");
                    }

                    //MFA CASES
                    //RequireMFA enabled 
                    //or MFA user

                    if (Common.Policy.RequireMFA || (userExists && !psmOnly))
                    {
                        Common.Log.AddText("RequireMFA is enabled or user exists and is an MFA user. Setting isMfaUserJson to True.", true, "ProcessRequestAsync");
                        isMfaUserJson = "true";
                    }


                    // The vault check needs a user the server confirmed, with passwordless on and
                    // psmOnly off; otherwise hasPassword stays false.
                    if (userExists && Common.Policy.EnableAdPasswordless && !psmOnly)
                    {
                        var postData = new Dictionary<string, string>
                        {
                            {"accountName", queryString},
                            {"names", "PasswordExistsInVault"}
                        };
                        Common.Log.AddText("Calling PostDataToServerAsync() for GetUserProperty (PasswordExistsInVault)", true, "ProcessRequestAsync");
                        var getUserPropertyResult = await Common.AuthenticationServerManager.PostDataToServerAsync("GetUserProperty", postData).ConfigureAwait(false);
                        Common.Log.AddText($"Got GetUserProperty result: {getUserPropertyResult}", true, "ProcessRequestAsync");
                        // This branch tests the status code, not Success. Only OK can set
                        // hasPassword, Forbidden is also written to the event log, and any other
                        // status leaves hasPassword false with no further logging.
                        if (getUserPropertyResult.StatusCode == System.Net.HttpStatusCode.OK)
                        {
                            // Only the exact text 'True' maps to true; any other reply maps to
                            // false.
                            hasPasswordJson = getUserPropertyResult.ParseResult() == "True" ? "true" : "false";
                        }
                        else if (getUserPropertyResult.StatusCode == System.Net.HttpStatusCode.Forbidden)
                        {
                            Common.Log.AddText("Request to check password vault was forbidden by the web service. Check that the local system account or account used by the Exchange worker process has been given appropriate permissions.", true, "ProcessRequestAsync");
                            EventLog.WriteEntry("Fenrirex Exchange Agent", "Request to check the password vault for user " + queryString + ". Check that the local system account or account used by the Exchange worker process has been given appropriate permissions.", EventLogEntryType.Error, 4513);
                        }
                    }

                    // AuthenticationTechnology is inserted as a raw number, so it becomes a JSON
                    // number, and the doubled braces produce literal braces. With technology 1,
                    // DisableDeviceless off, an MFA user and no vault password, the body is
                    // {"authenticationType":1, "force2Fa":false, "isMfaUser":true,
                    // "hasPassword":false, "isHealthMailbox":false}.
                    string json = $"{{\"authenticationType\":{Common.Policy.AuthenticationTechnology}, \"force2Fa\":{disableDeviceless}, \"isMfaUser\":{isMfaUserJson}, \"hasPassword\":{hasPasswordJson}, \"isHealthMailbox\":false}}";
                    Common.Log.AddText("Returning JSON: " + json, true, "ProcessRequestAsync");
                    context.Response.Write(json);
                    context.Response.End();
                }
                else if (path.EndsWith("/gettoken"))
                {
                    Common.Log.AddText("Processing gettoken with querystring " + queryString + ". ", true, "ProcessRequestAsync");

                    // When deviceless sign-in is allowed, the challenge comes from the server and
                    // is passed straight through as the body.
                    if (!Common.Policy.DisableDeviceless)
                    {
                        Common.Log.AddText("DisableDeviceless is disabled. Fetching challenge from .ashx.", true, "ProcessRequestAsync");
                        var useBase64 = true;
                        var productFilter = ApplicationProviderLibraries.PinGrid;
                        // Technology 1 and 2 switch both the product and Base64 off. Any other
                        // value, including 3, keeps PinGrid with Base64.
                        if (Common.Policy.AuthenticationTechnology == 1)
                        {
                            useBase64 = false;
                            productFilter = ApplicationProviderLibraries.PinPhrase;
                        }
                        else if (Common.Policy.AuthenticationTechnology == 2)
                        {
                            useBase64 = false;
                            productFilter = ApplicationProviderLibraries.PinPass;
                        }
                        
                        // The caller's undecoded query, minus its '?', is appended after '&' to
                        // the URL the server manager builds for the chosen product.
                        string uriRelativePathAndQuery = await Common.AuthenticationServerManager.GetTokenUrlAsync(productFilter, false) + "&" + context.Request.Url.Query.TrimStart('?');
                        Common.Log.AddText("Getting data from uriRelativePathAndQuery: " + uriRelativePathAndQuery, true, "ProcessRequestAsync");
                        context.Response.Write(await ProxyRequest(uriRelativePathAndQuery, useBase64).ConfigureAwait(false));
                        context.Response.End();

                    }
                    else
                    {
                        // Here the server sends the token by itself. The result is only logged and
                        // nothing is written, so the caller receives an empty 200 response.
                        Common.Log.AddText("Force2FA is enabled. Calling webservice to send realtime tokens instead.", true, "ProcessRequestAsync");
                        int productId = (int)ApplicationProviderLibraries.PinGrid;
                        if (Common.Policy.AuthenticationTechnology == 1)
                            productId = (int)ApplicationProviderLibraries.PinPhrase;
                        else if (Common.Policy.AuthenticationTechnology == 2)
                            productId = (int)ApplicationProviderLibraries.PinPass;

                        // For example, query '?user=jdoe' with technology 2 gives
                        // 'SendRealTimeTokenbyProduct?user=jdoe&product=' followed by the PinPass
                        // enum value as an integer.
                        string uriRelativePathAndQuery = $"SendRealTimeTokenbyProduct?{context.Request.Url.Query.TrimStart('?')}&product={productId}";
                        Common.Log.AddText("Getting data from uriRelativePathAndQuery: " + uriRelativePathAndQuery, true, "ProcessRequestAsync");
                        var result = await Common.AuthenticationServerManager.GetDataFromServerAsync(uriRelativePathAndQuery).ConfigureAwait(false);
                        Common.Log.AddText($"Got SendRealTimeTokenbyProduct result: {result}", true, "ProcessRequestAsync");
                    }
                }
                
                else if (path.EndsWith("/getlogo"))
                {
                    Common.Log.AddText("Processing getlogo.", true, "ProcessRequestAsync");
                    // A logo is returned only when deviceless sign-in is disabled or technology 3
                    // is set; otherwise the body stays empty.
                    if (Common.Policy.DisableDeviceless || Common.Policy.AuthenticationTechnology == 3)
                    {
                        var resourceFileName = "PINgrid200.png";
                        if (Common.Policy.AuthenticationTechnology == 1)
                            resourceFileName = "PINphrase200.png";
                        else if (Common.Policy.AuthenticationTechnology == 2)
                            resourceFileName = "PINpass200.png";
                        else if (Common.Policy.AuthenticationTechnology == 3)
                            resourceFileName = "pushcrop200.png";
                        // The embedded resource name is the assets namespace prefix plus the
                        // chosen file name, and whatever GetBase64Resource returns becomes the
                        // body.
                        context.Response.Write(Common.GetBase64Resource("Fenrirex.ExchangeAgent.Assets." + resourceFileName));
                        context.Response.End();
                    }
                }
                else if (path.EndsWith("/getpushlogo") || path.EndsWith("/getpushotplogo"))
                {
                    Common.Log.AddText("Processing getpushlogo.", true, "ProcessRequestAsync");
                    var resourceFileName = "pushcrop200.png";
                    if (path.EndsWith("/getpushotplogo"))
                        resourceFileName = "pushotpcrop200.png";
                    context.Response.Write(Common.GetBase64Resource("Fenrirex.ExchangeAgent.Assets." + resourceFileName));
                    context.Response.End();
                }
                else if (path.EndsWith("/dostep"))
                {
                    Common.Log.AddText("Processing dostep.", true, "ProcessRequestAsync");
                    // DoStep writes and ends the response itself and catches all of its own
                    // exceptions, so this branch writes nothing.
                    await Push.DoStep(context, queryString).ConfigureAwait(false);
                }
            }
            catch (Exception ex) when (!(ex is System.Threading.ThreadAbortException)) // Mono's Response.End aborts the request thread here
            {
                Common.Log.AddText($"Unexpected error in ApiHttpHandler.ProcessRequest. {ex}", true, "ProcessRequestAsync");
                EventLog.WriteEntry("Fenrirex Exchange Agent", "Unexpected exception occurred in the Fenrirex Exchange Agent responding to an api request. " + ex.Message, EventLogEntryType.Error, 4508);
                // The exception message becomes the body while status 200 is still set.
                context.Response.Write(ex.Message);
                context.Response.End();
            }
        }

        /// <summary>
        /// Logs the call and returns ParseResult() of the GET result, passing useBase64 through
        /// unchanged. There is no try/catch here, so failures surface in ProcessRequestAsync's
        /// catch.
        /// </summary>
        private async Task<string> ProxyRequest(string uriRelativePathAndQuery, bool useBase64)
        {
            Common.Log.AddHeader2("ApiHttpHandler.ProxyRequest");
            Common.Log.AddText($"Getting data from uriRelativePathAndQuery: {uriRelativePathAndQuery}, useBase64: {useBase64}.", true, "ProxyRequest");
            var result = await Common.AuthenticationServerManager.GetDataFromServerAsync(uriRelativePathAndQuery, useBase64).ConfigureAwait(false);
            Common.Log.AddText($"Got result for proxy request: {result}", true, "ProxyRequest");
            return result.ParseResult();
        }
    }
}
