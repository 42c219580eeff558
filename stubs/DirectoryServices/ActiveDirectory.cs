// Stand-in for System.DirectoryServices.ActiveDirectory (see Ldap.cs): the forest, domain,
// domain controllers, global catalogs and schema of the directory at FENRIREX_LDAP_SERVER, found
// from its RootDSE: global catalogs are the NTDS settings objects with the GC option, domain
// controllers the computer accounts with the server-trust flag, the PDC emulator the owner of the
// domain's PDC role.
using System.Collections;
using System.Collections.Generic;
using Novell.Directory.Ldap;

namespace System.DirectoryServices.ActiveDirectory
{
    internal static class Discovery
    {
        internal static LdapSession Session => LdapSession.Get(LdapSettings.LdapPort, false, null, null);

        internal static string RootDse(string name) => LdapDirectory.RootDseValue(Session, name);

        /// <summary>"DC=corp,DC=example" → "corp.example".</summary>
        internal static string DnsName(string dn)
        {
            var labels = new List<string>();
            foreach (string part in dn.Split(','))
                if (part.Trim().StartsWith("DC=", StringComparison.OrdinalIgnoreCase)) labels.Add(part.Trim().Substring(3));
            return string.Join(".", labels);
        }
    }

    public class Forest
    {
        private Forest() { }

        public static Forest GetCurrentForest() => new Forest();

        /// <summary>
        /// The real method finds catalogs through the domain controller locator. This stub lists
        /// every NTDS settings object with the GC option whose server has a dNSHostName, whether or
        /// not it can be reached.
        /// </summary>
        public GlobalCatalogCollection FindAllDiscoverableGlobalCatalogs()
        {
            var catalogs = new List<GlobalCatalog>();
            foreach (LdapEntry settings in Discovery.Session.Search(Discovery.RootDse("configurationNamingContext"), LdapConnection.SCOPE_SUB,
                "(&(objectClass=nTDSDSA)(options:1.2.840.113556.1.4.803:=1))", new[] { "1.1" }, false))
            {
                LdapEntry server = Discovery.Session.Read(DirectoryEntry.ParentDn(settings.DN), new[] { "dNSHostName" });
                string name = server.getAttribute("dNSHostName")?.StringValue;
                if (name != null) catalogs.Add(new GlobalCatalog(name));
            }
            return new GlobalCatalogCollection(catalogs);
        }
    }

    public class Domain : IDisposable
    {
        private readonly string _dn;

        private Domain(string dn) { _dn = dn; }

        public static Domain GetCurrentDomain() => new Domain(Discovery.RootDse("defaultNamingContext"));

        public void Dispose() { }

        public string Name => Discovery.DnsName(_dn);

        public DomainControllerCollection DomainControllers
        {
            get
            {
                string pdcOwner = Discovery.Session.Read(_dn, new[] { "fSMORoleOwner" }).getAttribute("fSMORoleOwner")?.StringValue;
                var controllers = new List<DomainController>();
                foreach (LdapEntry computer in Discovery.Session.Search(_dn, LdapConnection.SCOPE_SUB,
                    "(&(objectCategory=computer)(userAccountControl:1.2.840.113556.1.4.803:=8192))", new[] { "dNSHostName", "serverReferenceBL" }, false))
                {
                    string server = computer.getAttribute("serverReferenceBL")?.StringValue;
                    bool pdc = server != null && string.Equals(pdcOwner, "CN=NTDS Settings," + server, StringComparison.OrdinalIgnoreCase);
                    controllers.Add(new DomainController(computer.getAttribute("dNSHostName")?.StringValue, this, pdc));
                }
                return new DomainControllerCollection(controllers);
            }
        }
    }

    /// <summary>
    /// The real ActiveDirectoryRole also has SchemaRole, NamingRole, RidRole and
    /// InfrastructureRole. Only PdcRole exists here, with the same value 2.
    /// </summary>
    public enum ActiveDirectoryRole { PdcRole = 2 }

    public class DomainController : IDisposable
    {
        private readonly Domain _domain;
        private readonly bool _pdc;

        internal DomainController(string name, Domain domain, bool pdc)
        {
            Name = name;
            _domain = domain;
            _pdc = pdc;
        }

        public string Name { get; }
        /// <summary>
        /// A GlobalCatalog from FindAllDiscoverableGlobalCatalogs has no domain, so here it reports
        /// the current domain rather than the catalog's own, unlike the real class.
        /// </summary>
        public Domain Domain => _domain ?? Domain.GetCurrentDomain();
        public void Dispose() { }
        /// <summary>
        /// This holds at most the PDC role, while the real collection lists every operations master
        /// role the controller owns.
        /// </summary>
        public ActiveDirectoryRoleCollection Roles => new ActiveDirectoryRoleCollection(_pdc ? new[] { ActiveDirectoryRole.PdcRole } : new ActiveDirectoryRole[0]);
    }

