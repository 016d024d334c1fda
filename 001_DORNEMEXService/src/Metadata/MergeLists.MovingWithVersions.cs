/*
 * Copies a SharePoint item and its version history from a source list into a destination list,
 * using site, web and list ids and options held in class fields. MovingWithVersions rebuilds a
 * document's history by adding each stored file version, then the current file, to the same
 * destination URL. It stamps each write with the original author, times and approval state.
 * MovingItemsWithVersions finds destination items matching the source item by Title and a key
 * column, then, depending on versioningOption, recycles them, merges versions into them, or
 * replays the source versions onto a given item field by field. Both methods use the Definition
 * and FieldValue class fields as scratch state and log failures per version before moving on to
 * the next version.
 */
using System.Data;
using System.IO;
using System.Linq;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Utilities;
using DORNEMEX.Service.Logging;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.WebPartPages;
using Microsoft.SharePoint.Taxonomy;
using System.ServiceModel;
using System.Collections.Generic;
using System.Security.Principal;
using System;
using Microsoft.SharePoint.Administration;
using System.Collections;

namespace DORNEMEX.Service.Metadata
{
    public partial class MergeLists
    {
        /// <summary>
        /// Replays a source document's history into the destination list by adding one file per
        /// version at itemfullurl. Historical passes carry only the stored properties of each
        /// version. The final pass also copies lookup, user and custom-typed field values and
        /// system fields. Approval, times and editor are then restored so the copy matches the
        /// source history.
        /// </summary>
        private void MovingWithVersions(SPListItem srcitem, string itemfullurl)
        {
            using (SPSite thisSite = new SPSite(currentSiteId))
            {
                using (SPSite contentPickerSite = new SPSite(srcsiteId))
                {

                    // The source web is opened from the source site collection ids, while the
                    // destination web comes from the current site collection.
                    SPWeb contentPickerweb = contentPickerSite.OpenWeb(srcWebId);


                    SPWeb Web = thisSite.OpenWeb(destWebId);


                    SPFile srcfile = srcitem.File;
                    // Author and creation time are taken once from the current file and reused on
                    // every pass, so all copied versions share one creator and creation date.
                    SPUser Author = srcfile.Author;
                    DateTime Timecreated = srcfile.TimeCreated.ToLocalTime();
                    int versioncount = srcfile.Versions.Count;
                    // The loop runs versioncount + 1 times: indexes below versioncount read
                    // SPFile.Versions, and the extra last pass takes content and metadata from the
                    // file itself. For example, with two stored versions, c = 0 and 1 copy history
                    // and c = 2 copies the current file.
                    for (int c = 0; c <= versioncount; c++)
                    {
                        try
                        {
                            // Serialises a one-row MergeLists table holding the item's display
                            // name into the Definition field, which the catch block below sends
                            // with the error action entry; it is rebuilt on every pass before
                            // anything can fail.
                            StringWriter writer = new StringWriter();
                            DataTable dt3 = new DataTable("MergeLists");
                            dt3.Columns.Add("srcitem");
                            DataRow dr = dt3.NewRow();
                            dr["srcitem"] = srcitem.DisplayName;
                            dt3.Rows.Add(dr);
                            dt3.WriteXml(writer);
                            Definition = writer.ToString();

                            // Placeholder note only; both branches below replace it with the real
                            // check-in comment.
                            string checkinnote = "Modified on " + DateTime.UtcNow;


                            bool isMinorversion = false;
                            Hashtable hashtable;
                            Stream stream;
                            SPUser modifiedBy;
                            DateTime Timemodified;
                            if (c < versioncount)
                            {
                                // Historical pass: content, property hashtable, time and check-in
                                // comment all come from version c of the file.
                                SPFileVersion versions = srcitem.File.Versions[c];
                                hashtable = versions.Properties;
                                // The first stored version is attributed to the file's author
                                // instead of the version's CreatedBy.
                                modifiedBy = (c == 0 ? Author : versions.CreatedBy);

                                Timemodified = versions.Created.ToLocalTime();
                                checkinnote = versions.CheckInComment;
                                // The flag is set when the label ends in .0, so label 2.0 sets it
                                // and 1.3 does not; it later decides whether the added file goes
                                // through approval.
                                isMinorversion = versions.VersionLabel.EndsWith(".0");
                                stream = versions.OpenBinaryStream();
                            }
                            else
                            {
                                // Final pass: the current file supplies its own modifier, modified
                                // time, properties and content.
                                modifiedBy = srcfile.ModifiedBy;
                                Timemodified = srcfile.TimeLastModified.ToLocalTime();
                                hashtable = srcfile.Properties;
                                checkinnote = srcfile.CheckInComment;
                                // For the current file the flag follows MinorVersion being zero,
                                // e.g. version 3.0 sets it.
                                isMinorversion = srcfile.MinorVersion == 0;
                                stream = srcfile.OpenBinaryStream();
                            }
                            SPList destlist = Web.Lists[destlistId];
                            // Overwrite is true, so every pass writes to the same file at
                            // itemfullurl rather than creating a new one. Author and modifier are
                            // ensured as users of the destination web before being passed, since
                            // the source SPUser objects belong to another web.
                            SPFile newitem = destlist.RootFolder.Files.Add(itemfullurl, stream, hashtable, Web.EnsureUser(Author.LoginName), Web.EnsureUser(modifiedBy.LoginName), Timecreated, Timemodified, checkinnote, true);
                            destlist.Update();

                            // Field-by-field copying happens only on the final pass, so historical
                            // versions carry just the property hashtable given to Files.Add.
                            if (c == versioncount)
                            {
                                try
                                {
                                    foreach (SPField fld in srcitem.ParentList.Fields)
                                    {
                                        // Skips hidden, unique-enforced and read-only fields, ID,
                                        // attachments, WorkspaceLink, End Time, fAllDayEvent and
                                        // recurrence fields. A field is also skipped unless the
                                        // destination list has a field with the same title.
                                        if (fld.Hidden == false && fld.EnforceUniqueValues == false && fld.InternalName != "ID" && fld.InternalName.ToLower() != "attachments" && fld.ReadOnlyField == false
                                            && newitem.Item.ParentList.Fields.ContainsField(fld.Title) == true && fld.InternalName != "WorkspaceLink" && fld.Title != "End Time" && fld.InternalName != "fAllDayEvent"
                                            && fld.Type != SPFieldType.Recurrence)
                                        {
                                            // Only Lookup, User and Invalid field types are copied
                                            // here; values of other types reach the new file only
                                            // through the property hashtable.
                                            if ((fld.Type == SPFieldType.Lookup || fld.Type == SPFieldType.User || fld.Type == SPFieldType.Invalid))
                                            {
                                                String temp = String.Empty;
                                                // The value is read as display text and later
                                                // converted for the target; FieldValue keeps the
                                                // same text for the multi-term branch.
                                                temp = fld.GetFieldValueAsText(srcitem[fld.InternalName]);
                                                FieldValue = temp;
                                                // Empty text is skipped, so an empty source value
                                                // never clears whatever the destination item already
                                                // holds.
                                                if (temp != "")
                                                {
                                                    // Given the outer type filter, this branch handles
                                                    // Lookup fields and writes to the destination field
                                                    // found by title, whose internal name may differ
                                                    // from the source's.
                                                    if (fld.Type != SPFieldType.Invalid && fld.Type != SPFieldType.Computed && fld.Type != SPFieldType.User)
                                                        newitem.Item[newitem.Item.ParentList.Fields[fld.Title].InternalName] = ConvertValueToFieldType(fld, temp, newitem.Item);
                                                    else
                                                    {
                                                        // Business data fields write the related field and
                                                        // the field itself, then each secondary field.
                                                        // Secondary fields are addressed as "<title>:
                                                        // <name>", so a field titled Customer with secondary
                                                        // Region reads and writes "Customer: Region".
                                                        if (fld.TypeAsString == "BusinessData")
                                                        {
                                                            SPBusinessDataField businessdatafield = (SPBusinessDataField)fld;
                                                            newitem.Item[businessdatafield.RelatedField] = ConvertValueToFieldType(fld, temp, newitem.Item);
                                                            newitem.Item[fld.InternalName] = ConvertValueToFieldType(fld, temp, newitem.Item);

                                                            string[] securityFields = businessdatafield.GetSecondaryFieldsNames();
                                                            if (securityFields.Length > 0)
                                                            {
                                                                foreach (string field in securityFields)
                                                                {
                                                                    temp = fld.GetFieldValueAsText(srcitem[fld.Title + ": " + field]);
                                                                    newitem.Item[fld.Title + ": " + field] = ConvertValueToFieldType(fld, temp, newitem.Item);
                                                                }
                                                            }
                                                        }
                                                        if (fld.Type == SPFieldType.User)
                                                        {
                                                            // User values are converted in the context of the
                                                            // source item rather than the new one.
                                                            newitem.Item[fld.InternalName] = ConvertValueToFieldType(fld, temp, srcitem);
                                                        }
                                                        if (fld.InternalName == "ContentType")
                                                        {
                                                            newitem.Item["ContentTypeId"] = ConvertValueToFieldType(fld, temp, newitem.Item);
                                                        }
                                                        // The term is looked up by label in the term set
                                                        // bound to the destination field, through a taxonomy
                                                        // session on the current site. Only the first match
                                                        // is used; if none is found, indexing terms[0]
                                                        // throws. That exception ends the remaining field
                                                        // loop and skips SystemFieldsUpdate.
                                                        if (fld.TypeAsString == "TaxonomyFieldType")
                                                        {
                                                            Web.AllowUnsafeUpdates = true;
                                                            var taxonomyField = (TaxonomyField)newitem.Item.ParentList.Fields[fld.Title];
                                                            Microsoft.SharePoint.Taxonomy.TaxonomySession session = new Microsoft.SharePoint.Taxonomy.TaxonomySession(thisSite);
                                                            Microsoft.SharePoint.Taxonomy.TermStore termStore = session.TermStores[taxonomyField.SspId];
                                                            Microsoft.SharePoint.Taxonomy.TermSet termSet = termStore.GetTermSet(taxonomyField.TermSetId);
                                                            Microsoft.SharePoint.Taxonomy.TermCollection terms = termSet.GetTerms(temp, true);
                                                            taxonomyField.SetFieldValue(newitem.Item, terms[0]);
                                                        }
                                                        if (fld.TypeAsString == "TaxonomyFieldTypeMulti")
                                                        {
                                                            Web.AllowUnsafeUpdates = true;
                                                            var taxonomyField = (TaxonomyField)newitem.Item.ParentList.Fields[fld.Title];
                                                            Microsoft.SharePoint.Taxonomy.TaxonomySession session = new Microsoft.SharePoint.Taxonomy.TaxonomySession(thisSite);
                                                            Microsoft.SharePoint.Taxonomy.TermStore termStore = session.TermStores[taxonomyField.SspId];
                                                            Microsoft.SharePoint.Taxonomy.TermSet termSet = termStore.GetTermSet(taxonomyField.TermSetId);
                                                            List<Microsoft.SharePoint.Taxonomy.Term> lstTerms = new List<Microsoft.SharePoint.Taxonomy.Term>();
                                                            // Multi-value text is split on semicolons and each
                                                            // part is resolved separately, e.g. "Red;Blue"
                                                            // performs two label lookups. Any part with no
                                                            // matching term throws and stops the field loop.
                                                            string[] terms = FieldValue.Split(';');
                                                            foreach (string term in terms)
                                                            {
                                                                Microsoft.SharePoint.Taxonomy.TermCollection terms2 = termSet.GetTerms(term, true);
                                                                lstTerms.Add(terms2[0]);
                                                            }

                                                            taxonomyField.SetFieldValue(newitem.Item, lstTerms);
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    // System fields are copied only after every field above has
                                    // succeeded, because any earlier exception jumps to the catch.
                                    SystemFieldsUpdate(srcitem, newitem.Item);
                                }
                                catch (Exception exp)
                                {
                                    LoggingService.LogError("SPIOServiceError", exp.Message + "+++++++48");
                                }
                            }

                            // The approval path runs when the version flag is set and the
                            // destination list allows minor versions.
                            if (isMinorversion && destlist.EnableMinorVersions)
                            {
                                SPListItem newfileitem = newitem.Item;
                                // Historical passes first record the version's modifier without
                                // adding a new version.
                                if (c != versioncount)
                                {
                                    newfileitem["Editor"] = Web.EnsureUser(modifiedBy.LoginName);
                                    newfileitem.UpdateOverwriteVersion();
                                }
                                // If content approval is off, it is switched on for the whole
                                // destination list and stays on afterwards. The item is then
                                // approved with the current UTC time as its comment.
                                if (!destlist.EnableModeration)
                                {
                                    destlist.EnableModeration = true;
                                    destlist.Update();
                                    SPModerationInformation moderation = newfileitem.ModerationInformation;
                                    moderation.Comment = DateTime.UtcNow.ToString();
                                    moderation.Status = SPModerationStatusType.Approved;
                                    newfileitem.Update();
                                }
                                else
                                {
                                    SPModerationInformation moderation = newfileitem.ModerationInformation;
                                    moderation.Status = SPModerationStatusType.Approved;
                                    newfileitem.Update();
                                }
                                // Update during approval stamps the current user and time.
                                // Historical passes therefore restore the original created,
                                // modified and editor values with SystemUpdate, which writes
                                // without a new version.
                                if (c != versioncount)
                                {
                                    newfileitem["Created"] = srcfile.TimeCreated.ToLocalTime();
                                    newfileitem["Modified"] = Timemodified;
                                    newfileitem["Editor"] = Web.EnsureUser(modifiedBy.LoginName);
                                    newfileitem.SystemUpdate();
                                }
                                // The final pass restores only Modified; Created and Editor come
                                // from Files.Add and SystemFieldsUpdate.
                                if (c == versioncount)
                                {
                                    newfileitem["Modified"] = Timemodified;
                                    newfileitem.SystemUpdate();
                                }
                            }
                            else
                            {
                                // Without the approval path, historical passes restore created,
                                // modified and editor by overwriting the version just added; the
                                // final pass keeps the values set by Files.Add.
                                if (c != versioncount)
                                {
                                    SPListItem newfileitem = newitem.Item;
                                    newfileitem["Created"] = srcfile.TimeCreated.ToLocalTime();
                                    newfileitem["Modified"] = Timemodified;
                                    newfileitem["Editor"] = Web.EnsureUser(modifiedBy.LoginName);
                                    newfileitem.UpdateOverwriteVersion();
                                }
                            }
                        }
                        catch (Exception exp)
                        {
                            // A failing pass is logged and audited through the proxy, and the loop
                            // continues, so the destination history can lack that version while
                            // later versions are still copied.
                            LoggingService.LogError("SPIOServiceError", exp.Message + "+++++++47");
                            proxy.AddActionEntry("MergeList", Definition, currentWebUser, DateTime.UtcNow, exp.Message, "Error");
                            proxy.AddAuditObjectEntry(srcitem.DisplayName, srcitem.ParentList.Title, "ListItem", srcitem.Url);
                            proxy.AddAuditDetailsEntry(srcitem.DisplayName, "", "", DateTime.UtcNow, exp.Message, "Error");
                        }
                    }
                }
            }



        }






        /// <summary>
        /// Copies a list item's versions onto destitem after resolving any destination items that
        /// already match the source item. Matches are either recycled, merged through VersionAdder,
        /// or left alone, according to versioningOption.
        /// </summary>
        private void MovingItemsWithVersions(SPListItem srcitem, SPListItem destitem)
        {
            using (SPSite thisSite = new SPSite(currentSiteId))
            {
                using (SPSite contentPickerSite = new SPSite(srcsiteId))
                {
                    SPWeb contentPickerweb = contentPickerSite.OpenWeb(srcWebId);

                    SPWeb Web = thisSite.OpenWeb(destWebId);

                    SPList srclist = contentPickerweb.Lists[srcListId];
                    SPList destlist = Web.Lists[destlistId];

                    // Versioning and minor versions are only ever switched on in the destination
                    // to match the source, never switched off.
                    if (srclist.EnableVersioning == true)
                    {
                        destlist.EnableVersioning = true;
                        destlist.Update();
                    }
                    if (srclist.EnableMinorVersions == true)
                    {
                        destlist.EnableMinorVersions = true;
                        destlist.Update();
                    }
                    // Versions[0] of a list item is its current version, so the collection runs
                    // from newest to oldest.
                    SPListItemVersionCollection versions = srcitem.Versions;
                    int versioncount = versions.Count;
                    SPListItem currentitem = destitem;

                    // keyReferenceColumn selects the source field whose text value, together with
                    // Title, identifies matching destination items.
                    SPField keyReferenceFld = srclist.Fields[keyReferenceColumn];
                    string keyvalue = keyReferenceFld.GetFieldValueAsText(srcitem[keyReferenceFld.InternalName]);
                    SPQuery oQuery = new SPQuery();
                    // RecursiveAll also searches items inside folders; RowLimit caps the matches
                    // handled at 100.
                    oQuery.ViewAttributes = "Scope=\"RecursiveAll\"";
                    oQuery.RowLimit = 100;
                    // The two fragments join into one Where clause: the first opens And with a
                    // Title equality, and the second adds the key field equality and closes both
                    // elements. Values are XML-escaped, e.g. "A&B" becomes "A&amp;B". The key
                    // value is typed with the field's TypeAsString.
                    string queryDefinition = string.Format("<Where><And><Eq><FieldRef Name='{0}'/><Value Type='Text'>{1}</Value></Eq>", "Title", System.Security.SecurityElement.Escape(srcitem.Title));
                    string referencefieldqueryDefinition = string.Format("<Eq><FieldRef Name='{0}'/><Value Type='{1}'>{2}</Value></Eq></And></Where>", keyReferenceFld.InternalName, keyReferenceFld.TypeAsString, System.Security.SecurityElement.Escape(keyvalue));
                    oQuery.Query = queryDefinition + referencefieldqueryDefinition;
                    SPListItemCollection Items = destlist.GetItems(oQuery);


                    // Holds the IDs of matches to recycle under option 0. Deletion waits until
                    // enumeration of Items is finished.
                    List<int> emptyList = new List<int>();
                    if (Items.Count != 0)
                    {
                        foreach (SPListItem lstitem in Items)
                        {
                            if (versioningOption == 0)
                            {
                                emptyList.Add(lstitem.ID);
                            }
                            // Option 1 merges this item's versions into each existing match when
                            // both lists keep versions; otherwise currentitem simply stays
                            // destitem.
                            if (versioningOption == 1)
                            {
                                if (srclist.EnableVersioning == true && destlist.EnableVersioning == true)
                                {
                                    VersionAdder(srcitem, lstitem);
                                }
                                else
                                {
                                    currentitem = destitem;
                                }
                            }
                            if (versioningOption == 2)
                            {
                                currentitem = destitem;
                            }
                        }
                        // Each match is moved to the recycle bin one at a time by ID, with a list
                        // update after each.
                        if (versioningOption == 0)
                        {
                            foreach (int itemID in emptyList)
                            {
                                SPListItem deleteitem = destlist.GetItemById(itemID);
                                deleteitem.Recycle();
                                destlist.Update();
                            }
                        }
                    }
                    // Replay runs for options 0 and 2, or for any option when nothing matched.
                    // Under option 1 with matches, VersionAdder has already handled the history
                    // and destitem receives no replay.
                    if (versioningOption != 1 || Items.Count == 0)
                    {
                        // Counting down replays versions from oldest to newest, so each Update on
                        // the destination adds them in the original order.
                        for (int v = versioncount - 1; v >= 0; v--)
                        {
                            try
                            {
                                StringWriter writer = new StringWriter();
                                DataTable dt2 = new DataTable("MergeLists");
                                dt2.Columns.Add("srcitem");
                                DataRow dr = dt2.NewRow();
                                dr["srcitem"] = srcitem.DisplayName;
                                dt2.Rows.Add(dr);
                                dt2.WriteXml(writer);
                                Definition = writer.ToString();

                                SPListItemVersion version = versions[v];
                                // Index 0, the current version, is never written by this loop.
                                // With three versions, only v = 2 and then v = 1 are applied.
                                if (v > 0)
                                {
                                    try
                                    {

                                        // Created and Modified both take the version's creation
                                        // time, converted from UTC with the source web's time
                                        // zone. Author and Editor both take the version's creator,
                                        // ensured in the destination web.
                                        currentitem["Created"] = version.ListItem.Web.RegionalSettings.TimeZone.UTCToLocalTime(version.Created);
                                        currentitem["Modified"] = version.ListItem.Web.RegionalSettings.TimeZone.UTCToLocalTime(version.Created);
                                        currentitem["Author"] = Web.EnsureUser(version.CreatedBy.User.LoginName);
                                        currentitem["Editor"] = Web.EnsureUser(version.CreatedBy.User.LoginName);


                                        // Event lists copy schedule columns directly, including
                                        // End Time and fAllDayEvent, which the generic field loop
                                        // below excludes. Each version gets a fresh UID.
                                        if (srclist.BaseTemplate == SPListTemplateType.Events)

                                        {
                                            currentitem["Location"] = version["Location"];
                                            currentitem["Start Time"] = version["Start Time"];
                                            currentitem["End Time"] = version["End Time"];
                                            currentitem["Description"] = version["Description"];
                                            currentitem["Title"] = version["Title"];
                                            currentitem["fAllDayEvent"] = version["fAllDayEvent"];
                                            currentitem["UID"] = Guid.NewGuid();
                                            string thisrecurrence = version["Recurrence"].ToString();
                                            // Recurrence is compared as text, case-insensitively,
                                            // so "True" and "true" both count. int.Parse throws on
                                            // a non-numeric EventType, which skips Update for this
                                            // version via the catch further below.
                                            if (thisrecurrence.ToLower() == "true")
                                            {
                                                currentitem["EventType"] = int.Parse(version["EventType"].ToString());
                                                currentitem["TimeZone"] = version["TimeZone"].ToString();
                                                currentitem["Recurrence"] = 1;


                                                // Recurrence data is read through the source list's
                                                // field and the time zone definition through the
                                                // version's own field, both as display text.
                                                SPField loookupbackRecurData = srclist.Fields["RecurrenceData"];
                                                string applicationcolumnname = loookupbackRecurData.GetFieldValueAsText(version["RecurrenceData"]);

                                                currentitem["RecurrenceData"] = applicationcolumnname;
                                                SPField loookupbackRecurData1 = version.Fields["XMLTZone"];
                                                string applicationcolumnname1 = loookupbackRecurData1.GetFieldValueAsText(version["XMLTZone"]);

                                                currentitem["XMLTZone"] = applicationcolumnname1;
                                            }
                                        }

                                        try
                                        {
                                            // Unlike MovingWithVersions, this loop has no
                                            // field-type restriction, so every field passing the
                                            // filter is copied. Values are written under the
                                            // source field's internal name rather than one
                                            // resolved by title in the destination.
                                            foreach (SPField fld in srclist.Fields)
                                            {
                                                if (fld.Hidden == false && fld.EnforceUniqueValues == false && fld.InternalName != "ID" && fld.InternalName.ToLower() != "attachments" && fld.ReadOnlyField == false
                                                    && destlist.Fields.ContainsField(fld.Title) == true && fld.InternalName != "WorkspaceLink" && fld.Title != "End Time" && fld.InternalName != "fAllDayEvent"
                                                    && fld.Type != SPFieldType.Recurrence)
                                                {
                                                    String temp = string.Empty;
                                                    temp = fld.GetFieldValueAsText(version[fld.InternalName]);
                                                    FieldValue = temp;
                                                    // Empty text is skipped, leaving whatever the
                                                    // destination item held from earlier versions.
                                                    if (temp != "")
                                                    {
                                                        if (fld.Type != SPFieldType.Invalid && fld.Type != SPFieldType.Computed && fld.Type != SPFieldType.User)
                                                            currentitem[fld.InternalName] = ConvertValueToFieldType(fld, temp, currentitem);
                                                        else
                                                        {

                                                            if (fld.TypeAsString == "BusinessData")
                                                            {
                                                                SPBusinessDataField businessdatafield = (SPBusinessDataField)fld;
                                                                currentitem[businessdatafield.RelatedField] = ConvertValueToFieldType(fld, temp, currentitem);
                                                                currentitem[fld.InternalName] = ConvertValueToFieldType(fld, temp, currentitem);

                                                                string[] securityFields = businessdatafield.GetSecondaryFieldsNames();
                                                                if (securityFields.Length > 0)
                                                                {
                                                                    foreach (string field in securityFields)
                                                                    {
                                                                        temp = fld.GetFieldValueAsText(version[fld.Title + ": " + field]);
                                                                        currentitem[fld.Title + ": " + field] = ConvertValueToFieldType(fld, temp, currentitem);
                                                                    }
                                                                }
                                                            }

                                                            // Related items are copied only when source and
                                                            // destination are in the same site collection;
                                                            // destitem is the same object as currentitem here.
                                                            if (fld.TypeAsString == "RelatedItems")
                                                            {
                                                                if (srcsiteId == thisSite.ID)
                                                                {
                                                                    RelatedItemsField relatedField = (RelatedItemsField)fld;
                                                                    destitem[fld.InternalName] = relatedField.GetFieldValue(version[relatedField.Title].ToString());
                                                                }
                                                            }

                                                            if (fld.Type == SPFieldType.User)
                                                            {
                                                                // User values are converted in the context of the
                                                                // source version's list item.
                                                                currentitem[fld.InternalName] = ConvertValueToFieldType(fld, temp, version.ListItem);
                                                            }

                                                            if (fld.InternalName == "ContentType")
                                                            {
                                                                currentitem["ContentTypeId"] = ConvertValueToFieldType(fld, temp, currentitem);
                                                            }
                                                            // Term lookup uses the destination list's field and
                                                            // a session on the current site; the first matching
                                                            // term is used and a miss throws.
                                                            if (fld.TypeAsString == "TaxonomyFieldType")
                                                            {
                                                                Web.AllowUnsafeUpdates = true;
                                                                var taxonomyField = (TaxonomyField)destlist.Fields[fld.Title];
                                                                Microsoft.SharePoint.Taxonomy.TaxonomySession session = new Microsoft.SharePoint.Taxonomy.TaxonomySession(thisSite);
                                                                Microsoft.SharePoint.Taxonomy.TermStore termStore = session.TermStores[taxonomyField.SspId];
                                                                Microsoft.SharePoint.Taxonomy.TermSet termSet = termStore.GetTermSet(taxonomyField.TermSetId);
                                                                Microsoft.SharePoint.Taxonomy.TermCollection terms = termSet.GetTerms(temp, true);
                                                                taxonomyField.SetFieldValue(currentitem, terms[0]);
                                                            }
                                                            if (fld.TypeAsString == "TaxonomyFieldTypeMulti")
                                                            {
                                                                Web.AllowUnsafeUpdates = true;
                                                                var taxonomyField = (TaxonomyField)destlist.Fields[fld.Title];
                                                                Microsoft.SharePoint.Taxonomy.TaxonomySession session = new Microsoft.SharePoint.Taxonomy.TaxonomySession(thisSite);
                                                                Microsoft.SharePoint.Taxonomy.TermStore termStore = session.TermStores[taxonomyField.SspId];
                                                                Microsoft.SharePoint.Taxonomy.TermSet termSet = termStore.GetTermSet(taxonomyField.TermSetId);
                                                                List<Microsoft.SharePoint.Taxonomy.Term> lstTerms = new List<Microsoft.SharePoint.Taxonomy.Term>();
                                                                string[] terms = FieldValue.Split(';');
                                                                foreach (string term in terms)
                                                                {
                                                                    Microsoft.SharePoint.Taxonomy.TermCollection terms2 = termSet.GetTerms(term, true);
                                                                    lstTerms.Add(terms2[0]);
                                                                }

                                                                taxonomyField.SetFieldValue(currentitem, lstTerms);
                                                            }


                                                        }


                                                    }
                                                }
                                            }
                                        }
                                        catch (Exception exp)
                                        {
                                            LoggingService.LogError("SPIOServiceError", exp.Message + "+++++++48");

                                        }

                                        // Update saves the replayed values as a new destination
                                        // version when versioning is enabled.
                                        currentitem.Update();
                                        // The approval status is copied only when both lists use
                                        // content approval. SystemUpdate(false) stores it without
                                        // adding another version.
                                        if (srclist.EnableModeration == true)
                                        {
                                            if (destlist.EnableModeration == true)
                                            {
                                                currentitem["_ModerationStatus"] = version["_ModerationStatus"];
                                                currentitem.SystemUpdate(false);
                                            }
                                        }
                                    }
                                    catch (Exception exp)
                                    {
                                        LoggingService.LogError("SPIOServiceError", exp.Message + "+++++++49");

                                    }
                                }
                            }


                            catch (Exception exp)
                            {
                                LoggingService.LogError("SPIOServiceError", exp.Message + "+++++++50");
                                proxy.AddActionEntry("MergeList", Definition, currentWebUser, DateTime.UtcNow, exp.Message, "Error");
                                proxy.AddAuditObjectEntry(srcitem.DisplayName, srcitem.ParentList.Title, "ListItem", srcitem.Url);
                                proxy.AddAuditDetailsEntry(srcitem.DisplayName, "", "", DateTime.UtcNow, exp.Message, "Error");
                            }
                        }
                    }

                }
            }

        }
    }
}
