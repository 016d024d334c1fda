/*
 * Exports taxonomy term sets from the current site's term store to text files, zips them and
 * returns the zip path. It also holds small helpers for service-side error logging, XML-serialized
 * query operator lists, CAML field references and license evaluation. exportMethod picks a scope
 * by node depth: 0 for the whole store, 1 for one group, 2 for one term set. For each term set it
 * builds one text with a header line, one row per top-level term and recursive rows from
 * IterateTermCollections. Each text goes into a shared staging folder under CommonApplicationData,
 * and the staged files are deleted once the folder is zipped. CheckEval runs a license evaluation
 * against content stored through the service proxy and copies the results into static Product
 * members, while licDetails supplies the text fields that its registration path reads.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Taxonomy;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using DORNEMEX.Service;

namespace SPOrganizer.Common.Model
{
    /// <summary>
    /// Keeps the state of the latest export: the selected node, its split path, the base folder and
    /// the resulting zip path. Every property is overwritten by each exportMethod call, so one
    /// instance serves one export at a time.
    /// </summary>
    public class ExportTermStore
    {
        /// <summary>
        /// Service proxy used for the action and audit entries written during an export. Each depth
        /// branch of exportMethod reassigns it from GetProxy before its first use.
        /// </summary>
        DORNEMEXServiceApplicationProxy objproxy = DORNEMEXServiceClient.GetProxy();
        /// <summary>
        /// Depth of the selected tree node, copied from the exportMethod argument: 0 for the store,
        /// 1 for a group, 2 for a term set.
        /// </summary>
        private int _nodeDepth;
        public int nodeDepth
        {
            get { return _nodeDepth; }
            set { _nodeDepth = value; }
        }
        /// <summary>
        /// Id of the selected group or term set. It is used only by the depth 1 and depth 2
        /// lookups.
        /// </summary>
        private Guid _nodeId;
        public Guid nodeId
        {
            get { return _nodeId; }
            set { _nodeId = value; }
        }
        private string _valuePath;
        public string valuePath
        {
            get { return _valuePath; }
            set { _valuePath = value; }
        }
        /// <summary>
        /// Segments of valuePath after splitting on the resource separator. Segment 0 is parsed as
        /// the term store Guid.
        /// </summary>
        private string[] _datavaluepath;
        public string[] datavaluepath
        {
            get { return _datavaluepath; }
            set { _datavaluepath = value; }
        }
        /// <summary>
        /// Value returned by exportMethod: the full path of the created zip, empty when a branch
        /// failed before the path was built, or the nothing-to-export message for unknown depths.
        /// </summary>
        private string _zippath;
        public string zippath
        {
            get { return _zippath; }
            set { _zippath = value; }
        }
        /// <summary>
        /// Base folder made from CommonApplicationData plus TermStore_Path. It is assigned only
        /// inside the depth 0 and depth 1 loops, so when no term set is reached it keeps its
        /// earlier value, which is null on a fresh instance.
        /// </summary>
        private string _downloadPath;
        public string downloadPath
        {
            get { return _downloadPath; }
            set { _downloadPath = value; }
        }

        /// <summary>
        /// Exports the selected node and returns the zip path. selectedNodeDepth picks the scope,
        /// selectednodeId names the group or term set, and selectedValuepath must start with the
        /// term store Guid. selectedNodeText becomes the prefix of the zip name. Errors inside the
        /// depth branches are logged and swallowed, so callers see such failures only as an empty
        /// or partial result.
        /// </summary>
        public string exportMethod(int selectedNodeDepth, Guid selectednodeId, string selectedValuepath, string selectedNodeText)
        {
            // Reset first so that a failed branch returns an empty string rather than the path
            // from this instance's previous export.
            zippath = string.Empty;
            nodeDepth = selectedNodeDepth;
            nodeId = selectednodeId;
            valuePath = selectedValuepath; string exPath = valuePath;
            // RemoveEmptyEntries drops empty segments. A path with a leading or doubled separator
            // therefore still yields the store id at index 0.
            datavaluepath = exPath.Split(new string[] { Resources.SPOrganizerResource.HiddenFieldValueSplit }, 
                StringSplitOptions.RemoveEmptyEntries);

            // The session is bound to the site from SPContext, so this method needs a SharePoint
            // request context.
            TaxonomySession session = new TaxonomySession(SPContext.Current.Site);
            TermStore termStore = null;
            // The first entry of the split path is read as the term store id. If no store matches,
            // termStore stays null. Each depth branch below then fails inside its own try, logs
            // the error, and an empty zippath is returned.
            foreach (TermStore tStore in session.TermStores)
            {
                try
                {
                    // new Guid throws on a segment that is not a Guid, and indexing throws if the
                    // split produced no segments. Either failure is logged for each store and the
                    // loop goes on.
                    if (tStore.Id == new Guid(datavaluepath[0]))
                    {
                        termStore = tStore;
                    }
                }
                catch (Exception ex)
                {
                    LoggingService.LogError(SPOrganizer.Resources.EventSourceConstants.SPORGANIZER_SPEXPLORER_WEBPART,
                        ex.Message);
                }
            }
            // Depth 0: every non-system group of the store is exported, with one file per term
            // set.
            if (selectedNodeDepth == 0)
            {
                try
                {
                    objproxy = DORNEMEX.Service.DORNEMEXServiceClient.GetProxy();

                    foreach (Group tGroup in termStore.Groups)
                    {
                        // Each group has its own try. A failure in one group is audited as an
                        // error, and the loop moves on to the next group.
                        try
                        {
                            // System groups write no files, but the success audit entries below
                            // still run for them, because those entries sit outside this check.
                            if (!tGroup.IsSystemGroup)
                            {
                                foreach (TermSet tSet in tGroup.TermSets)
                                {
                                    // One builder per term set, and each builder becomes its own
                                    // file.
                                    StringBuilder sb = new StringBuilder();
                                    sb.AppendLine(Constants.Header);

                                    foreach (Term tParent in tSet.Terms)
                                    {
                                        // Row for a top-level term, laid out by ContentFormat from
                                        // the set name, set description, set tagging flag, term
                                        // description and term name.
                                        sb.AppendLine(string.Format(Constants.ContentFormat, tSet.Name,
                                            tSet.Description, tSet.IsAvailableForTagging,
                                            tParent.GetDescription(), tParent.Name));

                                        // Children start with the parent name formatted by
                                        // TermSetHierarchyFormat as their path.
                                        // IterateTermCollections appends one segment per level
                                        // below that.
                                        foreach (Term tChild in tParent.Terms)
                                        {
                                            IterateTermCollections(sb, tChild,
                                                string.Format(Resources.SPOrganizerResource.TermSetHierarchyFormat, tParent.Name));
                                        }
                                    }

                                    downloadPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) +
                                        Constants.TermStore_Path;
                                    // Both folders are created when missing.
                                    // Directory.CreateDirectory also creates any missing parent
                                    // folders of TermStore_Path.
                                    if (!Directory.Exists(Path.Combine(downloadPath, Constants.TERMSTORE_FOLDER)))
                                        Directory.CreateDirectory(Path.Combine(downloadPath, Constants.TERMSTORE_FOLDER));

                                    if (!Directory.Exists(Path.Combine(downloadPath, Constants.TERMSTORE_FOLDER_ADVANCE_EXPORT)))
                                        Directory.CreateDirectory(Path.Combine(downloadPath, Constants.TERMSTORE_FOLDER_ADVANCE_EXPORT));

                                    // The file name is the group name, a hyphen and the set name,
                                    // followed by FORMATFILE. Path.GetFileName keeps only the part
                                    // after the last slash, so a set named A/B contributes B. Two
                                    // sets that reduce to the same name write to the same file.
                                    using (StreamWriter writer = new StreamWriter(downloadPath + Constants.TERMSTORE_FOLDER_ADVANCE_EXPORT +
                                        Resources.SPOrganizerResource.PublicSlashString + Path.GetFileName(tGroup.Name) + Resources.SPOrganizerResource.HyphenString + Path.GetFileName(tSet.Name) +
                                        Constants.FORMATFILE))
                                    {
                                        // StreamWriter.Write(object) writes the builder's ToString
                                        // result. Disposing the writer at the end of the using
                                        // block flushes and closes the file before the next set.
                                        writer.Write(sb);
                                    }
                                }                                
                            }
                            // Audit trail for the group: an action entry, an object entry and a
                            // details entry, written after all of the group's sets.
                            objproxy.AddActionEntry(Constants.EXPORT_LEVEL_TERMSTORE, "",
                                        SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow,
                                        Constants.EXPORTED,
                                        Constants.SUCCESS);
                            objproxy.AddAuditObjectEntry(tGroup.Name, tGroup.TermStore.Name,
                                        Constants.EXPORTED_GROUP_LEVEL, SPContext.Current.Site.Url);
                            objproxy.AddAuditDetailsEntry(Constants.EXPORT_LEVEL_TERMSTORE, "", "",
                                        DateTime.UtcNow,
                                        Constants.EXPORTED,
                                        Constants.SUCCESS);
                        }
                        catch (System.Exception ex)
                        {
                            // On failure the exception message takes the place of the EXPORTED
                            // text and the status becomes ERROR. If these proxy calls throw in
                            // turn, the outer catch ends the depth 0 export before zipping.
                            LoggingService.LogError(SPOrganizer.Resources.EventSourceConstants.SPORGANIZER_SPEXPLORER_WEBPART, 
                                ex.Message);
                             objproxy.AddActionEntry(Constants.EXPORT_LEVEL_TERMSTORE, "",
                                       SPContext.Current.Web.CurrentUser.LoginName, System.DateTime.UtcNow,
                                       ex.Message,
                                       Constants.ERROR);
                            objproxy.AddAuditObjectEntry(tGroup.Name, tGroup.TermStore.Name,
                                        Constants.EXPORTED_GROUP_LEVEL, SPContext.Current.Site.Url);
                            objproxy.AddAuditDetailsEntry(Constants.EXPORT_LEVEL_TERMSTORE, "", "",
                                        DateTime.UtcNow, ex.Message, Constants.ERROR);
                        }
                    }

                    // The zip source is the whole staging folder, so any file present there when
                    // the zip is made is included.
                    string sPath = downloadPath + Constants.TERMSTORE_FOLDER_ADVANCE_EXPORT;
                    // The zip name is the selected node text, a hyphen, a fresh Guid and the zip
                    // suffix. The Guid keeps repeated exports of the same node from overwriting
                    // each other.
                    zippath = downloadPath + Constants.TERM_STORE_ZIPPATH +
                                                    Resources.SPOrganizerResource.PublicSlashString + Path.GetFileName(selectedNodeText) +
                                                     Resources.SPOrganizerResource.HyphenString + Guid.NewGuid().ToString()
                                                     + Constants.TERM_STORE_ZIP_EXPORT_FILE;
                    SPOrganizer.Common.Helper.ZipfileHelper rd = new SPOrganizer.Common.Helper.ZipfileHelper();
                    rd.ZipFilesFolders(sPath, zippath, "");
                    // Staging files are deleted after zipping so that the next export starts from
                    // an empty folder. GetFiles lists only top-level files, so subfolders and
                    // their contents stay.
                    string strpath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) +
                                                 Constants.TermStore_Path;
                    if (Directory.Exists(strpath + Constants.TERMSTORE_FOLDER_ADVANCE_EXPORT))
                    {
                        DirectoryInfo di = new DirectoryInfo(strpath + Constants.TERMSTORE_FOLDER_ADVANCE_EXPORT);
                        foreach (FileInfo fi in di.GetFiles())
                        {
                            FileInfo fInfo = fi;
                            // A file that cannot be deleted is logged and left in place, and the
                            // next export zips it again.
                            try
                            {
                                fInfo.Delete();
                            }
                            catch (Exception ex)
                            {
                                LoggingService.LogError(SPOrganizer.Resources.EventSourceConstants.SPORGANIZER_SPEXPLORER_WEBPART,
                                  ex.Message);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Covers a null termStore, zip failures and throws from the error-audit calls.
                    // If the zip call itself throws, zippath has already been assigned and is
                    // still returned.
                    LoggingService.LogError(SPOrganizer.Resources.EventSourceConstants.SPORGANIZER_SPEXPLORER_WEBPART, 
                        ex.Message);
                }
            }
            else if (selectedNodeDepth == 1)
            {
                try
                {
                    objproxy = DORNEMEX.Service.DORNEMEXServiceClient.GetProxy();

                    Group group = termStore.GetGroup(selectednodeId);

                    // For a system group nothing is written, zipped or cleaned up, and an empty
                    // zippath is returned.
                    if (!group.IsSystemGroup)
                    {

                        // Depth 1 produces the same per-set output as depth 0, limited to one
                        // group. Here the try wraps each term set, so audit entries are made for
                        // each set rather than for each group.
                        foreach (TermSet tSet in group.TermSets)
                        {

                            try
                            {
                                StringBuilder sb = new StringBuilder();
                                sb.AppendLine(Constants.Header);

                                foreach (Term tParent in tSet.Terms)
                                {
                                    sb.AppendLine(string.Format(Constants.ContentFormat, tSet.Name, tSet.Description,
                                        tSet.IsAvailableForTagging, tParent.GetDescription(), tParent.Name));

                                    foreach (Term tChild in tParent.Terms)
                                    {
                                        IterateTermCollections(sb, tChild,
                                            string.Format(Resources.SPOrganizerResource.TermSetHierarchyFormat, tParent.Name));
                                    }
                                }
                                // Recomputed for every set, with the same value each time. The zip
                                // and staging paths after the loop depend on this assignment.
                                downloadPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) +
                                    Constants.TermStore_Path;
                                if (!Directory.Exists(Path.Combine(downloadPath, Constants.TERMSTORE_FOLDER)))
                                    Directory.CreateDirectory(Path.Combine(downloadPath, Constants.TERMSTORE_FOLDER));

                                if (!Directory.Exists(Path.Combine(downloadPath, Constants.TERMSTORE_FOLDER_ADVANCE_EXPORT)))
                                    Directory.CreateDirectory(Path.Combine(downloadPath, Constants.TERMSTORE_FOLDER_ADVANCE_EXPORT));

                                using (StreamWriter writer = new StreamWriter(downloadPath + Constants.TERMSTORE_FOLDER_ADVANCE_EXPORT +
                                                        Resources.SPOrganizerResource.PublicSlashString + Path.GetFileName(group.Name) + Resources.SPOrganizerResource.HyphenString
                                                        + Path.GetFileName(tSet.Name) + Constants.FORMATFILE))
                                {
                                    writer.Write(sb);
                                }

                                // The audit records the set: the object entry pairs the set name
                                // with its owning group's name.
                                objproxy.AddActionEntry(Constants.EXPORT_LEVEL_TERMSTORE_GROUP, "",
                                       SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow,
                                       Constants.EXPORTED,
                                       Constants.SUCCESS);
                                objproxy.AddAuditObjectEntry(tSet.Name, tSet.Group.Name,
                                    Constants.EXPORTED_TERMSET_LEVEL, SPContext.Current.Site.Url);
                                objproxy.AddAuditDetailsEntry(Constants.EXPORT_LEVEL_TERMSTORE_GROUP, "", "",
                                        DateTime.UtcNow,
                                        Constants.EXPORTED,
                                        Constants.SUCCESS);
                            }
                            catch (Exception ex)
                            {
                                LoggingService.LogError(SPOrganizer.Resources.EventSourceConstants.SPORGANIZER_SPEXPLORER_WEBPART, 
                                    ex.Message);

                                objproxy.AddActionEntry(Constants.EXPORT_LEVEL_TERMSTORE_GROUP, "",
                                    SPContext.Current.Web.CurrentUser.LoginName, System.DateTime.UtcNow,
                                    ex.Message,
                                    Constants.ERROR);
                                objproxy.AddAuditObjectEntry(tSet.Name, tSet.Group.Name,
                                     Constants.EXPORTED_TERMSET_LEVEL, SPContext.Current.Site.Url);
                                objproxy.AddAuditDetailsEntry(Constants.EXPORT_LEVEL_TERMSTORE_GROUP, "", "",
                                        DateTime.UtcNow, ex.Message, Constants.ERROR);
                            }
                        }

                        // For a group with no term sets, downloadPath keeps its earlier value,
                        // null on a fresh instance, and the paths below are built from that value.
                        string sPath = downloadPath + Constants.TERMSTORE_FOLDER_ADVANCE_EXPORT;
                        zippath = downloadPath + Constants.TERM_STORE_ZIPPATH +
                                                        Resources.SPOrganizerResource.PublicSlashString + Path.GetFileName(selectedNodeText) +
                                                        Resources.SPOrganizerResource.HyphenString +
                                                        Guid.NewGuid().ToString() + Constants.TERM_STORE_ZIP_EXPORT_FILE;
                        SPOrganizer.Common.Helper.ZipfileHelper rd = new SPOrganizer.Common.Helper.ZipfileHelper();
                        rd.ZipFilesFolders(sPath, zippath, "");
                        string strpath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) +
                                                     Constants.TermStore_Path;
                        if (Directory.Exists(strpath + Constants.TERMSTORE_FOLDER_ADVANCE_EXPORT))
                        {
                            DirectoryInfo di = new DirectoryInfo(strpath + Constants.TERMSTORE_FOLDER_ADVANCE_EXPORT);
                            foreach (FileInfo fi in di.GetFiles())
                            {
                                FileInfo fInfo = fi;
                                try
                                {
                                    fInfo.Delete();
                                }
                                catch (Exception ex)
                                {
                                    LoggingService.LogError(SPOrganizer.Resources.EventSourceConstants.SPORGANIZER_SPEXPLORER_WEBPART,
                                       ex.Message);
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Logs failures of the group lookup, zipping or error auditing. zippath is
                    // returned as it stands at the point of failure.
                    LoggingService.LogError(SPOrganizer.Resources.EventSourceConstants.SPORGANIZER_SPEXPLORER_WEBPART, 
                        ex.Message);
                }                
            }
            else if (selectedNodeDepth == 2)
            {
                // Depth 2 exports a single term set into one file and writes audit entries for
                // each top-level term.
                try
                {
                    objproxy = DORNEMEX.Service.DORNEMEXServiceClient.GetProxy();

                    TermSet tSet = termStore.GetTermSet(selectednodeId);


                    StringBuilder sb = new StringBuilder();
                    sb.AppendLine(Constants.Header);

                    foreach (Term tParent in tSet.Terms)
                    {

                        // Each term has its own try. A failing term is audited as ERROR and the
                        // rest of the set is still written, while any rows already appended for
                        // that term stay in the builder.
                        try
                        {
                            sb.AppendLine(string.Format(Constants.ContentFormat, tSet.Name, tSet.Description,
                                tSet.IsAvailableForTagging, tParent.GetDescription(), tParent.Name));

                            foreach (Term tChild in tParent.Terms)
                            {
                                IterateTermCollections(sb, tChild,
                                    string.Format(Resources.SPOrganizerResource.TermSetHierarchyFormat, tParent.Name));
                            }

                            objproxy.AddActionEntry(Constants.EXPORT_LEVEL_TERMSTORE_TERMSET, "",
                                          SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow,
                                          Constants.EXPORTED,
                                          Constants.SUCCESS);
                            // The audit object pairs the term with its set name and uses the web's
                            // url here, where the other depths use the site's url.
                            objproxy.AddAuditObjectEntry(tParent.Name, tParent.TermSet.Name,
                                    Constants.EXPORTED_TERM_LEVEL, SPContext.Current.Web.Url);
                            objproxy.AddAuditDetailsEntry(Constants.EXPORT_LEVEL_TERMSTORE_TERMSET, "", "",
                                        DateTime.UtcNow, Constants.EXPORTED,
                                        Constants.SUCCESS);
                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError(SPOrganizer.Resources.EventSourceConstants.SPORGANIZER_SPEXPLORER_WEBPART, 
                                ex.Message);

                            objproxy.AddActionEntry(Constants.EXPORT_LEVEL_TERMSTORE_TERMSET, "",
                                   SPContext.Current.Web.CurrentUser.LoginName, System.DateTime.UtcNow,
                                   ex.Message,
                                   Constants.ERROR);
                            objproxy.AddAuditObjectEntry(tParent.Name, tParent.TermSet.Name,
                                    Constants.EXPORTED_TERM_LEVEL, SPContext.Current.Web.Url);
                            objproxy.AddAuditDetailsEntry(Constants.EXPORT_LEVEL_TERMSTORE_TERMSET, "", "",
                                        DateTime.UtcNow, ex.Message, Constants.ERROR);
                        }
                    }

                    // localPath serves as downloadPath at this depth, and the downloadPath
                    // property is not updated.
                    string localPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) +
                        Constants.TermStore_Path;
                    if (!Directory.Exists(Path.Combine(localPath, Constants.TERMSTORE_FOLDER)))
                        Directory.CreateDirectory(Path.Combine(localPath, Constants.TERMSTORE_FOLDER));

                    if (!Directory.Exists(Path.Combine(localPath, Constants.TERMSTORE_FOLDER_ADVANCE_EXPORT)))
                        Directory.CreateDirectory(Path.Combine(localPath, Constants.TERMSTORE_FOLDER_ADVANCE_EXPORT));
                    // The group part of the file name comes from the set's own group through
                    // tSet.Group.
                    using (StreamWriter writer = new StreamWriter(localPath + Constants.TERMSTORE_FOLDER_ADVANCE_EXPORT +
                                       Resources.SPOrganizerResource.PublicSlashString + Path.GetFileName(tSet.Group.Name) + Resources.SPOrganizerResource.HyphenString
                                       + Path.GetFileName(tSet.Name) + Constants.FORMATFILE))
                    {
                        writer.Write(sb);
                    }

                    string sPath = localPath + Constants.TERMSTORE_FOLDER_ADVANCE_EXPORT;
                    // Same zip naming as the other depths: the node text, a hyphen, a fresh Guid
                    // and the zip suffix.
                    zippath = localPath + Constants.TERM_STORE_ZIPPATH +
                                                 Resources.SPOrganizerResource.PublicSlashString + Path.GetFileName(selectedNodeText) +
                                                 Resources.SPOrganizerResource.HyphenString + Guid.NewGuid().ToString()
                                                 + Constants.TERM_STORE_ZIP_EXPORT_FILE;
                    SPOrganizer.Common.Helper.ZipfileHelper rd = new SPOrganizer.Common.Helper.ZipfileHelper();
                    rd.ZipFilesFolders(sPath, zippath, "");
                    string strpath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) +
                                                Constants.TermStore_Path;
                    if (Directory.Exists(strpath + Constants.TERMSTORE_FOLDER_ADVANCE_EXPORT))
                    {
                        DirectoryInfo di = new DirectoryInfo(strpath + Constants.TERMSTORE_FOLDER_ADVANCE_EXPORT);
                        foreach (FileInfo fi in di.GetFiles())
                        {
                            FileInfo fInfo = fi;
                            try
                            {
                                fInfo.Delete();
                            }
                            catch (Exception ex)
                            {
                                LoggingService.LogError(SPOrganizer.Resources.EventSourceConstants.SPORGANIZER_SPEXPLORER_WEBPART,
                                  ex.Message);
                            }
                        }

                    }


                }
                catch (Exception ex)
                {
                    LoggingService.LogError(SPOrganizer.Resources.EventSourceConstants.SPORGANIZER_SPEXPLORER_WEBPART, 
                        ex.Message);
                }                
            }
            else
            {
                // Any other depth returns a resource message in place of a path, so callers must
                // tell it apart from a real zip path.
                zippath = Resources.SPOrganizerResource.Msg_NothingToExport;
            }


            return zippath;
        }

        /// <summary>
        /// Appends one row for tParent and then recurses into its children depth-first, so each row
        /// follows its parent. For top term A with child B and grandchild C, and fmt standing for
        /// TermSetHierarchyFormat, B's path is fmt(A), TERM_Separator, fmt(B). C's path adds
        /// another separator and fmt(C).
        /// </summary>
        private void IterateTermCollections(StringBuilder sb, Term tParent, string strTermPath)
        {
            try
            {
                // Reassigning the parameter stays local to this call, so each sibling starts from
                // the path its caller passed.
                strTermPath = strTermPath + Constants.TERM_Separator +
                    string.Format(Resources.SPOrganizerResource.TermSetHierarchyFormat, tParent.Name);
                // Term rows use ContentFormatTerm with the tagging flag, the description and the
                // accumulated path. They carry no set columns, unlike top-level rows.
                sb.AppendLine(string.Format(Constants.ContentFormatTerm, tParent.IsAvailableForTagging,
                    tParent.GetDescription(), strTermPath));

                foreach (Term tSub in tParent.Terms)
                {
                    // This inner try keeps one failing subtree from stopping its siblings. A
                    // failure on this term's own row reaches the outer catch instead, and then
                    // none of its children are written.
                    try
                    {
                        IterateTermCollections(sb, tSub, strTermPath);
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(SPOrganizer.Resources.EventSourceConstants.SPORGANIZER_SPEXPLORER_WEBPART, 
                            ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(SPOrganizer.Resources.EventSourceConstants.SPORGANIZER_SPEXPLORER_WEBPART, ex.Message);
            }
        }
    }
    /// <summary>
    /// Static helpers that send an error to the service proxy, keyed by the current site's id, so
    /// they need SPContext.
    /// </summary>
    public class ErrorLog
    {
        public static void WriteToErrorLog(string modulename, string methodname, string errormessage)
        {
            DORNEMEX.Service.DORNEMEXServiceApplicationProxy objproxy = DORNEMEX.Service.DORNEMEXServiceClient.GetProxy();
            objproxy.WriteToErrorLog(SPContext.Current.Site.ID, modulename, methodname, errormessage);

        }
        /// <summary>
        /// Only the exception message is forwarded. The stack trace and inner exceptions are not
        /// passed on.
        /// </summary>
        public static void WriteToErrorLog(string modulename, string methodname, Exception ex)
        {
            DORNEMEX.Service.DORNEMEXServiceApplicationProxy objproxy = DORNEMEX.Service.DORNEMEXServiceClient.GetProxy();
            objproxy.WriteToErrorLog(SPContext.Current.Site.ID, modulename, methodname, ex.Message);
        }
    }
    /// <summary>
    /// XML type named Operators, whose Items array maps to repeated QueryOperator elements.
    /// </summary>
    [XmlType("Operators")]
    public class QueryOperators
    {
        private QueryOperator[] itemsField;

        /// <summary>
        /// With IsNullable set, null entries in the array are serialized as elements marked xsi:nil
        /// rather than being left out.
        /// </summary>
        [XmlElement("QueryOperator", IsNullable = true)]
        public QueryOperator[] Items
        {
            get { return this.itemsField; }
            set { this.itemsField = value; }
        }
    }
    /// <summary>
    /// One operator choice, serialized with Value and Text as attributes of its element.
    /// </summary>
    public class QueryOperator
    {
        private string _value;
        [XmlAttribute("Value")]
        public string Value
        {
            get { return this._value; }
            set { this._value = value; }
        }
        private string _text;
        [XmlAttribute("Text")]
        public string Text
        {
            get { return this._text; }
            set { this._text = value; }
        }
    }
    /// <summary>
    /// Produces a CAML FieldRef fragment for the query builder's field, and only when the list
    /// actually has that field.
    /// </summary>
    public class FieldRef
    {
        // Caml query case field properties
        private const string FieldRefTemplate = "<FieldRef Name='{0}'/>";

        private string internalFieldName = string.Empty;
        private string displayFieldName = string.Empty;

        private SPList list;
        private QueryBuilder caml;

        /// <summary>
        /// Checks the stored internal name against the list's fields. It is evaluated again on
        /// every access, so it reflects the current field collection.
        /// </summary>
        public bool IsFieldExists
        {

            get
            {
                return list.Fields.ContainsField(internalFieldName);
            }
        }

        /// <summary>
        /// The field name is copied from the query when the object is built, so later changes to
        /// the query's FieldInternalName are not seen.
        /// </summary>
        public FieldRef(SPList list, QueryBuilder query)
        {
            this.list = list;
            this.caml = query;
            this.internalFieldName = query.FieldInternalName;
        }

        /// <summary>
        /// Returns an empty string when the field is missing. Otherwise the resolved name is
        /// wrapped by the FieldRefFormat resource.
        /// </summary>
        public string FieldRefElement
        {
            get
            {
                string f = GetFieldRef();
                if (string.IsNullOrEmpty(f)) return string.Empty;
                else return string.Format(Resources.SPOrganizerResource.FieldRefFormat, f);
            }
        }

        /// <summary>
        /// Resolves the field through the list and returns its InternalName, or an empty string
        /// when the list lacks it.
        /// </summary>
        private string GetFieldRef()
        {
            string fieldRef = string.Empty;

            // Check if intenal name field contains in specified list.
            if (IsFieldExists)
            {
                SPField field = list.Fields.GetField(internalFieldName);
                fieldRef = field.InternalName;
            }
            return fieldRef;
        }
    }
    /// <summary>
    /// Runs the license evaluation for the product and publishes the outcome in static Product
    /// members read by other code.
    /// </summary>
    public class EvalChecker
    {
        /// <summary>
        /// Returns true only when the type is Eval or NFRLicense and the period is not expired.
        /// Expired and all other types return false. bRegisterProduct chooses between registering
        /// with the stored text fields and a plain evaluation, and both paths receive
        /// bShowEvalDialog.
        /// </summary>
        public bool CheckEval(bool bRegisterProduct = false, bool bShowEvalDialog = true)
        {
            bool bReturn = false;
            ZalvaVik.Fennodex_LicWebEvaluation evalObject = null;
            int retval = 0;
            try
            {
                evalObject = new ZalvaVik.Fennodex_LicWebEvaluation();
                evalObject.ProductLongName = Resources.SPOrganizerResource.FullName;
                evalObject.ProductShortName = Resources.SPOrganizerResource.ShortName;
                evalObject.ProductVersion = Resources.SPOrganizerResource.Version;
                evalObject.SetAppPath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData));
                short evalDays = evalObject.GetNthDay();
                evalObject.SetLicenseScheme(Resources.SPOrganizerResource.ProductScheme);

                DORNEMEX.Service.DORNEMEXServiceApplicationProxy objproxy = DORNEMEX.Service.DORNEMEXServiceClient.GetProxy();
                // The proxy's list is read by index: 1 and 2 are the config and license content, 3
                // is a date string and 4 is a url. A shorter list or an unparsable date throws and
                // is logged by the general catch.
                List<String> keyvalues = objproxy.LicenseDetails();
                DateTime fileCreateDate = DateTime.Parse(keyvalues[3]);
                string nthDayFile = (DateTime.UtcNow - fileCreateDate).Days.ToString();
                evalObject.SetFileContent(keyvalues[1], keyvalues[2]);
                string url = keyvalues[4];
                // The url is stored encrypted through the proxy and decrypted again below into
                // DecryptedEvalUrl.
                url = OrganizerUtility.Encrypt(url);
                if (bRegisterProduct)
                {
                    string strFailedRegCode = "";
                    // Registration reads strConfigFileText and strLicenseFileText, which
                    // licDetails sets before calling in.
                    retval = (int)evalObject.RegisterProduct(bShowEvalDialog, "", strConfigFileText, strLicenseFileText, ref strFailedRegCode);
                    // A result of zero keeps the EvalType already held in Product, so the cast
                    // below leaves the type unchanged.
                    if (retval == 0)
                    {
                        retval = (int)Product.EvalType;
                    }
                    // The content after registration is read back into the fields by ref, then
                    // saved through AddDetailsEntry with the current UTC time.
                    evalObject.GetFileContent(ref strConfigFileText, ref strLicenseFileText);
                    objproxy.AddDetailsEntry(strConfigFileText, strLicenseFileText, DateTime.UtcNow, url);
                }
                if (!bRegisterProduct)
                {
                    // The last argument is 0 to show the dialog and 1 to suppress it.
                    retval = (int)evalObject.Evaluation(Resources.SPOrganizerResource.ShortName, Resources.SPOrganizerResource.Version, (short)(bShowEvalDialog ? 0 : 1));
                    string config = keyvalues[1];
                    string lic = keyvalues[2];
                    // config and lic start as the stored values, and GetFileContent overwrites
                    // them by ref before they are saved. The class fields are not changed on this
                    // path.
                    evalObject.GetFileContent(ref config, ref lic);
                    objproxy.AddDetailsEntry(config, lic, DateTime.UtcNow, url);
                }

                Product.EvalUrl = url;
                string decryptUrl = OrganizerUtility.Decrypt(url);
                Product.DecryptedEvalUrl = decryptUrl;
                // retval is cast directly to EvalTypeEnum. A code that matches neither branch
                // below leaves bReturn false.
                Product.EvalType = (Product.EvalTypeEnum)retval;
                Product.isEvalPeriodExpired = evalObject.IsEvalPeriodExpired;
                Product.isEvalPeriodStarted = evalObject.IsEvalPeriodStarted;
                if (Product.EvalType == Product.EvalTypeEnum.Expired)
                {
                    bReturn = false;
                }
                else if (Product.EvalType == Product.EvalTypeEnum.Eval || Product.EvalType == Product.EvalTypeEnum.NFRLicense)
                {
                    if (!evalObject.IsEvalPeriodExpired)
                    {
                        bReturn = true;
                    }
                }

                Product.LicenseType = evalObject.LicenseType;
                Product.LicenseDescription = evalObject.LicenseDescription;
                Product.LicenseDisplayName = evalObject.LicenseDisplayName;
                Product.CustomerName = evalObject.CustomerName;
                Product.LicenseEdition = evalObject.LicenseEdition;
                Product.ValidFromDate = evalObject.ValidFromDate;
                Product.ValidFromDisplayName = (string.IsNullOrEmpty(evalObject.ValidFromDisplayName) == true) ? Resources.SPOrganizerResource.ValidFromEvalString : evalObject.ValidFromDisplayName;
                Product.ValidUntilDate = evalObject.ValidUntilDate;
                Product.ValidUntilDisplayName = (string.IsNullOrEmpty(evalObject.ValidUntilDisplayName) == true) ? Resources.SPOrganizerResource.ValidUntilEvalString : evalObject.ValidUntilDisplayName;
                // Total period and current day are turned into strings. On day 5 of 30,
                // EvalDayOnMessage becomes EvalDayOnMessage1, 5, EvalDayOnMessage2, 30,
                // EvalDayOnMessage3.
                Product.EvalTotalPeriod = evalObject.GetTotalPeriod().ToString();
                Product.EvalNthDay = evalObject.GetNthDay().ToString();
                Product.EvalMessage = Resources.SPOrganizerResource.EvalMessage1 + evalObject.GetTotalPeriod().ToString() + Resources.SPOrganizerResource.EvalMessage2 + Product.FullName + Resources.SPOrganizerResource.EvalMessage3;
                Product.EvalDayOnMessage = Resources.SPOrganizerResource.EvalDayOnMessage1 + evalObject.GetNthDay().ToString() + Resources.SPOrganizerResource.EvalDayOnMessage2 + evalObject.GetTotalPeriod().ToString() + Resources.SPOrganizerResource.EvalDayOnMessage3;
                Product.ValidFromDate = evalObject.ValidFromDate;
                Product.ValidFromDisplayName = evalObject.ValidFromDisplayName;
                Product.ValidUntilDate = evalObject.ValidUntilDate;
                Product.ValidUntilDisplayName = evalObject.ValidUntilDisplayName;
            }
            catch (System.NullReferenceException)
            {
                // A null reference anywhere above, such as a null list from the proxy, hands the
                // request to SharePoint's error page with the invalid-try message.
                Microsoft.SharePoint.Utilities.SPUtility.TransferToErrorPage(Resources.SPOrganizerResource.Msg_InvalidTry);
            }
            catch (Exception e)
            {
                // Other failures are logged, and bReturn is returned as it stood when the
                // exception was thrown.
                LoggingService.LogError(SPOrganizer.Resources.EventSourceConstants.SPORGANIZER_DASHBOARD, Resources.SPOrganizerResource.EvalErrorMessage + e.Message);
            }
            return bReturn;
        }

        /// <summary>
        /// Set by licDetails and passed to RegisterProduct. After registration it is overwritten by
        /// ref with the content that was read back.
        /// </summary>
        public string strConfigFileText = null;

        public string strLicenseFileText = null;

        /// <summary>
        /// Stores the supplied config and license text, then registers without showing the dialog.
        /// The boolean result is discarded, so callers read the outcome from Product.
        /// </summary>
        public void licDetails(string cfgkey, string lickey)
        {
            strConfigFileText = cfgkey;
            strLicenseFileText = lickey;
            CheckEval(true, false);

        }
    }
}
