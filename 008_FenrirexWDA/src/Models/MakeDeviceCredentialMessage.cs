/*
 * Request to create a credential on the device at Path, with algorithm, hmac-secret and
 * user-verification choices, exclusions and optional PIN bytes.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace Fenrirex.WDA.Models;

[Serializable]
public class MakeDeviceCredentialMessage
{
    public string Path { get; set; }
    public bool UseHmacExtension { get; set; }
    public bool VerifyUser { get; set; }
    public FidoCose AlgorithmType { get; set; }
    public List<string> ExcludedCredentials { get; set; }
    public byte[] Pin { get; set; }

    public MakeDeviceCredentialMessage()
    {
    }

    public MakeDeviceCredentialMessage(string path)
    {
        Path = path;
    }

    /// <summary>
    /// Copies Path only; flags, exclusions and PIN fall back to defaults, and AlgorithmType to
    /// Unspecified.
    /// </summary>
    public MakeDeviceCredentialMessage(MakeDeviceCredentialMessage source)
    {
        Path = source.Path;
    }

    /// <summary>
    /// Decodes the UTF-8 PIN bytes, or returns null when no PIN was set.
    /// </summary>
    public string GetPin()
    {
        if (Pin == null)
        {
            return null;
        }
        return Encoding.UTF8.GetString(Pin);
    }

    public override string ToString()
    {
        // Masks the PIN as one asterisk per byte, so only its length appears in logs.
        string pin = ((Pin == null) ? "" : new string('*', Pin.Length));
        return "MakeDeviceCredentialMessage (UseHmacExtension: " + UseHmacExtension + ", AlgorithmType: " + AlgorithmType + ", Pin: " + pin + ")";
    }
}
