/*
 * Describes the adapter to AD FS: its admin name, the authentication methods it reports, the
 * languages and localized names it offers, and the one UPN claim it needs from primary
 * authentication. Each property builds and returns a new value on every read. FriendlyNames and
 * Descriptions are keyed by the same two LCIDs that AvailableLcids lists.
 */
using System.Collections.Generic;
using System.Globalization;

using Microsoft.IdentityServer.Web.Authentication.External;

namespace Fenrirex.ADFS.Agent
{
    public class MyMetadata : IAuthenticationAdapterMetadata
    {
        public string AdminName
        {
            // Fixed name for the adapter, returned on every read.
            get { return "Fenrirex ADFS Agent"; }
        }

        /// <summary>
        /// Lists four methods. The otp entry matches the claim value that TryEndAuthentication
        /// issues.
        /// </summary>
        public virtual string[] AuthenticationMethods
        {
            get
            {
                // Authentication methods this adapter reports to AD FS.
                return new string[]
                {
                    "http://schemas.microsoft.com/ws/2012/12/authmethod/otp",
                    "http://schemas.microsoft.com/ws/2012/12/authmethod/multipleauthn",
                    "http://schemas.microsoft.com/ws/2008/06/identity/authenticationmethod/hardwaretoken",
                    "http://schemas.microsoft.com/ws/2008/06/identity/authenticationmethod/unspecified"
                };
            }
        }


        // Supported languages.
        public int[] AvailableLcids
        {
            get
            {
                // The neutral "en" culture and the invariant culture, whose LCID is 127.
                return new int[]
                {
                    new CultureInfo("en").LCID,
                    CultureInfo.InvariantCulture.LCID
                };
            }
        }

        // Adapter identifiers.
        public Dictionary<int, string> FriendlyNames
        {
            get
            {
                // Both languages map to the same English text.
                return new Dictionary<int, string>
                {
                    { new CultureInfo("en").LCID, "Fenrirex Multi-Factor Authentication Agent for ADFS" },
                    { CultureInfo.InvariantCulture.LCID, "Fenrirex Multi-Factor Authentication Agent for ADFS" }
                };
            }
        }

        public Dictionary<int, string> Descriptions
        {
            get
            {
                // Keyed by the same two LCIDs that AvailableLcids advertises.
                return new Dictionary<int, string>
                {
                    { new CultureInfo("en").LCID, "Fenrirex multi-factor authentication agent for ADFS" },
                    { CultureInfo.InvariantCulture.LCID, "Fenrirex multi-factor authentication agent for ADFS" },
                };
            }
        }


        // Identity claim required from primary authentication.
        public string[] IdentityClaims
        {
            get
            {
                // The UPN claim reaches the adapter as identityClaim. Its Value becomes the
                // AccountName stored in the auth context.
                return new[]
                {
                    "http://schemas.xmlsoap.org/ws/2005/05/identity/claims/upn"
                };
            }
        }


        public bool RequiresIdentity
        {
            // True, so AD FS supplies that identity claim to IsAvailableForUser and
            // BeginAuthentication.
            get { return true; }
        }
    }
}
