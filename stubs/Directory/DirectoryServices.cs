// Stand-in for the part of System.DirectoryServices (ADSI's LDAP provider) that ADDetails.cs uses, where Mono's own falls short.
// Mono's DirectoryEntry takes "…/RootDSE" for a DN, its DirectorySearcher has no Tombstone and it hands binary values (objectSid) back
// as text. Declared in the pages' namespace, these types win over the ones ADDetails.cs imports; they speak LDAP through
// Novell.Directory.Ldap, which ships with Mono.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using Novell.Directory.Ldap;

namespace SPOrganizer.Layouts.sporganizer
{
    /// <summary>An object named by an ADs path "LDAP://server[:port]/DN" (the DN "RootDSE" names the server's root entry).</summary>
    public class DirectoryEntry
    {
        public DirectoryEntry(string path) : this(path, null, null) { }

        public DirectoryEntry(string path, string username, string password)
        {
            Path = path;
            Username = username;
            Password = password;
        }

        public string Path { get; private set; }
        public string Username { get; private set; }
        public string Password { get; private set; }

        /// <summary>The object's attributes, read from the server.</summary>
        public ResultPropertyCollection Properties
        {
            get { return Run(connection => new SearchResult(connection.Read(Dn), Schema(connection)).Properties); }
        }

        internal string Dn
        {
            get
            {
                string dn = Uri.UnescapeDataString(new Uri(Path).AbsolutePath).Trim('/');
                return string.Equals(dn, "RootDSE", StringComparison.OrdinalIgnoreCase) ? "" : dn;
            }
        }

        internal static LdapSchema Schema(LdapConnection connection)
        {
            return connection.FetchSchema(connection.GetSchemaDN());
        }

        /// <summary>
        /// Connects and binds with the credentials (without a password, anonymously: ADSI would use the process's account, which
        /// has none here), then runs the job. LDAP errors come out as COMException, as from ADSI.
        /// </summary>
        internal T Run<T>(Func<LdapConnection, T> job)
        {
            Uri server = new Uri(Path);
            LdapConnection connection = new LdapConnection();
            GC.SuppressFinalize(connection);
            try
            {
                connection.Connect(server.Host, server.Port > 0 ? server.Port : 389);
                if (!string.IsNullOrEmpty(Password)) connection.Bind(Username, Password);
                return job(connection);
            }
            catch (LdapException e)
            {
                throw new COMException(e.Message, unchecked((int)0x80070000) | e.ResultCode);
            }
            // No Disconnect, and none from the finalizer: closing the socket under Novell's reader thread raises
            // ObjectDisposedException or NullReferenceException there (Mono), which ends the process; the directory closes
            // idle connections itself (idletimeout in slapd.sh).
        }
    }

    /// <summary>A subtree search under an entry, loading the named attributes.</summary>
    public class DirectorySearcher : IDisposable
    {
        private readonly DirectoryEntry searchRoot;
        private readonly string filter;
        private readonly string[] propertiesToLoad;

        public DirectorySearcher(DirectoryEntry searchRoot, string filter, string[] propertiesToLoad)
        {
            this.searchRoot = searchRoot;
            this.filter = filter;
            this.propertiesToLoad = propertiesToLoad;
        }

        /// <summary>Asks for deleted objects too (Active Directory's show-deleted control, not critical: other servers ignore it).</summary>
        public bool Tombstone { get; set; }

        public SearchResultCollection FindAll()
        {
            return searchRoot.Run(connection =>
            {
                LdapSearchConstraints constraints = new LdapSearchConstraints();
                if (Tombstone) constraints.setControls(new LdapControl("1.2.840.113556.1.4.417", false, null));
                // ADSI takes a negated item without its own parentheses, "(!a>=b)"; the LDAP filter grammar has "(!(a>=b))".
                string ldapFilter = Regex.Replace(filter, @"\(!([^()]+)\)", "(!($1))");
                LdapSchema schema = DirectoryEntry.Schema(connection);
                LdapSearchResults results = connection.Search(searchRoot.Dn, LdapConnection.SCOPE_SUB, ldapFilter, propertiesToLoad, false, constraints);
                SearchResultCollection found = new SearchResultCollection();
                while (results.hasMore()) found.Add(new SearchResult(results.next(), schema));
                return found;
            });
        }

        /// <summary>Nothing to release: each search runs on a connection of its own.</summary>
        public void Dispose() { }
    }

    public class SearchResultCollection : List<SearchResult>, IDisposable
    {
        public void Dispose() { }
    }

    /// <summary>One entry found: its attributes by lower-case name, octet-string values (by the server's schema) as byte[], others as text.</summary>
    public class SearchResult
    {
        internal SearchResult(LdapEntry entry, LdapSchema schema)
        {
            Properties = new ResultPropertyCollection();
            foreach (LdapAttribute attribute in entry.getAttributeSet())
            {
                LdapAttributeSchema type = schema.getAttributeSchema(attribute.Name);
                bool binary = type != null && type.SyntaxString == "1.3.6.1.4.1.1466.115.121.1.40";
                PropertyValueCollection values = new PropertyValueCollection();
                if (binary) foreach (sbyte[] value in attribute.ByteValueArray) values.Add((byte[])(Array)value);
                else values.AddRange(attribute.StringValueArray);
                Properties[attribute.Name.ToLowerInvariant()] = values;
            }
        }

        public ResultPropertyCollection Properties { get; private set; }
    }

    public class ResultPropertyCollection : Dictionary<string, PropertyValueCollection>
    {
        public ResultPropertyCollection() : base(StringComparer.OrdinalIgnoreCase) { }

        public ICollection<string> PropertyNames
        {
            get { return Keys; }
        }
    }

    public class PropertyValueCollection : List<object>
    {
        /// <summary>The value, or null when there is none.</summary>
        public object Value
        {
            get { return Count == 0 ? null : this[0]; }
        }
    }
}
