// Stand-in for System.DirectoryServices (see Ldap.cs): DirectoryEntry, its children and its
// property cache. Properties are read on first use ("*"), changed in the cache and written by
// CommitChanges: Add appends values, Remove deletes them, anything else replaces the attribute.
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using Novell.Directory.Ldap;

namespace System.DirectoryServices
{
    public class DirectoryEntry : IDisposable
    {
        private string _path;
        private AdsPath _adsPath = new AdsPath();
        private string _dn;
        private string _newClass;
        private PropertyCollection _properties;
        private ActiveDirectorySecurity _security;

        public DirectoryEntry(string path) : this(path, null, null, AuthenticationTypes.Secure) { }

        public DirectoryEntry(string path, string username, string password, AuthenticationTypes authenticationType)
        {
            Path = path;
            Username = username;
            Password = password;
            AuthenticationType = authenticationType;
        }

        /// <summary>Wraps an entry that Invoke("Members") handed out.</summary>
        public DirectoryEntry(object adsObject) : this(((DirectoryEntry)adsObject).Path, ((DirectoryEntry)adsObject).Username,
            ((DirectoryEntry)adsObject).Password, ((DirectoryEntry)adsObject).AuthenticationType)
        {
            // The real constructor wraps any native ADSI object. This one takes only a
            // DirectoryEntry; any other object fails the cast with InvalidCastException.
            _dn = ((DirectoryEntry)adsObject)._dn;
        }

        public string Path
        {
            get => _path;
            // The setter is private here, so callers cannot reassign Path as they can with the
            // real class's public setter.
            private set
            {
                _path = value;
                _adsPath = AdsPath.Parse(value);
                _dn = null;
                _properties = null;
                _security = null;
            }
        }

        /// <summary>
        /// Username, Password and AuthenticationType are internal here; in the real class they are
        /// public read-write properties.
        /// </summary>
        internal string Username { get; set; }
        internal string Password { get; set; }
        internal AuthenticationTypes AuthenticationType { get; set; }

        internal LdapSession Session => LdapSession.Get(_adsPath.IsGlobalCatalog ? LdapSettings.GlobalCatalogPort : LdapSettings.LdapPort, false, Username, Password);
        private LdapSession SecureSession => LdapSession.Get(LdapSettings.LdapsPort, true, Username, Password);
        private bool IsNew => _newClass != null;

        /// <summary>The entry's DN: the root of the domain for "LDAP://server", looked up for WinNT names.</summary>
        internal string Dn
        {
            get
            {
                if (_dn == null)
                {
                    if (_adsPath.IsWinNT)
                        _dn = _adsPath.AccountClass == "computer" ? "" : FindAccount(_adsPath.AccountName, null) ?? throw LdapErrors.NoSuchObject();
                    else if (_adsPath.IsRootDse) _dn = "";
                    else if (_adsPath.Dn.Length == 0 && !_adsPath.IsGlobalCatalog) _dn = LdapDirectory.RootDseValue(Session, "defaultNamingContext");
                    else _dn = _adsPath.Dn;
                }
                return _dn;
            }
        }

        public string Name
        {
            get
            {
                if (_adsPath.IsWinNT) return _adsPath.AccountName;
                string dn = Dn;
                return dn.Substring(0, RdnEnd(dn));
            }
        }

        public DirectoryEntry Parent => Clone(ParentDn(Dn));

        public DirectoryEntries Children => new DirectoryEntries(this);

        public string SchemaClassName
        {
            get
            {
                if (IsNew) return _newClass;
                if (_adsPath.IsWinNT) return _adsPath.AccountClass;
                PropertyValueCollection classes = Properties["objectClass"];
                return classes.Count == 0 ? null : (string)classes[classes.Count - 1];
            }
        }

        public Guid Guid => new Guid((byte[])Properties["objectGUID"].Value);

