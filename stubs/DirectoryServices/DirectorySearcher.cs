// Stand-in for System.DirectoryServices (see Ldap.cs): DirectorySearcher and its results.
// A search runs below the root entry (scope, filter, attributes to load, names only), page by page
// when PageSize is set; FindOne asks for one result. AttributeScopeQuery sends the attribute-scoped
// query control: the search then runs over the DNs held in that attribute of the root entry.
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using Novell.Directory.Ldap;

namespace System.DirectoryServices
{
    /// <summary>
    /// FindAll runs the whole search, every page, before returning, and
    /// SearchResultCollection.Dispose here does nothing, whereas the framework's collection holds a
    /// native search handle that Dispose releases.
    /// </summary>
    public class DirectorySearcher : ComponentModel.Component
    {
        private readonly DirectoryEntry _searchRoot;

        public DirectorySearcher(DirectoryEntry searchRoot)
        {
            _searchRoot = searchRoot;
        }

        public DirectoryEntry SearchRoot => _searchRoot;
        public string Filter { get; set; } = "(objectClass=*)";
        public SearchScope SearchScope { get; set; } = SearchScope.Subtree;
        public StringCollection PropertiesToLoad { get; } = new StringCollection();
        public bool PropertyNamesOnly { get; set; }
        public int PageSize { get; set; }
        public TimeSpan ClientTimeout { get; set; } = TimeSpan.FromSeconds(-1);
        public string AttributeScopeQuery { get; set; } = "";

        public SearchResult FindOne()
        {
            List<SearchResult> found = Run(1);
            return found.Count == 0 ? null : found[0];
        }

        public SearchResultCollection FindAll() => new SearchResultCollection(Run(0));

        private List<SearchResult> Run(int sizeLimit)
        {
            DirectoryEntry root = _searchRoot;
            var attributes = new string[PropertiesToLoad.Count];
            PropertiesToLoad.CopyTo(attributes, 0);
            bool all = attributes.Length == 0;
            int scope = (int)SearchScope;
            var controls = new List<LdapControl>();
            if (!string.IsNullOrEmpty(AttributeScopeQuery))
            {
                controls.Add(Ber.Control("1.2.840.113556.1.4.1504", Ber.Sequence(Ber.OctetString(System.Text.Encoding.UTF8.GetBytes(AttributeScopeQuery)))));
                scope = LdapConnection.SCOPE_BASE;
            }
            string filter = string.IsNullOrEmpty(Filter) ? "(objectClass=*)" : Filter.StartsWith("(") ? Filter : "(" + Filter + ")";

            var results = new List<SearchResult>();
            foreach (LdapEntry entry in root.Session.Search(root.Dn, scope, filter, all ? new[] { "*" } : attributes, PropertyNamesOnly,
                PageSize, sizeLimit, (int)ClientTimeout.TotalMilliseconds, controls.ToArray()))
            {
                DirectoryEntry found = root.Clone(entry.DN);
                var properties = new ResultPropertyCollection();
                foreach (LdapAttribute attribute in entry.getAttributeSet())
                    properties.Add(attribute.Name, PropertyNamesOnly ? new List<object>() : LdapDirectory.Values(root.Session, attribute));
                properties.Add("adspath", new List<object> { found.Path });
                results.Add(new SearchResult(found, properties));
            }
            return results;
        }
    }

    public class SearchResult
    {
        private readonly DirectoryEntry _entry;

        internal SearchResult(DirectoryEntry entry, ResultPropertyCollection properties)
        {
            _entry = entry;
            Properties = properties;
        }

        public string Path => _entry.Path;
        public ResultPropertyCollection Properties { get; }

        public DirectoryEntry GetDirectoryEntry() => new DirectoryEntry(_entry.Path, _entry.Username, _entry.Password, _entry.AuthenticationType);
    }

    public class SearchResultCollection : IEnumerable, IDisposable
    {
        private readonly List<SearchResult> _results;

        internal SearchResultCollection(List<SearchResult> results) { _results = results; }

        public int Count => _results.Count;
        public SearchResult this[int index] => _results[index];
        public IEnumerator GetEnumerator() => _results.GetEnumerator();
        public void Dispose() { }
    }

    /// <summary>The attributes of a search result, by lower-case name; a missing one is an empty collection.</summary>
    public class ResultPropertyCollection
    {
        private readonly Dictionary<string, ResultPropertyValueCollection> _values = new Dictionary<string, ResultPropertyValueCollection>();

        public ResultPropertyValueCollection this[string name] =>
            _values.TryGetValue(name.ToLowerInvariant(), out ResultPropertyValueCollection values) ? values : new ResultPropertyValueCollection(new List<object>());

        public bool Contains(string propertyName) => _values.ContainsKey(propertyName.ToLowerInvariant());

        internal void Add(string name, List<object> values) => _values[name.ToLowerInvariant()] = new ResultPropertyValueCollection(values);
    }

    public class ResultPropertyValueCollection : IEnumerable
    {
        private readonly List<object> _values;

        internal ResultPropertyValueCollection(List<object> values) { _values = values; }

        public object this[int index] => _values[index];
        public int Count => _values.Count;
        public bool Contains(object value) => _values.Contains(value);
        public void CopyTo(object[] values, int index) => _values.CopyTo(values, index);
        public IEnumerator GetEnumerator() => _values.GetEnumerator();
    }
}
