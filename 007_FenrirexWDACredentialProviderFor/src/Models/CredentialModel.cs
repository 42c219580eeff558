/*
 * Property bag for one credential entry shown in the UI; its members share names with
 * SettingsButton's settings, and Enabled, ShowAction and ShowAlternateAction all start false, so
 * actions stay hidden until set.
 */
namespace Fenrirex.WDA.CredentialProvider.Forms.Models
{
    // Helper class for modelling objects in the UI
    public class CredentialModel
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
    }
}