        /// <summary>Binds with the entry's account and reads the entry, as ADSI's bind does.</summary>
        public object NativeObject
        {
            get
            {
                if (IsNew) return this;
                if (Username != null) Session.Rebind();
                Load(new[] { "objectClass" }, _properties != null);
                return this;
            }
        }

        public PropertyCollection Properties
        {
            get
            {
                if (_properties == null)
                {
                    if (IsNew) _properties = new PropertyCollection();
                    else Load(new[] { "*" }, false);
                }
                return _properties;
            }
        }

        public ActiveDirectorySecurity ObjectSecurity
        {
            get
            {
                if (_security == null)
                {
                    LdapEntry entry = Session.Read(Dn, new[] { "nTSecurityDescriptor" }, SecurityDescriptorFlags(7));
                    _security = new ActiveDirectorySecurity(Ber.Bytes(entry.getAttribute("nTSecurityDescriptor").ByteValue));
                }
                return _security;
            }
        }

        public static bool Exists(string path)
        {
            try
            {
                new DirectoryEntry(path).Load(new[] { "objectClass" }, false);
                return true;
            }
            catch (DirectoryServicesCOMException ex) when (ex.ErrorCode == unchecked((int)0x80072030))
            {
                return false;
            }
        }

        public void RefreshCache() => Load(new[] { "*" }, false);

        public void RefreshCache(string[] propertyNames)
        {
            // The real RefreshCache(string[]) reads only the named properties. This stub first
            // loads every attribute ("*") when nothing is cached yet, then merges the named ones
            // in.
            if (_properties == null) Load(new[] { "*" }, false);
            Load(propertyNames, true);
        }

        public void CommitChanges()
        {
            if (IsNew)
            {
                var attributes = new LdapAttributeSet { new LdapAttribute("objectClass", _newClass) };
                foreach (PropertyValueCollection property in Properties.Changed)
                    if (property.Count > 0) attributes.Add(LdapDirectory.ToAttribute(property.PropertyName, property.Items));
                Session.Run(c => c.Add(new LdapEntry(Dn, attributes)));
                _newClass = null;
                _properties = null;
            }
            else if (_properties != null)
            {
                var modifications = new List<LdapModification>();
                foreach (PropertyValueCollection property in _properties.Changed) modifications.AddRange(property.Modifications());
                if (modifications.Count > 0) Session.Run(c => c.Modify(Dn, modifications.ToArray()));
                _properties.Committed();
            }

            if (_security != null && _security.ModifiedSections != 0)
            {
                var value = new LdapAttribute("nTSecurityDescriptor", Ber.Signed(_security.GetSecurityDescriptorBinaryForm()));
                var constraints = new LdapConstraints();
                constraints.setControls(SecurityDescriptorFlags(_security.ModifiedSections));
                Session.Run(c => c.Modify(Dn, new[] { new LdapModification(LdapModification.REPLACE, value) }, constraints));
                _security = null;
            }
        }

        public void Rename(string newName)
        {
            string parent = ParentDn(Dn);
            Session.Run(c => c.Rename(Dn, newName, true));
            MoveCache(parent.Length == 0 ? newName : newName + "," + parent);
        }

        public void DeleteTree()
        {
            var constraints = new LdapConstraints();
            constraints.setControls(new LdapControl("1.2.840.113556.1.4.805", true, null));
            Session.Run(c => c.Delete(Dn, constraints));
        }

