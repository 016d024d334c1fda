/*
 * Copies a SharePoint document or list item from a source web to a destination list and replays
 * its version history one stored version at a time. For a document, each historical version and
 * then the current file are uploaded to the same destination URL, keeping authors, dates and
 * approval state; metadata and permissions are restored on the final pass. For a list item,
 * destination items with the same title are first recycled, passed to VersionAdder or left alone,
 * depending on versioningOption. The item's versions are then written onto one destination item,
 * oldest first. Both methods read site, web and list IDs from class state, and both store an XML
 * Definition of the item there for the error audit entries sent through proxy.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Collections;
using System.Data;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using System.ComponentModel;
using Microsoft.SharePoint.WebControls;
using DORNEMEX.Service.Logging;
using System.IO;
using Microsoft.SharePoint.Taxonomy;
using Microsoft.BusinessData.MetadataModel;
using Microsoft.BusinessData.MetadataModel.Collections;
using Microsoft.SharePoint.WebPartPages;

namespace DORNEMEX.Service.Metadata
{
    public partial class CopyListContent
    {
        /// <summary>
        /// Uploads srcitem's file to itemfullurl in the destination list once for every stored
        /// version and once more for the current file, so a file with three stored versions takes
        /// four passes. Every pass keeps the source author and creation time, while the editor,
        /// modified time and check-in comment come from the version being replayed. Each pass has
        /// its own try block, so a failing version is logged and audited and the remaining versions
        /// are still attempted.
        /// </summary>
        private void MovingWithVersions(SPListItem srcitem, string itemfullurl)
        {
            // Both sites are opened from IDs held by the class and are disposed when the method
            // returns; the webs opened from them below are used only inside this scope.
            using (SPSite currsite = new SPSite(currentSiteId))
            {
                using (SPSite srcsite = new SPSite(srcsiteId))
                {
                    SPWeb srcsubWeb = srcsite.OpenWeb(srcWebId);
                    SPWeb destsubWeb = currsite.OpenWeb(destWebId);
                    SPFile srcfile = srcitem.File;
                    SPUser author = srcfile.Author;
                    // The source file's creation time, converted to local time, becomes the
                    // created date of every uploaded version.
                    DateTime created = srcfile.TimeCreated.ToLocalTime();
                    int actualversionCount = srcfile.Versions.Count;
                    // The bound is inclusive. Indexes below actualversionCount address stored
                    // versions, and the last pass, where version equals the count, uploads the
                    // current file. Index 0 is treated as the first version, because it takes the
                    // file's author as its editor.
                    for (int version = 0; version <= actualversionCount; version++)
                    {
                        //current file merge
                        try
                        {
                            // The one-row table holding the item's display name is serialized to
                            // XML and stored in Definition, which the catch block below sends with
                            // its action entry; it is rebuilt on every pass.
                            StringWriter sw = new StringWriter();
                            //write propertyvalue to table  
                            DataTable Filedefn = new DataTable("MergeLists");
                            Filedefn.Columns.Add("srcitem");
                            DataRow dr = Filedefn.NewRow();
                            dr["srcitem"] = srcitem.DisplayName;
                            Filedefn.Rows.Add(dr);
                            Filedefn.WriteXml(sw);
                            Definition = sw.ToString();

                            //-------check for version archive-----------------------//
                            string comment = "Modified on " + DateTime.UtcNow;
                            bool isMinor = false;
                            DateTime modified;
                            SPFileVersion v;
                            SPUser modifiedBy;
                            Hashtable properties;
                            Stream inputstream;

                            // A stored version supplies its own properties, creator, creation
                            // time, check-in comment and content stream, replacing the default
                            // comment above. The final pass reads the same values from the live
                            // file.
                            if (version < actualversionCount)
                            {
                                v = srcitem.File.Versions[version];
                                properties = v.Properties;
                                // The first stored version is credited to the file's author rather
                                // than to its recorded creator.
                                modifiedBy = ((version == 0) ? author : v.CreatedBy);
                                modified = v.Created.ToLocalTime();
                                comment = v.CheckInComment;
                                // The flag is set when the version label ends in ".0", so "2.0"
                                // sets it and "2.1" leaves it false; it picks the approval branch
                                // further down.
                                isMinor = v.VersionLabel.EndsWith(".0");
                                inputstream = v.OpenBinaryStream();
                            }
                            else
                            {
                                modifiedBy = srcfile.ModifiedBy;
                                modified = srcfile.TimeLastModified.ToLocalTime();
                                properties = srcfile.Properties;
                                comment = srcfile.CheckInComment;
                                // For the current file the flag follows the minor part of its
                                // version number, so a file at 3.0 sets it and one at 3.2 does
                                // not.
                                isMinor = (srcfile.MinorVersion == 0);
                                inputstream = srcfile.OpenBinaryStream();
                            }
                            SPList sublist = destsubWeb.Lists[destlistId];
                            //-------end check for version archive-----------------------//
                            SPFile destfile = sublist.RootFolder.Files.Add(itemfullurl, inputstream, properties, destsubWeb.EnsureUser(author.LoginName), destsubWeb.EnsureUser(modifiedBy.LoginName), created, modified, comment, true);
                            sublist.Update();
                            //check whether its having unique permissions
                            if (srcitem.HasUniqueRoleAssignments && version == actualversionCount)
                            {
                                // Permissions are copied only once, on the final pass, and only
                                // when the source item has its own role assignments;
                                // itemroleAssignments receives both items and both webs.
                                itemroleAssignments(srcitem, destfile.Item, srcsubWeb, destsubWeb);
                            }

                            //Adding metadata starts
                            if (version == actualversionCount)
                            {
                                // Column values are copied only after the current file has been
                                // uploaded, so they land on the newest destination version and not
                                // on the historical ones.
                                try
                                {
                                    foreach (SPField field in srcitem.ParentList.Fields)
                                    {
                                        // The filter skips hidden, unique-valued, read-only and
                                        // recurrence fields. It also skips the ID, attachments,
                                        // workspace link, end time and all-day columns, and any
                                        // field whose title is not found in the destination list;
                                        // here the destination match is by title.
                                        if (field.Hidden == false && field.EnforceUniqueValues == false && field.InternalName != "ID" && field.InternalName.ToLower() != "attachments" && field.ReadOnlyField == false && destfile.Item.ParentList.Fields.ContainsField(field.Title) && field.InternalName != "WorkspaceLink" && field.Title != "End Time" && field.InternalName != "fAllDayEvent" && field.Type != SPFieldType.Recurrence)
                                        {
                                            // Only lookup, user and Invalid-typed fields enter
                                            // this branch; fields of any other type are not
                                            // touched by this loop.
                                            if (field.Type == SPFieldType.Lookup || field.Type == SPFieldType.User || field.Type == SPFieldType.Invalid)
                                            {
                                                String fieldValue = String.Empty;
                                                // The source value is read as display text and also
                                                // stored in the shared FieldValue member; an empty
                                                // string skips the field.
                                                fieldValue = field.GetFieldValueAsText(srcitem[field.InternalName]);
                                                FieldValue = fieldValue;
                                                if (fieldValue != "")
                                                {
                                                    // Of the three admitted types, only lookups pass
                                                    // this test, and they are converted against the
                                                    // destination item. User and Invalid-typed fields
                                                    // fall through to the branches below, which select
                                                    // by type name.
                                                    if (field.Type != SPFieldType.Invalid && field.Type != SPFieldType.Computed && field.Type != SPFieldType.User)
                                                    {
                                                        destfile.Item[field.InternalName] = ConvertValueToFieldType(field, fieldValue, destfile.Item);
                                                    }
                                                    else
                                                    {
                                                        if (field.TypeAsString == "BusinessData")
                                                        {
                                                            // A business-data field writes the converted value
                                                            // both to its related field and to itself. It then
                                                            // copies each secondary field, addressed as the
                                                            // field title, a colon and a space, and the
                                                            // secondary name.
                                                            SPBusinessDataField bField = (SPBusinessDataField)field;
                                                            destfile.Item[bField.RelatedField] = ConvertValueToFieldType(field, fieldValue, destfile.Item);
                                                            destfile.Item[field.InternalName] = ConvertValueToFieldType(field, fieldValue, destfile.Item);
                                                            string[] secondaryField = bField.GetSecondaryFieldsNames();
                                                            if (secondaryField.Length > 0)
                                                            {
                                                                foreach (string srcfieldTitle in secondaryField)
                                                                {
                                                                    fieldValue = field.GetFieldValueAsText(srcitem[field.Title + ": " + srcfieldTitle]);
                                                                    destfile.Item[field.Title + ": " + srcfieldTitle] = ConvertValueToFieldType(field, fieldValue, destfile.Item);
                                                                }
                                                            }
                                                        }
                                                        if (field.Type == SPFieldType.User)
                                                        {
                                                            // User values are converted with the source item as
                                                            // context, unlike the other conversions, which use
                                                            // the destination item.
                                                            destfile.Item[field.InternalName] = ConvertValueToFieldType(field, fieldValue, srcitem);
                                                        }
                                                        if (field.InternalName == "ContentType")
                                                        {
                                                            // For the content type column, the converted value
                                                            // is written into ContentTypeId.
                                                            destfile.Item["ContentTypeId"] = ConvertValueToFieldType(field, fieldValue, destfile.Item);
                                                        }
                                                        // Unsafe updates are allowed on the destination web
                                                        // first. The label is then looked up in the term set
                                                        // bound to the destination field of the same title,
                                                        // and the first matching term is assigned.
                                                        if (field.TypeAsString == "TaxonomyFieldType")
                                                        {
                                                            destsubWeb.AllowUnsafeUpdates = true;
                                                            TaxonomyField taxonomyField = (TaxonomyField)destfile.Item.ParentList.Fields[field.Title];
                                                            TaxonomySession ss = new TaxonomySession(currsite);
                                                            TermStore ts = ss.TermStores[taxonomyField.SspId];
                                                            TermSet tSet = ts.GetTermSet(taxonomyField.TermSetId);
                                                            TermCollection terms = tSet.GetTerms(fieldValue, true);
                                                            taxonomyField.SetFieldValue(destfile.Item, terms[0]);
                                                        }
                                                        // The labels are split on semicolons from
                                                        // FieldValue, which holds the same text as
                                                        // fieldValue here. Each label is resolved to its
                                                        // first matching term, and the whole list is set at
                                                        // once; "Red;Blue" gives a two-term list.
                                                        if (field.TypeAsString == "TaxonomyFieldTypeMulti")
                                                        {
                                                            destsubWeb.AllowUnsafeUpdates = true;
                                                            TaxonomyField taxonomyField = (TaxonomyField)destfile.Item.ParentList.Fields[field.Title];
                                                            TaxonomySession ss = new TaxonomySession(currsite);
                                                            TermStore ts = ss.TermStores[taxonomyField.SspId];
                                                            TermSet tSet = ts.GetTermSet(taxonomyField.TermSetId);
                                                            List<Term> tList = new List<Term>();
                                                            String[] multiterms = FieldValue.Split(';');
                                                            foreach (string m in multiterms)
                                                            {
                                                                TermCollection terms = tSet.GetTerms(m, true);
                                                                tList.Add(terms[0]);
                                                            }
                                                            taxonomyField.SetFieldValue(destfile.Item, tList);
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }

                                    // After the column loop, SystemFieldsUpdate receives the
                                    // source item and the destination list item.
                                    SystemFieldsUpdate(srcitem, destfile.Item);
                                }
                                catch (Exception ex)
                                {
                                    // A metadata failure is only logged, so the approval and date
                                    // steps below still run for the final pass.
                                    LoggingService.LogError("SPIOServiceError", ex.Message +"+++++++48");
                                }

                                //Adding metadata ends
                            }
                            // Approval handling runs only when the pass was flagged and the
                            // destination list keeps minor versions; all other passes take the
                            // else branch.
                            if (isMinor && sublist.EnableMinorVersions)
                            {
                                var uItem = destfile.Item;


                                // On a historical pass the editor is set and saved with
                                // UpdateOverwriteVersion, so the change goes into the version just
                                // uploaded instead of creating another one.
                                if (version != actualversionCount)
                                {
                                    uItem["Editor"] = destsubWeb.EnsureUser(modifiedBy.LoginName);
                                    uItem.UpdateOverwriteVersion();
                                }

                                // When moderation is off at the destination, it is switched on
                                // first and the item is approved with the current UTC time as the
                                // moderation comment. When moderation is already on, the item is
                                // approved without a comment.
                                if (!sublist.EnableModeration)
                                {
                                    if (!sublist.EnableModeration)
                                    {
                                        sublist.EnableModeration = true;
                                        sublist.Update();
                                    }
                                    SPModerationInformation mod = uItem.ModerationInformation;
                                    mod.Comment = DateTime.UtcNow.ToString();
                                    mod.Status = SPModerationStatusType.Approved;
                                    uItem.Update();
                                }
                                else
                                {
                                    SPModerationInformation mod = uItem.ModerationInformation;
                                    mod.Status = SPModerationStatusType.Approved;
                                    uItem.Update();
                                }

                                // A historical pass then rewrites created, modified and editor and
                                // saves them with SystemUpdate, so the save does not replace them
                                // with its own time and user.
                                if (version != actualversionCount)
                                {
                                    uItem["Created"] = srcfile.TimeCreated.ToLocalTime();
                                    uItem["Modified"] = modified;
                                    uItem["Editor"] = destsubWeb.EnsureUser(modifiedBy.LoginName);
                                    uItem.SystemUpdate();
                                }

                                // On the final pass only the modified time is restored; the
                                // created time and editor stay as the upload set them.
                                if (version == actualversionCount)
                                {
                                    uItem["Modified"] = modified;
                                    uItem.SystemUpdate();
                                }
                            }
                            else
                            {
                                // Unflagged historical passes set created, modified and editor in
                                // one UpdateOverwriteVersion call; an unflagged final pass needs
                                // nothing more here.
                                if (version != actualversionCount)
                                {
                                    var uItem = destfile.Item;
                                    uItem["Created"] = srcfile.TimeCreated.ToLocalTime();
                                    uItem["Modified"] = modified;
                                    uItem["Editor"] = destsubWeb.EnsureUser(modifiedBy.LoginName);
                                    uItem.UpdateOverwriteVersion();
                                }
                            }

                        }
                        catch (Exception ex)
                        {
                            // A failed pass is logged and recorded three times through proxy: as a
                            // MergeList action carrying Definition, as an audit object for the
                            // source item, and as an audit detail with the error message. The loop
                            // then moves on to the next version.
                            LoggingService.LogError("SPIOServiceError", ex.Message +"+++++++47");
                            proxy.AddActionEntry("MergeList", Definition, currentWebUser, DateTime.UtcNow, ex.Message, "Error");
                            proxy.AddAuditObjectEntry(srcitem.DisplayName, srcitem.ParentList.Title, "ListItem", srcitem.Url);
                            proxy.AddAuditDetailsEntry(srcitem.DisplayName, "", "", System.DateTime.UtcNow, ex.Message, "Error");
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Writes the versions of a list item onto a destination item, after deciding what to do
        /// with destination items that share the source item's title. The source's versioning and
        /// minor-version settings are copied to the destination list first, so that later saves can
        /// be kept as separate versions.
        /// </summary>
        private void MovingItemsWithVersions(SPListItem srcitem, SPListItem destitem)
        {
            //current item merge
            using (SPSite currsite = new SPSite(currentSiteId))
            {
                using (SPSite srcsite = new SPSite(srcsiteId))
                {
                    SPWeb srcsubWeb = srcsite.OpenWeb(srcWebId);
                    SPWeb destsubWeb = currsite.OpenWeb(destWebId);
                    SPList srclist = srcsubWeb.Lists[srcListId];
                    SPList destlist = destsubWeb.Lists[destlistId];
                    // Versioning settings are only switched on, never off, and only when the
                    // source list has them; each change is saved with its own Update call.
                    if (srclist.EnableVersioning)
                    {
                        if (!destlist.EnableVersioning)
                        {
                            destlist.EnableVersioning = true;
                            destlist.Update();
                        }
                        if (srclist.EnableMinorVersions && !destlist.EnableMinorVersions)
                        {
                            destlist.EnableMinorVersions = true;
                            destlist.Update();
                        }
                    }
                    SPListItemVersionCollection srcItemVersions = srcitem.Versions;
                    int actualVersion = srcItemVersions.Count;
                    SPListItem destItemCopy = destitem;
                    // The query searches every folder of the destination list for items whose
                    // Title equals the source title, returning at most 100 rows.
                    SPQuery query = new SPQuery();
                    query.ViewAttributes = "Scope=\"RecursiveAll\"";
                    query.RowLimit = 100;
                    var taxQuery = @"<Where><Eq><FieldRef Name='{0}'/><Value Type='Text'>{1}</Value></Eq></Where>";
                    // The title is XML-escaped before it goes into the CAML text, so "A & B"
                    // becomes "A &amp; B" and the query stays well formed.
                    var myquery = string.Format(taxQuery, "Title", System.Security.SecurityElement.Escape(srcitem.Title));
                    query.Query = myquery;
                    SPListItemCollection ListItemCollection = destlist.GetItems(query);
                    // The matches are handled by versioningOption: 0 collects their IDs for
                    // recycling, 1 hands each match to VersionAdder when the source keeps
                    // versions, and 2 keeps destitem as the item to write.
                    if (ListItemCollection.Count != 0)
                    {
                        List<int> itemIds = new List<int>();
                        foreach (SPListItem item in ListItemCollection)
                        {
                            if (versioningOption == 0)
                            {
                                // IDs are collected here and the items are recycled only after the
                                // loop, so the result collection is not changed while it is being
                                // enumerated.
                                itemIds.Add(item.ID);
                            }

                            if (versioningOption == 1)
                            {
                                if (srclist.EnableVersioning)
                                {
                                    if (!destlist.EnableVersioning)
                                    {
                                        destlist.EnableVersioning = true;
                                        destlist.Update();
                                    }
                                    if (srclist.EnableMinorVersions && !destlist.EnableMinorVersions)
                                    {
                                        destlist.EnableMinorVersions = true;
                                        destlist.Update();
                                    }
                                    // VersionAdder receives the source item and each matching
                                    // destination item; for option 1 with matches, the version
                                    // replay below is then skipped.
                                    VersionAdder(srcitem, item);
                                }
                                else
                                {
                                    destItemCopy = destitem;
                                }
                            }

                            if (versioningOption == 2)
                            {
                                destItemCopy = destitem;
                            }

                        }
                        if (versioningOption == 0)
                        {
                            foreach (int item in itemIds)
                            {
                                SPListItem titem = destlist.GetItemById(item);
                                // Each matching item goes to the recycle bin instead of being
                                // deleted outright, and the list is updated after each one.
                                titem.Recycle();
                                destlist.Update();
                            }
                        }
                    }
                    
                    // The replay runs for every option other than 1, and for option 1 only when no
                    // destination item shares the title.
                    if (versioningOption!=1 || ListItemCollection.Count == 0)
                    {
                        // The item version collection lists the newest version first, so counting
                        // down from Count-1 to 0 writes the oldest version first and the current
                        // one last; with three versions the indexes run 2, 1, 0.
                        for (int version = actualVersion-1; version >= 0; version--)
                        {
                            try
                            {
                                // As in the document method, Definition holds the display name as
                                // XML for the audit entries in the outer catch, here under the
                                // table name CopySites.
                                StringWriter sw = new StringWriter();
                                //write propertyvalue to table  
                                DataTable Filedefn = new DataTable("CopySites");
                                Filedefn.Columns.Add("srcitem");
                                DataRow dr = Filedefn.NewRow();
                                dr["srcitem"] = srcitem.DisplayName;
                                Filedefn.Rows.Add(dr);
                                Filedefn.WriteXml(sw);
                                Definition = sw.ToString();
                                SPListItemVersion v = srcItemVersions[version];
                                try
                                {
                                    // Created and Modified both take the version's creation time,
                                    // converted from UTC with the source web's time zone. Author
                                    // and Editor both take the version's creator, resolved in the
                                    // destination web.
                                    destItemCopy["Created"] = v.ListItem.Web.RegionalSettings.TimeZone.UTCToLocalTime(v.Created);
                                    destItemCopy["Modified"] = v.ListItem.Web.RegionalSettings.TimeZone.UTCToLocalTime(v.Created);
                                    destItemCopy["Author"] = destsubWeb.EnsureUser(v.CreatedBy.User.LoginName);
                                    destItemCopy["Editor"] = destsubWeb.EnsureUser(v.CreatedBy.User.LoginName);

                                    //If the list/library is event type then take these columns of data
                                    if (srclist.BaseTemplate == SPListTemplateType.Events)
                                    {


                                        // Event columns are copied straight from the version,
                                        // because the general loop below skips End Time and the
                                        // all-day flag; each pass gets a new UID.
                                        destItemCopy["Location"] = v["Location"];
                                        destItemCopy["Start Time"] = v["Start Time"];
                                        destItemCopy["End Time"] = v["End Time"];
                                        destItemCopy["Description"] = v["Description"];
                                        destItemCopy["Title"] = v["Title"];
                                        destItemCopy["fAllDayEvent"] = v["fAllDayEvent"];
                                        destItemCopy["UID"] = System.Guid.NewGuid();
                                        //copy Recurrence data from source.
                                        string RecurrenceData = v["Recurrence"].ToString();
                                        // The recurrence flag is read as text, and only "true", in
                                        // any letter case, copies the event type, time zone,
                                        // recurrence rule and XML time zone; the rule and the XML
                                        // time zone are copied as display text.
                                        if (RecurrenceData.ToLower() == "true")
                                        {
                                            destItemCopy["EventType"] =Int32.Parse(v["EventType"].ToString());
                                            destItemCopy["TimeZone"] = v["TimeZone"].ToString();
                                            destItemCopy["Recurrence"] = 1;
                                            
                                            SPField destRecurf = srclist.Fields["RecurrenceData"];
                                            String recurfieldValue = destRecurf.GetFieldValueAsText(v["RecurrenceData"]);
                                            SPField destTimezf = v.Fields["XMLTZone"];
                                            destItemCopy["RecurrenceData"] = recurfieldValue;
                                            String tzonefieldValue = destTimezf.GetFieldValueAsText(v["XMLTZone"]);
                                            destItemCopy["XMLTZone"] = tzonefieldValue;
                                        }
                                    }
                                    try
                                    {
                                        // This filter matches the one in the document method,
                                        // except that destination fields are matched by internal
                                        // name. Also, every field type that passes reaches the
                                        // conversion below, not only lookup, user and Invalid
                                        // types.
                                        foreach (SPField field in srclist.Fields)
                                        {
                                            if (field.Hidden == false && field.EnforceUniqueValues == false && field.InternalName != "ID" && field.InternalName.ToLower() != "attachments" && field.ReadOnlyField == false && destlist.Fields.ContainsField(field.InternalName) && field.InternalName != "WorkspaceLink" && field.Title != "End Time" && field.InternalName != "fAllDayEvent" && field.Type != SPFieldType.Recurrence)
                                            {
                                                String fieldValue = String.Empty;
                                                fieldValue = field.GetFieldValueAsText(v[field.InternalName]);
                                                FieldValue = fieldValue;
                                                if (fieldValue != "")
                                                {
                                                    if (field.Type != SPFieldType.Invalid && field.Type != SPFieldType.Computed && field.Type != SPFieldType.User)
                                                    {
                                                        destItemCopy[field.InternalName] = ConvertValueToFieldType(field, fieldValue, destItemCopy);
                                                    }
                                                    else
                                                    {
                                                        if (field.TypeAsString == "BusinessData")
                                                        {
                                                            SPBusinessDataField bField = (SPBusinessDataField)field;
                                                            destItemCopy[bField.RelatedField] = ConvertValueToFieldType(field, fieldValue, destItemCopy);
                                                            destItemCopy[field.InternalName] = ConvertValueToFieldType(field, fieldValue, destItemCopy);
                                                            string[] secondaryField = bField.GetSecondaryFieldsNames();
                                                            if (secondaryField.Length > 0)
                                                            {
                                                                foreach (string srcfieldTitle in secondaryField)
                                                                {
                                                                    fieldValue = field.GetFieldValueAsText(v[field.Title + ": " + srcfieldTitle]);
                                                                    destItemCopy[field.Title + ": " + srcfieldTitle] = ConvertValueToFieldType(field, fieldValue, destItemCopy);
                                                                }
                                                            }
                                                        }
                                                        if (field.Type == SPFieldType.User)
                                                        {
                                                            // User values are converted against the version's
                                                            // source item, while the other conversions use the
                                                            // destination item.
                                                            destItemCopy[field.InternalName] = ConvertValueToFieldType(field, fieldValue, v.ListItem);
                                                        }
                                                        if (field.InternalName == "ContentType")
                                                        {
                                                            destItemCopy["ContentTypeId"] = ConvertValueToFieldType(field, fieldValue, destItemCopy);
                                                        }
                                                        // Taxonomy labels are resolved as in the document
                                                        // method, taking the first term that matches each
                                                        // label in the term set of the destination field
                                                        // with the same title.
                                                        if (field.TypeAsString == "TaxonomyFieldType")
                                                        {
                                                            destsubWeb.AllowUnsafeUpdates = true;
                                                            TaxonomyField taxonomyField = (TaxonomyField)destlist.Fields[field.Title];
                                                            TaxonomySession ss = new TaxonomySession(currsite);
                                                            TermStore ts = ss.TermStores[taxonomyField.SspId];
                                                            TermSet tSet = ts.GetTermSet(taxonomyField.TermSetId);
                                                            TermCollection terms = tSet.GetTerms(fieldValue, true);
                                                            taxonomyField.SetFieldValue(destItemCopy, terms[0]);
                                                        }
                                                        if (field.TypeAsString == "TaxonomyFieldTypeMulti")
                                                        {
                                                            destsubWeb.AllowUnsafeUpdates = true;
                                                            TaxonomyField taxonomyField = (TaxonomyField)destlist.Fields[field.Title];
                                                            TaxonomySession ss = new TaxonomySession(currsite);
                                                            TermStore ts = ss.TermStores[taxonomyField.SspId];
                                                            TermSet tSet = ts.GetTermSet(taxonomyField.TermSetId);
                                                            List<Term> tList = new List<Term>();
                                                            String[] multiterms = FieldValue.Split(';');
                                                            foreach (string m in multiterms)
                                                            {
                                                                TermCollection terms = tSet.GetTerms(m, true);
                                                                tList.Add(terms[0]);
                                                            }
                                                            taxonomyField.SetFieldValue(destItemCopy, tList);
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        // Field copy errors are only logged, so the item is still
                                        // saved with the system values set above.
                                        LoggingService.LogError("SPIOServiceError", ex.Message +"+++++++48");
                                    }
                                    // Update runs once per source version, so on a versioned
                                    // destination list each replayed version becomes a destination
                                    // version.
                                    destItemCopy.Update();
                                    // If the source list uses content approval, approval is
                                    // switched on at the destination and the version's moderation
                                    // status is copied; SystemUpdate(false) saves it without
                                    // adding another version.
                                    if (srclist.EnableModeration)
                                    {
                                        if (!destlist.EnableModeration)
                                        {
                                            destlist.EnableModeration = true;
                                            destlist.Update();
                                        }
                                        destItemCopy["_ModerationStatus"] = v["_ModerationStatus"];
                                        destItemCopy.SystemUpdate(false);
                                    }
                                }
                                catch(Exception ex)
                                {
                                    // A failure while writing one version is only logged, and the
                                    // loop continues with the next, newer version.
                                    LoggingService.LogError("SPIOServiceError", ex.Message +"+++++++49");
                                }
                            }
                            catch (Exception ex)
                            {
                                // Errors outside the inner block, such as building Definition or
                                // reading the version, are logged and audited through proxy before
                                // the loop continues.
                                LoggingService.LogError("SPIOServiceError", ex.Message +"+++++++50");
                                proxy.AddActionEntry("CopySites", Definition, currentWebUser, System.DateTime.UtcNow, ex.Message, "Error");
                                proxy.AddAuditObjectEntry(srcitem.DisplayName, srcitem.ParentList.Title, "ListItem", srcitem.Url);
                                proxy.AddAuditDetailsEntry(srcitem.DisplayName, "", "", System.DateTime.UtcNow, ex.Message, "Error");
                            }
                        }
                    }
                }
            }
        }
    }
}
