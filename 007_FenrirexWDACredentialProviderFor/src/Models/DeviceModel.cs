/*
 * Property bag for one device entry in the UI, with the same members as CredentialModel plus a
 * RegistrationType; Enabled and both action flags start false, so a new instance offers no actions
 * until a caller sets them.
 */
namespace Fenrirex.WDA.CredentialProvider.Forms.Models
{
    // Helper class for modelling objects in the UI
    public class DeviceModel
    {
        public string Name { get; set; }
        public string Path { get; set; }
        public string Detail { get; set; }
        public string ActionContent { get; set; }
        public bool Enabled { get; set; } = false;
        public string DeviceTypeDescription { get; set; }
        public string AlternateActionContent { get; set; }
        public bool ShowAction { get; set; } = false;
        public bool ShowAlternateAction { get; set; } = false;
        public string ImageSource { get; set; }
        public TokenRegistrationType RegistrationType { get; set; }
    }
}
