/*
 * Pairs an account SID with a password hash; ToString prints only the hash length, so Hash must be
 * non-null when it is logged.
 */
namespace Fenrirex.WDA.Models;

public class CheckPasswordHashMessage
{
    public string Sid { get; set; }
    public byte[] Hash { get; set; }

    public CheckPasswordHashMessage()
    {
    }

    public override string ToString()
    {
        return "CheckPasswordHashMessage (Sid: " + Sid + ", Hash: " + Hash.Length + " bytes)";
    }
}
