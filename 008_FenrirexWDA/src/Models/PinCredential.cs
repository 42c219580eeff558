using System;

namespace Fenrirex.WDA
{
    /// <summary>
    /// What the user typed to unlock a device: its PIN, or a temporary access code.
    /// </summary>
    [Serializable]
    public class PinCredential
    {
        public DeviceType DeviceType { get; set; }
        public string PIN { get; set; }
    }

    public enum DeviceType
    {
        Fido
    }
}
