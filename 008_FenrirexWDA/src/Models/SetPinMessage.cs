/*
 * Request to set or change the PIN of the device at Path, with the old and new PIN as strings.
 */
using System;

namespace Fenrirex.WDA.Models;

[Serializable]
public class SetPinMessage
{
    public string Path { get; set; }
    public string OldPin { get; set; }
    public string NewPin { get; set; }

    public SetPinMessage()
    {
    }

    public SetPinMessage(string path)
    {
        Path = path;
    }

    /// <summary>
    /// The copy keeps Path only and never the PINs.
    /// </summary>
    public SetPinMessage(SetPinMessage source)
    {
        Path = source.Path;
    }

    public override string ToString()
    {
        // Masks by character count, unlike the byte-count masks on PIN byte arrays; a null PIN
        // prints as empty.
        string oldPin = ((OldPin == null) ? "" : new string('*', OldPin.Length));
        string newPin = ((NewPin == null) ? "" : new string('*', NewPin.Length));
        return "SetPinMessage (OldPin: " + oldPin + ", newPin " + newPin + ")";
    }
}
