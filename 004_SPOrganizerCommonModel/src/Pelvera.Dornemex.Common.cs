/*
 * Works out storage use for SharePoint content and holds small helpers around it. Folder, file and
 * attachment sizes come from the object model, list sizes from the site's storage report, and web
 * sizes from SQL run against every content database of the web application. The helpers are a pair
 * of string encrypt and decrypt methods sharing one key, a builder for a CAML Value element, a
 * wrapper over a web's property bag, and a collector of field details from the visible lists of
 * the current web.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Web;
using System.IO;
using Microsoft.SharePoint;
using System.Data.SqlClient;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.Utilities;
using System.Security.Cryptography;
using System.Data;
using System.Linq;

namespace SPOrganizer.Common.Model
{
    /// <summary>
    /// Stateless static helpers; the only shared state is _key, which Encrypt and Decrypt must both
    /// use so their output round-trips.
    /// </summary>
    public class OrganizerUtility
    {
        /// <summary>
        /// Sums every file directly in the folder, each with its versions, then recurses into each
        /// subfolder. Example: a 10-byte file with one 8-byte version plus a subfolder holding a
        /// bare 5-byte file gives 10 + 8 + 5 = 23. An empty folder gives 0.
        /// </summary>
        public static long GetFolderSize(SPFolder folder)
        {
            long size = 0;
            foreach (SPFile file in folder.Files)
            {
                size += GetFileSize(file);
            }
            foreach (SPFolder subFolder in folder.SubFolders)
            {
                size += GetFolderSize(subFolder);
            }
            return size;
        }

        /// <summary>
        /// Builds each attachment's URL from the list's attachment prefix plus its name and adds
        /// only the current Length, so attachment versions are not counted as they are in
        /// GetFileSize. An item without attachments gives 0.
        /// </summary>
        public static long GetAttachmentsSize(SPListItem item)
        {
            long size = 0;
            foreach (string attName in item.Attachments)
            {
                string attPath = string.Format("{0}{1}",
                                   item.Attachments.UrlPrefix,
                                   attName);
                SPFile attFile = item.Web.GetFile(attPath);

                size += attFile.Length;
            }

            return size;
        }

        //Calculates the size of an individual file
        public static long GetFileSize(SPFile file)
        {
            // Example: a 120-byte file with three stored versions of 100 bytes each gives 120 +
            // 300 = 420.
            long size = 0;

            //Add the size of the current file that we are querying
            size += file.Length;

            //Traverse the versions and add the version size
            foreach (SPFileVersion version in file.Versions)
            {
                size += version.Size;
            }

            //Return our result to the calling application
            return size;
        }

        //Calculates the size of an entire List from the site storage information
       public static long GetListSize(SPList lst)
        {
            // Reads the site's storage report, sorted by size with the largest first and capped at
            // 100 rows, then takes total_size from the row whose list_id matches. A list outside
            // those 100 rows, or with no row at all, yields 0.
            long value = 0;
            // The context's site belongs to the request, so it is not disposed here.
            SPSite site = SPContext.Current.Site;
            {
                // Document libraries appear in a separate storage report, so every other base type
                // is looked up in the List report.
                if (SPBaseType.DocumentLibrary == lst.BaseType)
                {
                    DataTable dt = site.StorageManagementInformation(SPSite.StorageManagementInformationType.DocumentLibrary, SPSite.StorageManagementSortOrder.Decreasing, SPSite.StorageManagementSortedOn.Size, 100);
                    foreach (DataRow dr in dt.Rows)
                    {
                        if (lst.ID.Equals(SPUtility.ObjectToGuid(dr["list_id"])))
                        {
                            value = Convert.ToInt64(dr["total_size"]);
                            break;
                        }
                    }
                }
                else
                {
                    DataTable dt = site.StorageManagementInformation(SPSite.StorageManagementInformationType.List, SPSite.StorageManagementSortOrder.Decreasing, SPSite.StorageManagementSortedOn.Size, 100);
                    foreach (DataRow dr in dt.Rows)
                    {
                        if (lst.ID.Equals(SPUtility.ObjectToGuid(dr["list_id"])))
                        {
                            value = Convert.ToInt64(dr["total_size"]);
                            break;
                        }
                    }
                }
            }
            return value;
        }

       /// <summary>
       /// Collects the ID of the web and of every web below it, sums the current document sizes in
       /// AllDocs and the stored version content in Versions for those webs, and adds both across
       /// every content database of the web application. It returns bytes.
       /// </summary>
       public static long GetWebSize(SPWeb web)
       {

           long websize = 0;

           string query = string.Empty;
           string webIDlist = string.Empty;
           string connectionstring = string.Empty;
           string allDocversionsquery = string.Empty;

           SqlCommand cmd = null;
           SqlConnection connection = null;
           SPWebApplication webApp = null;

           SPSite sitecollection = SPContext.Current.Site;
           webApp = sitecollection.WebApplication;
           webIDlist = GetListOfWebIDs(web);

           // With a null web the ID list is empty, so 0 is returned without opening any database.
           if (string.IsNullOrEmpty(webIDlist))
               return websize;

           // Dividing by 1024.0 makes SQL return a decimal in megabytes, which is why the result
           // is later cast to decimal and multiplied back by 1048576.
           query = @"SELECT  
                          (SUM(DataSize)/1024.0/1024) AS SizeInMB
                          FROM       AllDocs
                          WHERE  ParentWebId in (" + webIDlist + @")";

           // Adds the full content plus the fifteen delta columns of each version row whose
           // DoclibRowId matches a document in the same set of webs; ISNULL turns missing columns
           // into 0 so one null does not null the whole sum.
           allDocversionsquery = @"SELECT    
                          (sum(ISNULL(DATALENGTH(content),0) +ISNULL(DATALENGTH(deltacontent1),0) +
                                         ISNULL(DATALENGTH(deltacontent2),0) +ISNULL(DATALENGTH(deltacontent3),0) +
                                         ISNULL(DATALENGTH(deltacontent4),0) +ISNULL(DATALENGTH(deltacontent5),0) +
                                         ISNULL(DATALENGTH(deltacontent6),0) +ISNULL(DATALENGTH(deltacontent7),0) +
                                         ISNULL(DATALENGTH(deltacontent8),0) +ISNULL(DATALENGTH(deltacontent9),0) +
                                         ISNULL(DATALENGTH(deltacontent10),0) +ISNULL(DATALENGTH(deltacontent11),0) +
                                         ISNULL(DATALENGTH(deltacontent12),0) +ISNULL(DATALENGTH(deltacontent13),0) +
                                         ISNULL(DATALENGTH(deltacontent14),0) +ISNULL(DATALENGTH(deltacontent15),0) ) /1024.0 / 1024 )
                          FROM		 Versions
                          WHERE		 DoclibRowId IN (select id from AllDocs where ParentWebId in (" + webIDlist + @"))";

           // The delegate runs under the application pool identity. It captures webApp and both
           // query strings built above, and adds into websize directly.
           SPSecurity.RunWithElevatedPrivileges(delegate()
           {
               // Every content database is queried, including ones that do not hold this site;
               // those return NULL sums and add nothing.
               foreach (SPContentDatabase contentDB in webApp.ContentDatabases)
               {
                   connectionstring = contentDB.DatabaseConnectionString;
                   using (SqlConnection con = connection = new SqlConnection(connectionstring))
                   {
                       con.Open();
                       if (con != null && con.State == System.Data.ConnectionState.Open)
                       {
                           long docsize = 0;
                           cmd = new SqlCommand(query, con);

                           object o = cmd.ExecuteScalar();
                           // SUM over no matching rows returns NULL, which arrives as DBNull, so
                           // that database adds 0 for documents.
                           if (DBNull.Value != o)
                           {
                               decimal value = (decimal)o;
                               //convert to bytes
                               docsize = Convert.ToInt64(Math.Round(value * 1048576));
                           }
                           websize += docsize;
                           cmd = null;

                           // The versions query reuses the same open connection, so it must run
                           // before Close.
                           websize += GetSize(con, allDocversionsquery);

                           con.Close();
                       }
                   }
               }
           });
           return websize;
       }

       /// <summary>
       /// Runs one scalar megabyte query on an already open connection and returns the value in
       /// bytes, or 0 when SQL returns NULL. Example: 0.25 becomes 262144.
       /// </summary>
       static long GetSize(SqlConnection conn, string query)
       {

           long returnsize = 0;
           using (SqlCommand cmd = new SqlCommand(query, conn))
           {
               object o = cmd.ExecuteScalar();
               if (DBNull.Value != o)
               {
                   decimal value = (decimal)o;
                   //convert to bytes
                   returnsize = Convert.ToInt64(Math.Round(value * 1048576));
               }
               else
                   returnsize = 0;
           }

           return returnsize;
       }

       /// <summary>
       /// Builds the quoted, comma-separated ID list for an SQL IN clause, starting with the web
       /// itself and followed by its descendants in depth-first order. Example: root A with child B
       /// gives "'A'," and then "'A','B', "; after Trim and removal of the trailing comma it
       /// becomes "'A','B'".
       /// </summary>
       private static string GetListOfWebIDs(SPWeb web)
       {
           string webIdlist = string.Empty;

           if (web != null)
           {
               webIdlist = string.Format("{0}'{1}',", webIdlist, web.ID.ToString());
               webIdlist = GetListOfWebIDs(web, webIdlist);

               webIdlist = webIdlist.Trim();

               if (webIdlist.StartsWith(","))
               {
                   webIdlist.Remove(0, 1);
               }

               // Removes the single comma left after the last entry, so the IN clause does not end
               // in an empty item.
               if (webIdlist.EndsWith(","))
                   webIdlist = webIdlist.Remove(webIdlist.Length - 1, 1);

               return webIdlist;
           }
           else
               return webIdlist;
       }

       /// <summary>
       /// Appends each child web as "'id', " and then that child's whole subtree before moving to
       /// the next sibling. The string is threaded through the recursion and returned trimmed.
       /// </summary>
       private static string GetListOfWebIDs(SPWeb web, string webIdlist)
       {
           SPWebCollection subwebs = web.Webs;
           if (subwebs != null)
           {
               foreach (SPWeb subweb in subwebs)
               {
                   webIdlist = string.Format("{0}'{1}', ", webIdlist, subweb.ID.ToString());
                   webIdlist.Trim();
                   webIdlist = GetListOfWebIDs(subweb, webIdlist);
                   // Each web opened through the Webs collection is disposed only after its
                   // subtree has been read, because the recursive call still uses it.
                   subweb.Dispose();
               }
           }
           return webIdlist.Trim();
       }

       /// <summary>
       /// Serves as both the DES key and the IV. DES needs exactly 8 bytes for each, so the string
       /// must stay eight ASCII characters.
       /// </summary>
       private static byte[] _key = Encoding.ASCII.GetBytes("$v@u!p#i");
       /// <summary>
       /// This method is used to Encrypt a string. 
       /// </summary>
       /// <param name="originalString">Original string</param>
       /// <returns>Encrypted string</returns>
       public static string Encrypt(string originalString)
       {
           // Both null and empty input throw, so an empty string can never be encrypted.
           if (String.IsNullOrEmpty(originalString))
           {
               throw new ArgumentNullException("The string which needs to be encrypted can not be null.");
           }
           DESCryptoServiceProvider cryptoProvider = new DESCryptoServiceProvider();
           MemoryStream memoryStream = new MemoryStream();
           // Text flows through the writer into the crypto stream and from there into the memory
           // stream. The writer flush pushes the characters into the crypto stream, and
           // FlushFinalBlock pads and writes the last 8-byte block.
           CryptoStream cryptoStream = new CryptoStream(memoryStream, cryptoProvider.CreateEncryptor(_key, _key), CryptoStreamMode.Write);
           StreamWriter writer = new StreamWriter(cryptoStream);
           writer.Write(originalString);
           writer.Flush();
           // After padding, the output is a multiple of 8 bytes. Example: "abc" is 3 bytes, padded
           // to 8, which gives 12 Base64 characters.
           cryptoStream.FlushFinalBlock();
           writer.Flush();
           // GetBuffer can return a backing array longer than the data, so only Length bytes are
           // encoded.
           return Convert.ToBase64String(memoryStream.GetBuffer(), 0, (int)memoryStream.Length);
       }

       /// <summary>
       /// This method is used to Decrypt a string. 
       /// </summary>
       /// <param name="cryptedString">Encrypted string</param>
       /// <returns>Decrypted string</returns>
       public static string Decrypt(string cryptedString)
       {
           // Reverses Encrypt: it decodes the Base64, decrypts with the same key and IV, and reads
           // back the text. Malformed Base64 throws FormatException, and data not produced with
           // this key fails when read.
           if (String.IsNullOrEmpty(cryptedString))
           {
               throw new ArgumentNullException("The string which needs to be decrypted can not be null.");
           }
           DESCryptoServiceProvider cryptoProvider = new DESCryptoServiceProvider();
           MemoryStream memoryStream = new MemoryStream(Convert.FromBase64String(cryptedString));
           CryptoStream cryptoStream = new CryptoStream(memoryStream, cryptoProvider.CreateDecryptor(_key, _key), CryptoStreamMode.Read);
           StreamReader reader = new StreamReader(cryptoStream);
           return reader.ReadToEnd();
       }
    }

    /// <summary>
    /// Turns a QueryBuilder's field name and value into a CAML Value element whose Type attribute
    /// comes from the matching field of the given list.
    /// </summary>
    public class ValueRef
    {
        private QueryBuilder _query;
        private string _field = string.Empty;
        private SPList _listName = null;
        private string _value = string.Empty;
        private const string FIELD_REF_ELEMENT = "<Value Type='{0}'>{1}</Value>";

        /// <summary>
        /// Returns empty when the list has no such field; otherwise it fills the template. Example:
        /// a Text field with value "abc" gives "&lt;Value Type='Text'&gt;abc&lt;/Value&gt;".
        /// </summary>
        public string ValueElement
        {
            get
            {
                string fieldType = GetTypeElement();
                if (string.IsNullOrEmpty(fieldType))
                    return string.Empty;

                return string.Format(FIELD_REF_ELEMENT, fieldType, GetMashedValue());
            }
        }

        /// <summary>
        /// The field name and value are copied at construction, so later changes to the
        /// QueryBuilder are not reflected here.
        /// </summary>
        public ValueRef(SPList list, QueryBuilder query)
        {
            _listName = list;
            _query = query;
            _field = query.FieldInternalName;
            _value = query.FieldValue;
        }

        public bool IsFieldExists
        {
            get
            {
                return _listName.Fields.ContainsField(_field);
            }
        }

        /// <summary>
        /// Looks up the field by the stored name and returns its InternalName, or empty when the
        /// list lacks it.
        /// </summary>
        private string GetInternalNameElement()
        {
            string internalname = string.Empty;
            if (IsFieldExists)
            {
                SPField field = _listName.Fields.GetField(_field);
                internalname = field.InternalName;
            }

            return internalname;
        }

        private string GetTypeElement()
        {
            if (IsFieldExists)
            {
                SPField field = _listName.Fields.GetField(_field);
                return field.TypeAsString;
            }
            else
                return string.Empty;
        }

        /// <summary>
        /// Called from ValueElement only after GetTypeElement has confirmed that the field exists,
        /// so GetField here finds it.
        /// </summary>
        private object GetMashedValue()
        {
            SPField field = _listName.Fields.GetField(_field);
            return GetMashedValue(field.Type);
        }

        private object GetMashedValue(SPFieldType type)
        {
            switch (type)
            {
                case SPFieldType.Text:
                    return _value;

                // The value is parsed with the current culture and rewritten as an ISO 8601
                // string, the form CAML date comparisons use. Text that cannot be parsed throws
                // FormatException.
                case SPFieldType.DateTime:
                    DateTime date = DateTime.Parse(_value);
                    string value = SPUtility.CreateISO8601DateTimeFromSystemDateTime(date);
                    return value;

                default:
                    return _value;
            }
        }
    }

    /// <summary>
    /// Wraps one web's property bag. Assigning Web also replaces the cached bag, so the two stay
    /// paired.
    /// </summary>
    public class SPWebProperties
    {
        SPPropertyBag _properties;
        SPWeb _web;

        public SPWeb Web
        {
            get { return _web; }
            set { 
                _web = value;
                Properties = _web.Properties;
            }
        }

        SPPropertyBag Properties    
        {
            get { return _properties; }
            set { _properties = value; }
        }

        public SPWebProperties(SPWeb web)
        {
            Web = web;
        }

        public bool ContainsKey(string propertyKey)
        {
            return Properties.ContainsKey(propertyKey);
        }

        /// <summary>
        /// An existing key is changed only in memory and needs Update() to be saved. A new key is
        /// added and saved immediately.
        /// </summary>
        public void SetValue(string propertykey, string propertyvalue)
        {
            if (ContainsKey(propertykey))
            {
                Properties[propertykey] = propertyvalue;
            }
            else
            {
                Properties.Add(propertykey, propertyvalue);
                Properties.Update();
            }
        }

        /// <summary>
        /// A missing key returns empty, so a caller cannot tell it apart from a key stored with an
        /// empty value.
        /// </summary>
        public string GetValue(string propertyKey)
        {
            if (ContainsKey(propertyKey))
                return Properties[propertyKey];
            else
                return string.Empty;
        }

        /// <summary>
        /// Saves pending SetValue changes made to existing keys.
        /// </summary>
        public void Update()
        {
            Properties.Update();
        }
    }

    [Serializable]
    public class FieldDetailCollection
    {
        /// <summary>
        /// Returns the fields of every visible, non-application, non-external generic list and
        /// document library in the current web. It skips hidden fields and fields that enforce
        /// unique values.
        /// </summary>
        public List<FieldDetail> GetAllFields()
        {
            // The context's web belongs to the request, so it is not disposed here.
            SPWeb web = SPContext.Current.Web;
            {


                var lists = from SPList lst in web.Lists
                            where lst.IsApplicationList == false
                            && lst.BaseTemplate != SPListTemplateType.ExternalList // if it is external list then skip
                            &&( lst.BaseType==SPBaseType.GenericList || lst.BaseType==SPBaseType.DocumentLibrary) //if it is list or library then get that in search else skip
                            &&lst.Hidden==false
                            select (lst);


                List<FieldDetail> fields = new List<FieldDetail>();
                foreach (SPList lst in lists)
                {
                    // The Exists check runs lazily while AddRange pulls items, and it rejects any
                    // Id already collected. A site column used in several lists therefore appears
                    // once, tagged with the first list enumerated.
                    var fds = from SPField fd in lst.Fields
                              where !fields.Exists(item => item.FieldId == fd.Id)
                              && fd.Hidden != true
                              && fd.EnforceUniqueValues != true
                              select new FieldDetail
                              {
                                  FieldId = fd.Id,
                                  FieldName = fd.Title,
                                  FieldDataType = fd.TypeAsString,
                                  ListName = lst.Title
                              };
                    fields.AddRange(fds);
                }

                List<FieldDetail> flds = fields.ToList();

                return flds;
            }

        }
    }

    /// <summary>
    /// Serializable carrier for one field's ID, title, type name and owning list title.
    /// </summary>
    [Serializable]
    public class FieldDetail
    {
        string _fieldName, _fieldType, _listName;
        Guid _id;

        public string FieldName
        {
            get { return _fieldName; }
            set { _fieldName = value; }
        }

        public string FieldDataType
        {
            get { return _fieldType; }
            set { _fieldType = value; }
        }

        public string ListName
        {
            get { return _listName; }
            set { _listName = value; }
        }

        /// <summary>
        /// Example: field "Status" in list "Tasks" gives "Status-Tasks".
        /// </summary>
        public string FieldFullName
        {
            get
            {
                return string.Format("{0}-{1}", FieldName, ListName);
            }
        }

        public Guid FieldId
        {
            get { return _id; }
            set { _id = value; }
        }
    }
}
