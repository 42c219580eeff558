/*
 * COSE algorithm numbers naming the signing or key-agreement algorithm of a FIDO credential.
 */
namespace Fenrirex.WDA;

public enum FidoCose
{
    Unspecified = 0,
    ES256 = -7,
    EDDSA = -8,
    ECDH_ES256 = -25,
    RS256 = -257,
    RS1 = -65536
}
