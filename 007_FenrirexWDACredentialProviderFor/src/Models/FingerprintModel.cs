/*
 * Property bag for one fingerprint entry in the UI; unlike the other models it has no Enabled or
 * DeviceTypeDescription, and both action flags start false.
 */
namespace Fenrirex.WDA.CredentialProvider.Forms.Models
{
    public class FingerprintModel
    {
        public string Name { get; set; }
        public string Detail { get; set; }
        public string Path { get; set; }
        public string ActionContent { get; set; }
        public string AlternateActionContent { get; set; }
        public bool ShowAction { get; set; } = false;
        public bool ShowAlternateAction { get; set; } = false;
        public string ImageSource { get; set; }
    }
}
