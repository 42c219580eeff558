/*
 * Static state shared between BrowserLogon and the login window: the caller's inputs, the
 * certificate flag, and the login result or error message that the window writes back.
 */
using System;
using IdentityModel.OidcClient;

namespace Fenrirex.WDA.CredentialProvider.Oidc;

internal static class BrowserState
{
    public static nint Owner { get; set; }
    public static string? ClientId { get; set; }
    public static string? Username { get; set; }
    public static string? Authority { get; set; }
    public static String? Error { get; set; }
    public static string? Title { get; set; }
    public static bool IgnoreCertificateErrors { get; set; }
    public static LoginResult? LoginResult { get; set; }
}
