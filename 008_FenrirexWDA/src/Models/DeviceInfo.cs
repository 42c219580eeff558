/*
 * One attached authenticator as listed in DevicesMessage, built either empty or from a
 * SecurityKey.
 */
using System;

namespace Fenrirex.WDA.Models;

[Serializable]
public class DeviceInfo
{
    public string Path { get; set; }
    public string ProductString { get; set; }
    public Guid AaGuid { get; set; }

    public DeviceInfo()
    {
    }

    /// <summary>
    /// Copies description and GUID only; Path stays null, so IsWindowsHelloDevice returns false for
    /// such objects.
    /// </summary>
    public DeviceInfo(SecurityKey securityKey)
    {
        ProductString = securityKey.Description;
        AaGuid = securityKey.Guid;
    }

    public override string ToString()
    {
        return "DeviceInfo (" + ProductString + ")";
    }

    public bool IsWindowsHelloDevice()
    {
        return Path == "windows://hello";
    }
}
