namespace Fenrirex.WDA.CredentialProvider.EmbeddedResources
{
    /// <summary>
    /// The messages of the password policy rules (PasswordPolicyResource.resx), looked up by the
    /// rule's key.
    /// </summary>
    public static class PasswordPolicyResource
    {
        public static global::System.Resources.ResourceManager ResourceManager { get; } =
            new global::System.Resources.ResourceManager("Fenrirex.WDA.CredentialProvider.EmbeddedResources.PasswordPolicyResource", typeof(PasswordPolicyResource).Assembly);
    }
}