        /// <summary>The ADSI methods the project calls: SetPassword, ChangePassword and group Add, Remove and Members.
        /// A failure comes wrapped in TargetInvocationException, as through ADSI.</summary>
        public object Invoke(string methodName, params object[] args)
        {
            try
            {
                switch (methodName)
                {
                    case "SetPassword":
                        WritePassword(new LdapModification(LdapModification.REPLACE, PasswordValue((string)args[0])));
                        return null;
                    case "ChangePassword":
                        WritePassword(new LdapModification(LdapModification.DELETE, PasswordValue((string)args[0])),
                                      new LdapModification(LdapModification.ADD, PasswordValue((string)args[1])));
                        return null;
                    case "Add":
                    case "Remove":
                        var member = new LdapAttribute("member", MemberDn((string)args[0]));
                        int operation = methodName == "Add" ? LdapModification.ADD : LdapModification.DELETE;
                        try
                        {
                            Session.Run(c => c.Modify(Dn, new LdapModification(operation, member)));
                        }
                        catch (DirectoryServicesCOMException ex) when (operation == LdapModification.ADD &&
                            (ex.ErrorCode == unchecked((int)0x8007200D) || ex.ErrorCode == unchecked((int)0x80071392)))
                        {
                            if (_adsPath.IsWinNT) throw new COMException("The specified account name is already a member of the group.", unchecked((int)0x80070562));
                            throw new DirectoryServicesCOMException("The object already exists.", unchecked((int)0x80071392), ex.ExtendedErrorMessage, ex);
                        }
                        return null;
                    // The real Members call returns a native ADSI members object. Here it is a
                    // List<DirectoryEntry>, which the object constructor above accepts.
                    case "Members":
                        var members = new List<DirectoryEntry>();
                        LdapAttribute memberValues = Session.Read(Dn, new[] { "member" }).getAttribute("member");
                        foreach (string dn in memberValues?.StringValueArray ?? new string[0])
                        {
                            DirectoryEntry entry = Clone(dn);
                            if (_adsPath.IsWinNT)
                                entry = new DirectoryEntry(new AdsPath { Scheme = "WinNT", Server = _adsPath.Server, AccountName = (string)entry.Properties["sAMAccountName"].Value }.Build(), Username, Password, AuthenticationType) { _dn = dn };
                            members.Add(entry);
                        }
                        return members;
                    default:
                        throw new DirectoryServicesCOMException("Unknown name.", unchecked((int)0x80020006), null);
                }
            }
            catch (Exception ex) when (!(ex is TargetInvocationException))
            {
                throw new TargetInvocationException(ex);
            }
        }

        public void Close() => Dispose();

        public void Dispose()
        {
            // This only drops the caches and leaves the entry usable, since the next access
            // reloads it. The real class releases its bound ADSI object instead.
            _properties = null;
            _security = null;
        }

        // --- helpers shared with DirectoryEntries and DirectorySearcher ---

        /// <summary>Reads attributes into the cache.</summary>
        private void Load(string[] attributes, bool merge)
        {
            if (_dn == null) _ = Dn;
            LdapEntry entry = Session.Read(_dn, attributes);
            if (!_adsPath.IsRootDse && !_adsPath.IsWinNT) _dn = entry.DN;
            Fill(entry, merge);
        }

        internal void Fill(LdapEntry entry, bool merge)
        {
            if (!merge || _properties == null) _properties = new PropertyCollection();
            foreach (LdapAttribute attribute in entry.getAttributeSet())
                _properties.Load(attribute.Name, LdapDirectory.Values(Session, attribute).ConvertAll(v => v is long n ? new LargeInteger(n) : v));
        }

        /// <summary>An entry at another DN, reached the same way (scheme, server, account).</summary>
        internal DirectoryEntry Clone(string dn) =>
            new DirectoryEntry(_adsPath.WithDn(dn).Build(), Username, Password, AuthenticationType) { _dn = dn };

        internal DirectoryEntry NewChild(string name, string schemaClassName)
        {
            DirectoryEntry child = Clone(name + "," + Dn);
            child._newClass = schemaClassName;
            return child;
        }

        internal bool IsWinNTComputer => _adsPath.IsWinNT && _adsPath.AccountClass == "computer";

