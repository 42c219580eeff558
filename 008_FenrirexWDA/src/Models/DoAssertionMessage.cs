/*
 * Request to run an assertion on the device at Path, carrying PIN bytes, relying party, required
 * checks and the credentials allowed. Credentials is rebuilt from the private list on each
 * AddCredential, so an array a caller took earlier does not grow.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace Fenrirex.WDA.Models;

[Serializable]
public class DoAssertionMessage
{
    private List<AssertionCredential> _credentials;
    public string Path { get; set; }
    public bool UseHmacExtension { get; set; }
    public bool RequireUserPresence { get; set; }
    public bool RequireUserVerification { get; set; }
    public FidoCose AlgorithmType { get; set; }
    public byte[] Pin { get; set; }
    public FidoCredentialRp FidoCredentialRp { get; set; }
    public AssertionCredential[] Credentials { get; set; }

    public DoAssertionMessage()
    {
    }

    /// <summary>
    /// AddCredential needs an object built with this constructor, as only it creates the backing
    /// list.
    /// </summary>
    public DoAssertionMessage(string path)
    {
        Path = path;
        _credentials = new List<AssertionCredential>();
        Credentials = new AssertionCredential[0];
    }

    /// <summary>
    /// Example: after two adds, Credentials is a new two-element array copied from the list.
    /// </summary>
    public void AddCredential(AssertionCredential value)
    {
        _credentials.Add(value);
        Credentials = _credentials.ToArray();
    }

    /// <summary>
    /// Decodes the UTF-8 PIN bytes; returns null when no PIN is set.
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
        // Prints one asterisk per PIN byte, so a four-digit ASCII PIN shows as **** and only its
        // length is visible.
        string pin = ((Pin == null) ? "" : new string('*', Pin.Length));
        return "DoAssertionMessage (UseHmacExtension: " + UseHmacExtension + ", AlgorithmType: " + AlgorithmType + ", Pin: " + pin + ")";
    }
}
