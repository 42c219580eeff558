/*
 * Fills OidcClient's required browser option without doing any navigation, and InvokeAsync always
 * throws. The window loads the start URL itself and only calls PrepareLoginAsync and
 * ProcessResponseAsync.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using System.Security;

using IdentityModel.OidcClient;
using IdentityModel.OidcClient.Browser;

using IdentityModel.Client;
using System.Security.Principal;
using Common = Fenrirex.WDA.CredentialProvider.Oidc.Common;

namespace Fenrirex.WDA.CredentialProvider.Oidc;

public class EmbeddedBrowser : IBrowser
{
    public Task<BrowserResult> InvokeAsync(BrowserOptions options, CancellationToken cancellationToken = default)
    {
        throw new NotSupportedException();
    }
}