        /// <summary>A WinNT-style child: the domain's account of that name (and class).</summary>
        internal DirectoryEntry WinNTChild(string name, string schemaClassName)
        {
            string dn = FindAccount(name, schemaClassName) ?? throw LdapErrors.NoSuchObject();
            var account = new AdsPath { Scheme = "WinNT", Server = _adsPath.AccountName, AccountName = name, AccountClass = schemaClassName };
            return new DirectoryEntry(account.Build(), Username, Password, AuthenticationType) { _dn = dn };
        }

        private string FindAccount(string name, string schemaClassName)
        {
            string filter = "(sAMAccountName=" + name.Replace("\\", "\\5c").Replace("*", "\\2a").Replace("(", "\\28").Replace(")", "\\29") + ")";
            if (schemaClassName != null) filter = "(&(objectClass=" + schemaClassName + ")" + filter + ")";
            List<LdapEntry> found = Session.Search(LdapDirectory.RootDseValue(Session, "defaultNamingContext"), LdapConnection.SCOPE_SUB, filter, new[] { "1.1" }, false);
            return found.Count == 0 ? null : found[0].DN;
        }

        private string MemberDn(string path)
        {
            var member = new DirectoryEntry(path, Username, Password, AuthenticationType);
            return member.Dn;
        }

        private void MoveCache(string dn)
        {
            var moved = _adsPath.WithDn(dn);
            _path = moved.Build();
            _adsPath = moved;
            _dn = dn;
            _properties = null;
            _security = null;
        }

        private static LdapAttribute PasswordValue(string password) =>
            new LdapAttribute("unicodePwd", Ber.Signed(Encoding.Unicode.GetBytes("\"" + password + "\"")));

        private void WritePassword(params LdapModification[] modifications)
        {
            string dn = Dn;
            try { SecureSession.Run(c => c.Modify(dn, modifications)); }
            catch (DirectoryServicesCOMException ex) { throw LdapErrors.MapPassword(ex); }
        }

        private static LdapControl SecurityDescriptorFlags(int sections) =>
            Ber.Control("1.2.840.113556.1.4.801", Ber.Sequence(Ber.Integer(sections)));

        internal static int RdnEnd(string dn)
        {
            for (int i = 0; i < dn.Length; i++)
            {
                if (dn[i] == '\\') i++;
                else if (dn[i] == ',') return i;
            }
            return dn.Length;
        }

        internal static string ParentDn(string dn)
        {
            int end = RdnEnd(dn);
            return end >= dn.Length ? "" : dn.Substring(end + 1);
        }
    }

    public class DirectoryEntries : IEnumerable
    {
        private readonly DirectoryEntry _parent;

        internal DirectoryEntries(DirectoryEntry parent) { _parent = parent; }

        /// <summary>A new child, created in the directory (with its object class) by CommitChanges.</summary>
        public DirectoryEntry Add(string name, string schemaClassName) => _parent.NewChild(name, schemaClassName);

        public DirectoryEntry Find(string name) => Find(name, null);

        public DirectoryEntry Find(string name, string schemaClassName)
        {
            if (_parent.IsWinNTComputer) return _parent.WinNTChild(name, schemaClassName);
            DirectoryEntry child = _parent.Clone(name + "," + _parent.Dn);
            if (schemaClassName != null && !child.Properties["objectClass"].Contains(schemaClassName)) throw LdapErrors.NoSuchObject();
            _ = child.Properties;
            return child;
        }

        public void Remove(DirectoryEntry entry) => entry.Session.Run(c => c.Delete(entry.Dn));

        public IEnumerator GetEnumerator()
        {
            var children = new List<DirectoryEntry>();
            foreach (LdapEntry found in _parent.Session.Search(_parent.Dn, LdapConnection.SCOPE_ONE, "(objectClass=*)", new[] { "*" }, false, 500))
            {
                DirectoryEntry child = _parent.Clone(found.DN);
                child.Fill(found, false);
                children.Add(child);
            }
            return children.GetEnumerator();
        }
    }

