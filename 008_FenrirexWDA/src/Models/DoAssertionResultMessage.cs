/*
 * Outcome of an assertion: validity, any hmac-secret output, an encrypted password and the
 * assertion detail.
 */
using System;

namespace Fenrirex.WDA.Models;

[Serializable]
public class DoAssertionResultMessage
{
    public byte[] HmacSecret { get; set; }
    public string EncryptedPassword { get; set; }
    public bool Valid { get; set; }
    public AssertionDetail AssertionDetail { get; set; }

    public DoAssertionResultMessage()
    {
    }

    public override string ToString()
    {
        // Logs only sizes and presence, never the secret or password text; AssertionDetail is a
        // struct, so its ToString never meets null.
        string hmacSecret = ((HmacSecret == null) ? "null" : (HmacSecret.Length + " bytes"));
        string encPass = ((EncryptedPassword != null) ? "(string)" : "null");
        return "DoAssertionResultMessage (Valid: " + Valid + ", HmacSecret: " + hmacSecret + ", EncryptedPassword: " + encPass + ", " + AssertionDetail.ToString() + ")";
    }
}
