// Stand-in for the shell property keys (propkey.h) the credential providers (003, 004) read from
// the logon screen's users, under the namespaces each provider imports.
using System;

namespace Fenrirex.WDA.CredentialProvider.PropertyKeys
{
    public struct PropertyKey
    {
        public PropertyKey(Guid formatId, int propertyId)
        {
            FormatId = formatId;
            PropertyId = propertyId;
        }

        public Guid FormatId { get; }
        public int PropertyId { get; }
    }

    public static class Identity
    {
        /// <summary>
        /// PKEY_Identity_QualifiedUserName, e.g. DOMAIN\user.
        /// </summary>
        public static readonly PropertyKey QualifiedUserName = new PropertyKey(new Guid("DA520E51-F4E9-4739-AC82-02E0A95C9030"), 100);
    }
}

namespace Fenrirex.WDA.FidoCredentialProvider.PropertyKeys
{
    public static class Identity
    {
        public static readonly CredentialProvider.PropertyKeys.PropertyKey QualifiedUserName = CredentialProvider.PropertyKeys.Identity.QualifiedUserName;
    }
}