    /// <summary>The cached attributes of an entry, by name, any case.</summary>
    public class PropertyCollection
    {
        private readonly Dictionary<string, PropertyValueCollection> _values = new Dictionary<string, PropertyValueCollection>(StringComparer.OrdinalIgnoreCase);

        public PropertyValueCollection this[string propertyName]
        {
            get
            {
                if (!_values.TryGetValue(propertyName, out PropertyValueCollection values))
                    _values[propertyName] = values = new PropertyValueCollection(propertyName, new List<object>());
                return values;
            }
        }

        internal void Load(string name, List<object> values) => _values[name] = new PropertyValueCollection(name, values);

        internal IEnumerable<PropertyValueCollection> Changed
        {
            get
            {
                foreach (PropertyValueCollection values in _values.Values) if (values.IsChanged) yield return values;
            }
        }

        internal void Committed()
        {
            foreach (PropertyValueCollection values in _values.Values) values.Committed();
        }
    }

    /// <summary>The values of one attribute, with what changed since it was read.</summary>
    public class PropertyValueCollection : IEnumerable
    {
        private enum Change { None, Append, Delete, Replace }

        private readonly List<object> _values;
        private readonly List<object> _changed = new List<object>();
        private Change _change;
        private bool _existed;

        internal PropertyValueCollection(string propertyName, List<object> values)
        {
            PropertyName = propertyName;
            _values = values;
            _existed = values.Count > 0;
        }

        internal string PropertyName { get; }

        /// <summary>Nothing when empty, the value when single, an object array when several.</summary>
        public object Value
        {
            get => _values.Count == 0 ? null : _values.Count == 1 ? _values[0] : _values.ToArray();
            set
            {
                _values.Clear();
                if (value is object[] several) _values.AddRange(several);
                else if (value != null) _values.Add(value);
                _change = Change.Replace;
            }
        }

        public int Count => _values.Count;

        public object this[int index] => _values[index];

        public int Add(object value)
        {
            _values.Add(value);
            Track(Change.Append, value);
            return _values.Count - 1;
        }

        public void Remove(object value)
        {
            int index = IndexOf(value);
            // A value that is not present is silently ignored here, whereas the real collection
            // throws ArgumentException.
            if (index < 0) return;
            _values.RemoveAt(index);
            Track(Change.Delete, value);
        }

        public void Clear()
        {
            _values.Clear();
            _change = Change.Replace;
        }

        public bool Contains(object value) => IndexOf(value) >= 0;

        public void CopyTo(object[] array, int index) => _values.CopyTo(array, index);

        public IEnumerator GetEnumerator() => _values.GetEnumerator();

        private int IndexOf(object value)
        {
            for (int i = 0; i < _values.Count; i++) if (Equals(_values[i], value)) return i;
            return -1;
        }

        private void Track(Change change, object value)
        {
            if (_change == Change.None || _change == change)
            {
                _change = change;
                _changed.Add(value);
            }
            else _change = Change.Replace;
        }

        internal bool IsChanged => _change != Change.None;
        internal List<object> Items => _values;

        internal IEnumerable<LdapModification> Modifications()
        {
            switch (_change)
            {
                case Change.Append: yield return new LdapModification(LdapModification.ADD, LdapDirectory.ToAttribute(PropertyName, _changed)); break;
                case Change.Delete: yield return new LdapModification(LdapModification.DELETE, LdapDirectory.ToAttribute(PropertyName, _changed)); break;
                case Change.Replace:
                    if (_values.Count > 0) yield return new LdapModification(LdapModification.REPLACE, LdapDirectory.ToAttribute(PropertyName, _values));
                    else if (_existed) yield return new LdapModification(LdapModification.DELETE, new LdapAttribute(PropertyName));
                    break;
            }
        }

        internal void Committed()
        {
            _change = Change.None;
            _changed.Clear();
            _existed = _values.Count > 0;
        }
    }
}