    public class GlobalCatalog : DomainController
    {
        internal GlobalCatalog(string name) : base(name, null, false) { }
    }

    public class ActiveDirectoryRoleCollection : ReadOnlyCollectionBase
    {
        internal ActiveDirectoryRoleCollection(ActiveDirectoryRole[] roles) { InnerList.AddRange(roles); }
        public bool Contains(ActiveDirectoryRole role) => InnerList.Contains(role);
    }

    public class DomainControllerCollection : ReadOnlyCollectionBase
    {
        internal DomainControllerCollection(List<DomainController> controllers) { InnerList.AddRange(controllers); }
    }

    public class GlobalCatalogCollection : ReadOnlyCollectionBase
    {
        internal GlobalCatalogCollection(List<GlobalCatalog> catalogs) { InnerList.AddRange(catalogs); }
    }

    /// <summary>The schema partition: a class's mandatory and optional attributes, with those of its
    /// superclasses and auxiliary classes.</summary>
    public class ActiveDirectorySchema : IDisposable
    {
        private ActiveDirectorySchema() { }

        public static ActiveDirectorySchema GetCurrentSchema() => new ActiveDirectorySchema();

        public ActiveDirectorySchemaClass FindClass(string ldapDisplayName)
        {
            var mandatory = new List<string>();
            var optional = new List<string>();
            var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            var pending = new Queue<string>();
            pending.Enqueue(ldapDisplayName);
            while (pending.Count > 0)
            {
                string name = pending.Dequeue();
                if (!seen.Add(name)) continue;
                List<LdapEntry> found = Discovery.Session.Search(Discovery.RootDse("schemaNamingContext"), LdapConnection.SCOPE_ONE,
                    "(&(objectClass=classSchema)(lDAPDisplayName=" + name + "))",
                    new[] { "subClassOf", "systemAuxiliaryClass", "auxiliaryClass", "systemMustContain", "mustContain", "systemMayContain", "mayContain" }, false);
                if (found.Count == 0)
                {
                    if (name == ldapDisplayName) throw new ActiveDirectoryObjectNotFoundException("The class " + ldapDisplayName + " was not found in the schema.");
                    continue;
                }
                foreach (LdapAttribute attribute in found[0].getAttributeSet())
                    foreach (string value in attribute.StringValueArray)
                        switch (attribute.Name)
                        {
                            case "systemMustContain": case "mustContain": if (!mandatory.Contains(value)) mandatory.Add(value); break;
                            case "systemMayContain": case "mayContain": if (!optional.Contains(value)) optional.Add(value); break;
                            default: pending.Enqueue(value); break;
                        }
            }
            return new ActiveDirectorySchemaClass(mandatory, optional);
        }

        public void Dispose() { }
    }

    public class ActiveDirectorySchemaClass : IDisposable
    {
        internal ActiveDirectorySchemaClass(List<string> mandatory, List<string> optional)
        {
            MandatoryProperties = new ReadOnlyActiveDirectorySchemaPropertyCollection(mandatory);
            OptionalProperties = new ReadOnlyActiveDirectorySchemaPropertyCollection(optional);
        }

        public ReadOnlyActiveDirectorySchemaPropertyCollection MandatoryProperties { get; }
        public ReadOnlyActiveDirectorySchemaPropertyCollection OptionalProperties { get; }

        public void Dispose() { }
    }

    public class ReadOnlyActiveDirectorySchemaPropertyCollection : ReadOnlyCollectionBase
    {
        internal ReadOnlyActiveDirectorySchemaPropertyCollection(List<string> names)
        {
            foreach (string name in names) InnerList.Add(new ActiveDirectorySchemaProperty(name));
        }
    }

    public class ActiveDirectorySchemaProperty
    {
        internal ActiveDirectorySchemaProperty(string name) { Name = name; }
        public string Name { get; }
    }

    public class ActiveDirectoryOperationException : Exception
    {
        public ActiveDirectoryOperationException(string message) : base(message) { }
        public ActiveDirectoryOperationException(string message, Exception inner) : base(message, inner) { }
    }

    public class ActiveDirectoryObjectNotFoundException : Exception
    {
        public ActiveDirectoryObjectNotFoundException(string message) : base(message) { }
    }
}
