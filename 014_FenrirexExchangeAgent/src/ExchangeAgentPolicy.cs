using System;
using Microsoft.Win32;

namespace Fenrirex.ExchangeAgent
{
    /// <summary>
    /// The Exchange Agent's options, read once from its registry policy key.
    /// </summary>
    public class ExchangeAgentPolicy
    {
        private const string PolicyRegistryKeyPath = @"SOFTWARE\Policies\Fenrirex\Exchange Agent";

        // Send a real-time token to the user instead of showing a deviceless challenge.
        public bool DisableDeviceless;
        // Require a passcode from every user, not only from users flagged for MFA.
        public bool RequireMFA;
        // Users may sign in without their AD password; the server's vault holds it.
        public bool EnableAdPasswordless;
        // 0 PINgrid, 1 PINphrase, 2 PINpass, 3 push.
        public int AuthenticationTechnology;

        public ExchangeAgentPolicy()
        {
            Registry registry = new Registry(PolicyRegistryKeyPath);
            DisableDeviceless = Convert.ToBoolean(registry.GetValue("DisableDeviceless", RegistryValueKind.DWord, 0));
            RequireMFA = Convert.ToBoolean(registry.GetValue("RequireMFA", RegistryValueKind.DWord, 0));
            EnableAdPasswordless = Convert.ToBoolean(registry.GetValue("EnableAdPasswordless", RegistryValueKind.DWord, 0));
            AuthenticationTechnology = Convert.ToInt32(registry.GetValue("AuthenticationTechnology", RegistryValueKind.DWord, 0));
            Common.Log.AddText($"Policy DisableDeviceless: {DisableDeviceless}, RequireMFA: {RequireMFA}, EnableAdPasswordless: {EnableAdPasswordless}, AuthenticationTechnology: {AuthenticationTechnology}", true, "ExchangeAgentPolicy");
        }
    }
}
