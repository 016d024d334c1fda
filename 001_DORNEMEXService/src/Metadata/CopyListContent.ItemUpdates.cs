/*
 * Copies SharePoint list item data from a source list into a destination list, with each of the
 * three methods covering a different stage. Every method opens both site collections, webs and
 * lists from IDs held in instance state, then filters the source list's fields and writes each
 * non-empty value through ConvertValueToFieldType or a type-specific path. VersionAdder replays
 * every historical version of a source item onto one destination item. CurrentVersionAdder calls
 * MovingItemsWithVersions, then copies current values, attachments, permissions and system fields
 * onto destination items with the same Title. FieldsUpdate writes current values into a given item
 * and overwrites its current version; failures are logged and audited rather than thrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Taxonomy;
using Microsoft.SharePoint.WebControls;
using DORNEMEX.Service.Logging;
namespace DORNEMEX.Service.Metadata
{
    /// <summary>
    /// This class is used to copy the list contents from the source
    /// site to the destination site. This class takes the following
    /// input properties and copies the data
    /// </summary>
    public partial class CopyListContent
    {
        #region PublicMethods

        /// <summary>
        /// This method adds the Previous versions of the list item to the
        /// destination site.
        /// </summary>
        /// <param name="srcitem">This contains the source version 
        /// list item.</param>
        /// <param name="versionItem">This contains the current version 
        /// destination list item.</param>
        public void VersionAdder(SPListItem srcitem, SPListItem versionItem)
        {
            // Both SPSite objects are built from Guid IDs stored on the instance and are disposed
            // when their using blocks end, so nothing opened from them may be used after this
            // method returns.
            using (SPSite currentsite = new SPSite(currentSiteId))
            {
                using (SPSite src = new SPSite(srcsiteId))
                {
                    // The source web and list are opened only so the source list's field
                    // definitions, template and moderation setting can be read; the version data
                    // itself comes from srcitem.
                    SPWeb srcweb = src.OpenWeb(srcWebId);
                    SPWeb currentweb = currentsite.OpenWeb(destWebId);
                    SPList srcList = srcweb.Lists[srcListId];
                    SPList destList = currentweb.Lists[destlistId];
                    // The version collection is read once, and its count fixes how many passes the
                    // loop below makes.
                    SPListItemVersionCollection srchistoryVersions = srcitem.Versions;
                    int histcount = srchistoryVersions.Count;
                    // The same destination item object is reused for every version, so a value
                    // written for an older version stays on it unless a later version overwrites
                    // it.
                    SPListItem item = versionItem;
                    // SharePoint indexes versions newest first, so counting down replays them
                    // oldest to newest. With three versions the loop visits indexes 2, 1 and then
                    // 0, which leaves the current version as the last one committed.
                    for (int i = histcount - 1; i >= 0; i--)
                    {
                        
                        try
                        {
                            // Each pass has its own try block, so a version that throws is logged
                            // and audited and the loop moves on to the next version.
                            SPListItemVersion historyItem = srchistoryVersions[i];
                            // Created and Modified both take this version's Created time,
                            // converted from UTC into the source web's regional time zone.
                            item["Created"] = historyItem.ListItem.Web.RegionalSettings.TimeZone.UTCToLocalTime(historyItem.Created);
                            item["Modified"] = historyItem.ListItem.Web.RegionalSettings.TimeZone.UTCToLocalTime(historyItem.Created);
                            // Author and Editor both come from the version's CreatedBy login.
                            // EnsureUser resolves that login on the destination web, and the call
                            // throws if the user cannot be resolved there.
                            item["Author"] = currentweb.EnsureUser(historyItem.CreatedBy.User.LoginName);
                            item["Editor"] = currentweb.EnsureUser(historyItem.CreatedBy.User.LoginName);
                            // Event lists get their calendar columns copied directly from the
                            // version before the general field loop runs, because End Time and
                            // fAllDayEvent are excluded from that loop.
                            if (srcList.BaseTemplate == SPListTemplateType.Events)
                            {
                                item["Location"] = historyItem["Location"];
                                item["Start Time"] = historyItem["Start Time"];
                                item["End Time"] = historyItem["End Time"];
                                item["Description"] = historyItem["Description"];
                                item["Title"] = historyItem["Title"];
                                item["fAllDayEvent"] = historyItem["fAllDayEvent"];
                                // A new UID Guid is generated on every pass, so each replayed
                                // version gets a different UID.
                                item["UID"] = Guid.NewGuid();
                                // A null Recurrence value makes ToString throw, and the
                                // per-version catch below then logs and audits this version
                                // without committing it.
                                string isRecurence = historyItem["Recurrence"].ToString();
                                // The comparison is done after ToLower, so both "True" and "true"
                                // select the recurring branch.
                                if (isRecurence.ToLower() == "true")
                                {

                                    // EventType is parsed from its text form, so a non-numeric
                                    // value throws a FormatException here.
                                    item["EventType"] = int.Parse(historyItem["EventType"].ToString());
                                    item["TimeZone"] = historyItem["TimeZone"].ToString();
                                    item["Recurrence"] = 1;
                                    // RecurrenceData and XMLTZone are copied as text rendered by
                                    // the source list's own field definitions rather than as raw
                                    // values.
                                    SPField f1 = srcList.Fields["RecurrenceData"];
                                    string a = f1.GetFieldValueAsText(historyItem["RecurrenceData"]);
                                    SPField f = srcList.Fields["XMLTZone"];
                                    item["RecurrenceData"] = a;
                                    string a1 = f.GetFieldValueAsText(historyItem["XMLTZone"]);
                                    item["XMLTZone"] = a1;
                                }
                            }
                            // This try wraps the whole field loop, not each field. When one field
                            // throws, every field after it is skipped for this version, but
                            // item.Update below still runs.
                            try
                            {
                                foreach (SPField field in srcList.Fields)
                                {
                                    // A field is copied only if it is visible, not
                                    // unique-enforced, not ID or attachments (compared
                                    // case-insensitively), not read-only, not WorkspaceLink,
                                    // fAllDayEvent or Computed, not titled End Time, and present
                                    // in the destination list by internal name.
                                    if (((!field.Hidden) && (!field.EnforceUniqueValues))
                                        && (field.InternalName != "ID") && (field.InternalName.ToLower() != "attachments")
                                        && (!field.ReadOnlyField) && (destList.Fields.ContainsField(field.InternalName))
                                        && (field.InternalName != "WorkspaceLink") && (field.Title != "End Time")
                                        && (field.InternalName != "fAllDayEvent") && (field.Type != SPFieldType.Computed))
                                    {
                                        string vaule = string.Empty;
                                        // The source value is rendered as display text first, and
                                        // every later branch starts from that text rather than
                                        // from the raw field value.
                                        vaule = field.GetFieldValueAsText(historyItem[field.InternalName]);
                                        // FieldValue is instance state; the multi-value taxonomy
                                        // branch below splits this stored text instead of the
                                        // local variable.
                                        FieldValue = vaule;
                                        // Empty text means the field is not written at all, so the
                                        // destination keeps whatever value an earlier version left
                                        // there.
                                        if (vaule != "")
                                        {
                                            // Every type except Boolean, Note and User goes
                                            // through ConvertValueToFieldType with the destination
                                            // item as context. The other three types fall into the
                                            // else branch, where type-specific checks follow.
                                            if ((field.Type != SPFieldType.Boolean) && (field.Type != SPFieldType.Note) && (field.Type != SPFieldType.User))
                                            {

                                                item[field.InternalName] = ConvertValueToFieldType(field, vaule, item);

                                            }
                                            else
                                            {
                                                if (field.TypeAsString == "BusinessData")
                                                {
                                                    // For a business data field the converted value is
                                                    // written to both its related field and the field
                                                    // itself. Secondary columns are then addressed as
                                                    // "<Title>: <secondary name>", so a field titled
                                                    // Customer with secondary Name reads and writes
                                                    // "Customer: Name".
                                                    SPBusinessDataField busField = (SPBusinessDataField)field;
                                                    item[busField.RelatedField] = ConvertValueToFieldType(field, vaule, item);
                                                    item[field.InternalName] = ConvertValueToFieldType(field, vaule, item);

                                                    string[] secNames = busField.GetSecondaryFieldsNames();
                                                    if (secNames.Length > 0)
                                                    {
                                                        foreach (string secName in secNames)
                                                        {
                                                            vaule = field.GetFieldValueAsText(historyItem[field.Title + ": " + secName]);
                                                            item[field.Title + ": " + secName] = ConvertValueToFieldType(field, vaule, item);
                                                        }
                                                    }
                                                }
                                                // Boolean and Note values bypass text conversion and
                                                // copy the version's raw value directly.
                                                if ((field.Type == SPFieldType.Boolean) || (field.Type == SPFieldType.Note))
                                                {
                                                    item[field.InternalName] = historyItem[field.InternalName];
                                                }
                                                if ((field.Type == SPFieldType.User))
                                                {
                                                    // For User fields the source list item is passed as
                                                    // the conversion context, unlike the other branches,
                                                    // which pass the destination item.
                                                    item[field.InternalName] = ConvertValueToFieldType(field, vaule,
                                                                                                  historyItem.ListItem);
                                                }
                                                if (field.InternalName == "ContentType")
                                                {
                                                    // A ContentType value is converted and written to
                                                    // ContentTypeId rather than to the field's own name.
                                                    item["ContentTypeId"] = ConvertValueToFieldType(field, vaule,
                                                                                                  item);
                                                }
                                                if (field.TypeAsString == "TaxonomyFieldType")
                                                {
                                                    // AllowUnsafeUpdates is switched on for the
                                                    // destination web before the term is written, and
                                                    // this method never switches it back.
                                                    currentweb.AllowUnsafeUpdates = true;
                                                    // The taxonomy field is looked up in the destination
                                                    // list by title. Its SspId and TermSetId select the
                                                    // term store and term set on the destination site.
                                                    TaxonomyField categories = (TaxonomyField)destList.Fields[field.Title];
                                                    TaxonomySession session = new TaxonomySession(currentsite);
                                                    TermStore termStore = session.TermStores[categories.SspId];
                                                    TermSet validSet = termStore.GetTermSet(categories.TermSetId);
                                                    // GetTerms with true drops unavailable terms, and
                                                    // only the first matching label is used. An empty
                                                    // match makes terms[0] throw, which ends the field
                                                    // loop for this version.
                                                    TermCollection terms = validSet.GetTerms(vaule, true);
                                                    categories.SetFieldValue(item, terms[0]);
                                                }

                                                if (field.TypeAsString == "TaxonomyFieldTypeMulti")
                                                {
                                                    currentweb.AllowUnsafeUpdates = true;
                                                    TaxonomyField categories = (TaxonomyField)destList.Fields[field.Title];
                                                    TaxonomySession session = new TaxonomySession(currentsite);
                                                    TermStore termStore = session.TermStores[categories.SspId];
                                                    TermSet validSet = termStore.GetTermSet(categories.TermSetId);
                                                    List<Term> taxonomyValues = new List<Term>();
                                                    // Multi-value text is split on semicolons. For
                                                    // example, "Red;Blue" yields two lookups, and each
                                                    // adds its first matching term, so one unmatched
                                                    // label fails the whole field.
                                                    string[] strArrayValues = FieldValue.Split(';');
                                                    foreach (string s in strArrayValues)
                                                    {
                                                        TermCollection tcollection = validSet.GetTerms(s, true);
                                                        taxonomyValues.Add(tcollection[0]);
                                                    }
                                                    categories.SetFieldValue(item, taxonomyValues);
                                                }
                                            }

                                        }
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // Each catch in this method appends its own numeric suffix, which
                                // keeps its log entries apart from the other blocks'.
                                LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++51");
                            }
                            // Update commits this version's values, and on a versioned destination
                            // list each pass therefore adds one destination version.
                            item.Update();
                            // Moderation is handled after the content update. If needed,
                            // moderation is turned on for the whole destination list so that
                            // _ModerationStatus can be carried over.
                            if (srcList.EnableModeration)
                            {
                                if (!destList.EnableModeration)
                                {
                                    destList.EnableModeration = true;
                                    destList.Update();
                                }
                                item["_ModerationStatus"] = historyItem["_ModerationStatus"];
                                // SystemUpdate(false) writes the approval status without creating
                                // another version or changing Modified and Editor.
                                item.SystemUpdate(false);
                            }
                        }
                        catch (System.Exception e)
                        {
                            // A failed version is logged and also recorded through the proxy as a
                            // CopySites error action, an audit object for the destination item and
                            // list, and an audit detail carrying the exception message.
                            LoggingService.LogError("SPIOServiceError", e.Message + "+++++++52");
                            proxy.AddActionEntry("CopySites",
                                           "", currentWebUser, DateTime.UtcNow, e.Message,
                                           "Error");
                            proxy.AddAuditObjectEntry(versionItem.DisplayName, destList.Title, "ListItem",
                                                       versionItem.Url);
                            proxy.AddAuditDetailsEntry(versionItem.DisplayName, "", "", DateTime.UtcNow, e.Message,
                                                  "Error");
                        }
                    }

                }
            }
        }
        /// <summary>
        /// This method adds the current version of the list item to the
        /// destination site.
        /// </summary>
        /// <param name="srcitem">This contains the source version 
        /// list item.</param>
        /// <param name="existingitem">This contains the current version 
        /// destination list item.</param>
        public void CurrentVersionAdder(SPListItem srcitem, SPListItem existingitem)
        {
            // The same site, web and list setup as VersionAdder is repeated here, and both sites
            // are disposed at the end of the method.
            using (SPSite currentsite = new SPSite(currentSiteId))
            {
                using (SPSite src = new SPSite(srcsiteId))
                {
                    SPWeb srcweb = src.OpenWeb(srcWebId);
                    SPWeb currentweb = currentsite.OpenWeb(destWebId);
                    SPList srcList = srcweb.Lists[srcListId];
                    SPList destList = currentweb.Lists[destlistId];
                    // MovingItemsWithVersions runs before the Title query and outside this
                    // method's try block, so an exception from it propagates to the caller.
                    MovingItemsWithVersions(srcitem, existingitem);
                    try
                    {
                        // The query returns destination items whose Title equals the source Title.
                        // RecursiveAll includes items inside folders, and RowLimit caps the result
                        // at 100 items.
                        SPQuery q = new SPQuery();
                        q.ViewAttributes = "Scope=\"RecursiveAll\"";
                        q.RowLimit = 100;
                        // SecurityElement.Escape makes the title valid inside the CAML XML; for
                        // example, "A&B" becomes "A&amp;B".
                        string query = String.Format("<Where><Eq><FieldRef Name='{0}'/><Value Type='Text'>{1}</Value></Eq></Where>", "Title", System.Security.SecurityElement.Escape(srcitem.Title));
                        q.Query = query;
                        SPListItemCollection items = destList.GetItems(q);
                        // Every destination item with a matching title receives the full copy, not
                        // just the existingitem argument.
                        foreach (SPListItem item in items)
                        {
                            // This uses the same event-list handling as VersionAdder, but reads
                            // from the source item's current values.
                            if (srcList.BaseTemplate == SPListTemplateType.Events)
                            {
                                item["Location"] = srcitem["Location"];
                                item["Start Time"] = srcitem["Start Time"];
                                item["End Time"] = srcitem["End Time"];
                                item["Description"] = srcitem["Description"];
                                item["Title"] = srcitem["Title"];
                                item["fAllDayEvent"] = srcitem["fAllDayEvent"];
                                item["UID"] = Guid.NewGuid();
                                string isRecurence = srcitem["Recurrence"].ToString();
                                if (isRecurence.ToLower() == "true")
                                {

                                    item["EventType"] = int.Parse(srcitem["EventType"].ToString());
                                    item["TimeZone"] = srcitem["TimeZone"].ToString();
                                    item["Recurrence"] = 1;
                                    SPField f1 = srcList.Fields["RecurrenceData"];
                                    string a = f1.GetFieldValueAsText(srcitem["RecurrenceData"]);
                                    SPField f = srcList.Fields["XMLTZone"];
                                    item["RecurrenceData"] = a;
                                    string a1 = f.GetFieldValueAsText(srcitem["XMLTZone"]);
                                    item["XMLTZone"] = a1;
                                }
                            }
                            // Here the try sits inside the loop, so a failing field is logged and
                            // skipped while the remaining fields are still copied.
                            foreach (SPField field in srcList.Fields)
                            {
                                try
                                {
                                    // The value and FieldDisplayName are set before the filter, so
                                    // FieldDisplayName ends up holding the title of the last field
                                    // visited, whether or not that field was copied.
                                    string vaule = field.GetFieldValueAsText(srcitem[field.InternalName]);
                                    FieldDisplayName = field.Title;
                                    // This is the same field filter as VersionAdder, and empty
                                    // text is skipped in the same way.
                                    if (((!field.Hidden) && (!field.EnforceUniqueValues))
                                        && (field.InternalName != "ID") && (field.InternalName.ToLower() != "attachments")
                                        && (!field.ReadOnlyField) && (destList.Fields.ContainsField(field.InternalName))
                                        && (field.InternalName != "WorkspaceLink") && (field.Title != "End Time")
                                        && (field.InternalName != "fAllDayEvent") && (field.Type != SPFieldType.Computed))
                                    {
                                        FieldValue = vaule;
                                        if (vaule != "")
                                        {
                                            if ((field.Type != SPFieldType.Boolean) && (field.Type != SPFieldType.Note) && (field.Type != SPFieldType.User))
                                            {

                                                // Values are converted with the destination item as
                                                // context. The Boolean, Note and User paths below
                                                // follow the same rules as in VersionAdder.
                                                item[field.InternalName] = ConvertValueToFieldType(field, vaule, item);

                                            }
                                            else
                                            {
                                                if (field.TypeAsString == "BusinessData")
                                                {
                                                    SPBusinessDataField busField = (SPBusinessDataField)field;
                                                    item[busField.RelatedField] = ConvertValueToFieldType(field, vaule, item);
                                                    item[field.InternalName] = ConvertValueToFieldType(field, vaule, item);

                                                    string[] secNames = busField.GetSecondaryFieldsNames();
                                                    if (secNames.Length>0)
                                                    {
                                                        foreach (string secName in secNames)
                                                        {
                                                            vaule = field.GetFieldValueAsText(srcitem[field.Title + ": " + secName]);
                                                            item[field.Title + ": " + secName] = ConvertValueToFieldType(field, vaule, item);
                                                        }
                                                    }
                                                }
                                                if ((field.Type == SPFieldType.Boolean) || (field.Type == SPFieldType.Note))
                                                {
                                                    item[field.InternalName] = srcitem[field.InternalName];
                                                }
                                                if ((field.Type == SPFieldType.User))
                                                {
                                                    // For User fields the source item is passed as the
                                                    // conversion context.
                                                    item[field.InternalName] = ConvertValueToFieldType(field, vaule,
                                                                                                  srcitem);
                                                }
                                                if (field.InternalName == "ContentType")
                                                {
                                                    item["ContentTypeId"] = ConvertValueToFieldType(field, vaule,
                                                                                                  item);
                                                }
                                                // Taxonomy values are resolved against the
                                                // destination field's term set, and only the first
                                                // term matching each label is used.
                                                if (field.TypeAsString == "TaxonomyFieldType")
                                                {
                                                    currentweb.AllowUnsafeUpdates = true;
                                                    TaxonomyField categories = (TaxonomyField)destList.Fields[field.Title];
                                                    TaxonomySession session = new TaxonomySession(currentsite);
                                                    TermStore termStore = session.TermStores[categories.SspId];
                                                    TermSet validSet = termStore.GetTermSet(categories.TermSetId);
                                                    TermCollection terms = validSet.GetTerms(vaule, true);
                                                    categories.SetFieldValue(item, terms[0]);
                                                }

                                                if (field.TypeAsString == "TaxonomyFieldTypeMulti")
                                                {
                                                    currentweb.AllowUnsafeUpdates = true;
                                                    TaxonomyField categories = (TaxonomyField)destList.Fields[field.Title];
                                                    TaxonomySession session = new TaxonomySession(currentsite);
                                                    TermStore termStore = session.TermStores[categories.SspId];
                                                    TermSet validSet = termStore.GetTermSet(categories.TermSetId);
                                                    List<Term> taxonomyValues = new List<Term>();
                                                    // Splits the stored FieldValue on semicolons, so
                                                    // each label is resolved and added separately.
                                                    string[] strArrayValues = FieldValue.Split(';');
                                                    foreach (string s in strArrayValues)
                                                    {
                                                        TermCollection tcollection = validSet.GetTerms(s, true);
                                                        taxonomyValues.Add(tcollection[0]);
                                                    }
                                                    categories.SetFieldValue(item, taxonomyValues);
                                                }
                                            }

                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++54");
                                }
                            }
                            // The Title query is run a second time, and this loop uses it only to
                            // find the row whose ID equals the item being processed.
                            SPQuery q1 = new SPQuery();
                            q1.ViewAttributes = "Scope=\"RecursiveAll\"";
                            q1.RowLimit = 100;
                            string query1 = String.Format("<Where><Eq><FieldRef Name='{0}'/><Value Type='Text'>{1}</Value></Eq></Where>", "Title", System.Security.SecurityElement.Escape(srcitem.Title));
                            q1.Query = query1;
                            SPListItemCollection newitems = destList.GetItems(q1);
                            foreach (SPListItem newItem in newitems)
                            {
                                if (newItem.ID != item.ID)
                                {
                                    continue;
                                }
                                
                                
                                try
                                {
                                    // Attachments are added to the outer item only from the row
                                    // that matches it, so each source attachment is added once to
                                    // every same-titled item.
                                    if (srcitem.Attachments.Count > 0)
                                    {
                                        foreach (string attchmentName in srcitem.Attachments)
                                        {
                                            // The source attachment is read from the source web. A
                                            // same-named file is then checked for in the
                                            // destination web under existingitem's attachment
                                            // folder, not the current item's.
                                            SPFile attachedfile = srcitem.ParentList.ParentWeb.GetFile(srcitem.Attachments.UrlPrefix + attchmentName);
                                            SPFile attachedfileExisting = item.ParentList.ParentWeb.GetFile(existingitem.Attachments.UrlPrefix + attchmentName);
                                            byte[] bytes = attachedfile.OpenBinary();
                                            string attachmentFileName = attchmentName;
                                            if (attachedfileExisting.Exists)
                                            {
                                                // On a name clash the current tick count is
                                                // prefixed, so with ticks 123 the name "report.pdf"
                                                // becomes "123_report.pdf".
                                                attachmentFileName = DateTime.Now.Ticks.ToString() + "_" + attchmentName;
                                            }
                                            item.Attachments.Add(attachmentFileName,
                                                                   bytes);
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // An attachment failure is logged here and does not stop the
                                    // item's own commit below.
                                    LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++55");
                                }
                            }


                            // SystemUpdate(false) commits the copied fields and attachments
                            // without adding a version or changing Modified and Editor.
                            item.SystemUpdate(false);
                            try
                            {
                                // Role assignments are copied only when the source item has broken
                                // permission inheritance. They have their own try, so a failure
                                // there still lets the system fields update run.
                                if (srcitem.HasUniqueRoleAssignments)
                                {
                                    itemroleAssignments(srcitem, item, srcweb, currentweb);
                                }
                            }
                            catch (Exception e1)
                            {
                                LoggingService.LogError("SPIOServiceError", e1.Message);
                            }
                            // SystemFieldsUpdate runs after the commit above, once for each
                            // matched destination item.
                            SystemFieldsUpdate(srcitem, item);    
                        }
                    }
                    catch (System.Exception e)
                    {
                        // This catch covers the query and every matched item, so one uncaught
                        // failure stops the rest of the matched items from being processed. The
                        // audit entries record the source item.
                        LoggingService.LogError("SPIOServiceError", e.Message + "+++++++56");
                        proxy.AddActionEntry("CopySites",
                                             "", currentWebUser, DateTime.UtcNow, e.Message,
                                             "Error");
                        proxy.AddAuditObjectEntry(srcitem.DisplayName, destList.Title, "ListItem",
                                                  srcitem.Url);
                        proxy.AddAuditDetailsEntry(srcitem.DisplayName, "", "", DateTime.UtcNow, e.Message,
                                              "Error");
                    }
                }
            }
        }


        /// <summary>
        /// This method updates the current version of the list item to the
        /// destination site.
        /// </summary>
        /// <param name="srcItem">This contains the source version 
        /// list item.</param>
        /// <param name="updateItem">This contains the current version 
        /// destination list item.</param>
        public void FieldsUpdate(SPListItem srcItem, SPListItem updateItem)
        {
            // The same site, web and list setup is used here. This method writes only into the
            // updateItem it is given and does not query the destination list.
            using (SPSite currentsite = new SPSite(currentSiteId))
            {
                using (SPSite src = new SPSite(srcsiteId))
                {
                    SPWeb srcweb = src.OpenWeb(srcWebId);
                    SPWeb currentweb = currentsite.OpenWeb(destWebId);
                    SPList srcList = srcweb.Lists[srcListId];
                    SPList destList = currentweb.Lists[destlistId];
                    // This filter leaves out the WorkspaceLink, End Time, fAllDayEvent and
                    // Computed exclusions that the other two methods apply.
                    foreach (SPField field in srcList.Fields)
                    {
                        if (((!field.Hidden) && (!field.EnforceUniqueValues))
                            && (field.InternalName != "ID") && (field.InternalName.ToLower() != "attachments")
                            && (!field.ReadOnlyField) && (destList.Fields.ContainsField(field.InternalName)))
                        {
                            try
                            {
                                FieldDisplayName = field.Title;
                                // A failure while reading or rendering the value is caught by the
                                // outer catch with its own suffix, and the loop continues with the
                                // next field.
                                string vaule = field.GetFieldValueAsText(srcItem[field.InternalName]);
                                // This repeats the enclosing condition, so it is always true here.
                                if (((!field.Hidden) && (!field.EnforceUniqueValues))
                                    && (field.InternalName != "ID") && (field.InternalName.ToLower() != "attachments")
                                    && (!field.ReadOnlyField) && (destList.Fields.ContainsField(field.InternalName)))
                                {
                                    // FieldValue keeps this field's text for the multi-value
                                    // taxonomy split below, and empty text leaves the destination
                                    // value unchanged.
                                    FieldValue = vaule;
                                    if (vaule != "")
                                    {
                                        // The inner try separates conversion and write failures
                                        // from value-read failures, so the two kinds produce
                                        // distinct log entries.
                                        try
                                        {
                                            if ((field.Type != SPFieldType.Boolean) && (field.Type != SPFieldType.Note) && (field.Type != SPFieldType.User))
                                            {

                                                updateItem[field.InternalName] = ConvertValueToFieldType(field, vaule,
                                                                                              updateItem);

                                            }
                                            else
                                            {
                                                if (field.TypeAsString == "BusinessData")
                                                {
                                                    SPBusinessDataField busField = (SPBusinessDataField)field;
                                                    updateItem[busField.RelatedField] = ConvertValueToFieldType(field, vaule, updateItem);
                                                    updateItem[field.InternalName] = ConvertValueToFieldType(field, vaule, updateItem);

                                                    string[] secNames = busField.GetSecondaryFieldsNames();
                                                    if (secNames.Length > 0)
                                                    {
                                                        foreach (string secName in secNames)
                                                        {
                                                            vaule = field.GetFieldValueAsText(srcItem[field.Title + ": " + secName]);
                                                            updateItem[field.Title + ": " + secName] = ConvertValueToFieldType(field, vaule, updateItem);
                                                        }
                                                    }
                                                }
                                                if ((field.Type == SPFieldType.Boolean) || (field.Type == SPFieldType.Note))
                                                {
                                                    updateItem[field.InternalName] = srcItem[field.InternalName];
                                                }
                                                if ((field.Type == SPFieldType.User))
                                                {
                                                    // For User fields updateItem itself is the
                                                    // conversion context, unlike the two adder methods,
                                                    // which pass a source item.
                                                    updateItem[field.InternalName] = ConvertValueToFieldType(field,
                                                                                                  vaule, updateItem);
                                                }
                                                if (field.InternalName == "ContentType")
                                                {
                                                    updateItem["ContentTypeId"] =
                                                        ConvertValueToFieldType(field, vaule, updateItem);
                                                }
                                                if (field.TypeAsString == "TaxonomyFieldType")
                                                {
                                                    // AllowUnsafeUpdates is set on the destination web
                                                    // and is left on after this method returns.
                                                    currentweb.AllowUnsafeUpdates = true;
                                                    TaxonomyField categories = (TaxonomyField)destList.Fields[field.Title];
                                                    TaxonomySession session = new TaxonomySession(currentsite);
                                                    TermStore termStore = session.TermStores[categories.SspId];
                                                    TermSet validSet = termStore.GetTermSet(categories.TermSetId);
                                                    TermCollection terms = validSet.GetTerms(vaule, true);
                                                    categories.SetFieldValue(updateItem, terms[0]);
                                                }

                                                if (field.TypeAsString == "TaxonomyFieldTypeMulti")
                                                {
                                                    currentweb.AllowUnsafeUpdates = true;
                                                    TaxonomyField categories = (TaxonomyField)destList.Fields[field.Title];
                                                    TaxonomySession session = new TaxonomySession(currentsite);
                                                    TermStore termStore = session.TermStores[categories.SspId];
                                                    TermSet validSet = termStore.GetTermSet(categories.TermSetId);
                                                    List<Term> taxonomyValues = new List<Term>();
                                                    // Each semicolon-separated label must match a term,
                                                    // because an empty match makes tcollection[0] throw.
                                                    // That failure is caught by the inner catch, which
                                                    // skips the whole field.
                                                    string[] strArrayValues = FieldValue.Split(';');
                                                    foreach (string s in strArrayValues)
                                                    {
                                                        TermCollection tcollection = validSet.GetTerms(s, true);
                                                        taxonomyValues.Add(tcollection[0]);
                                                    }
                                                    categories.SetFieldValue(updateItem, taxonomyValues);
                                                }
                                            }
                                        }
                                        catch (Exception e)
                                        {
                                            LoggingService.LogError("SPIOServiceError", e.Message + "+++++++58");
                                        }
                                    }
                                }
                            }
                            catch (Exception e)
                            {
                                LoggingService.LogError("SPIOServiceError", e.Message + "+++++++59");
                            }
                        }
                    }
                    // All field writes are committed once, after the loop, and
                    // UpdateOverwriteVersion replaces the item's current version instead of adding
                    // a new one.
                    updateItem.UpdateOverwriteVersion();
                }
            }
        }
        #endregion
    }
}
