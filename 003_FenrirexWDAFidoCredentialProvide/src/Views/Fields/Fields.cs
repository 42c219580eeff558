namespace Fenrirex.WDA.FidoCredentialProvider.Views.Fields
{
    /// <summary>
    /// An edit field, whose value is the text on it.
    /// </summary>
    public class TextboxField : CredentialField
    {
        public new string Value
        {
            get => (string)base.Value;
            set => base.Value = value;
        }
    }

    /// <summary>
    /// A password field, whose value is the text on it.
    /// </summary>
    public class PasswordField : CredentialField
    {
        public new string Value
        {
            get => (string)base.Value;
            set => base.Value = value;
        }
    }
}
