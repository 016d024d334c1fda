/*
 * Copies list item content from a source SharePoint list into a destination list, either by
 * replaying a source item's whole version history onto one destination item or by overwriting
 * matching destination items with the source item's current values. Both paths reopen the source
 * and destination site collections, webs and lists from ids held in class fields, so those ids
 * must be set before either method is called. The shared class fields FieldValue, FieldDisplayName
 * and MappingValue are overwritten per field, and the taxonomy branches read FieldValue back.
 * Errors are logged, and at the outer levels also reported through proxy as audit entries, instead
 * of being thrown to the caller.
 */
using System;
using System.Collections.Generic;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Taxonomy;
using DORNEMEX.Service.Logging;

namespace DORNEMEX.Service.Metadata
{
    public partial class MergeLists
    {
        /// <summary>
        /// Replays every version of srcitem onto versionItem, oldest first, saving versionItem
        /// after each version so the destination can build up a matching history. A failure on one
        /// version is logged and audited, and the loop moves on to the next.
        /// </summary>
        public void VersionAdder(SPListItem srcitem, SPListItem versionItem)
        {
            // Both site collections are opened from stored ids and disposed when the method ends;
            // the webs and lists come from srcWebId, destWebId, srcListId and destlistId.
            using (SPSite CurrentSite = new SPSite(currentSiteId))
            using (SPSite SourceSite = new SPSite(srcsiteId))
            {
                SPWeb SourceWeb = SourceSite.OpenWeb(srcWebId);
                SPWeb CurrentWeb = CurrentSite.OpenWeb(destWebId);
                SPList SourceList = SourceWeb.Lists[srcListId];
                SPList DestinationList = CurrentWeb.Lists[destlistId];
                // The count is read once, so the loop bounds are fixed before any destination item
                // is saved.
                SPListItemVersionCollection versionHistory = srcitem.Versions;
                int versionHistoryCount = versionHistory.Count;
                // The same item object is reused for every version, so a field not written in a
                // later pass keeps the value from the previous pass.
                SPListItem newItem = versionItem;
                // SharePoint keeps index 0 as the newest version, so counting down from Count - 1
                // applies the oldest version first; with 3 versions the order is index 2, 1, then
                // 0.
                for (int i = versionHistoryCount - 1; i >= 0; i--)
                {
                    // An exception anywhere outside the inner field-copy try skips the Update for
                    // this version and goes to the audit catch below.
                    try
                    {
                        SPListItemVersion SourceWebVersiion = versionHistory[i];
                        // Created and Modified both take the version's Created time, converted
                        // from UTC to local time using the source web's regional time zone.
                        newItem["Created"] = SourceWebVersiion.ListItem.Web.RegionalSettings.TimeZone.UTCToLocalTime(SourceWebVersiion.Created);
                        newItem["Modified"] = SourceWebVersiion.ListItem.Web.RegionalSettings.TimeZone.UTCToLocalTime(SourceWebVersiion.Created);
                        // EnsureUser resolves the version's creator by login in the destination
                        // web, adding them there if needed; both Author and Editor get that user.
                        newItem["Author"] = CurrentWeb.EnsureUser(SourceWebVersiion.CreatedBy.User.LoginName);
                        newItem["Editor"] = CurrentWeb.EnsureUser(SourceWebVersiion.CreatedBy.User.LoginName);
                        // Event lists need their scheduling columns copied explicitly because
                        // several of them are excluded from the generic field loop below.
                        if (SourceList.BaseTemplate == SPListTemplateType.Events)
                        {
                            newItem["Location"] = SourceWebVersiion["Location"];
                            newItem["Start Time"] = SourceWebVersiion["Start Time"];
                            newItem["End Time"] = SourceWebVersiion["End Time"];
                            newItem["Description"] = SourceWebVersiion["Description"];
                            newItem["Title"] = SourceWebVersiion["Title"];
                            newItem["fAllDayEvent"] = SourceWebVersiion["fAllDayEvent"];
                            // Each pass writes a new random UID rather than copying the source
                            // event's one.
                            newItem["UID"] = Guid.NewGuid();
                            // The recurrence flag is compared as lowercase text, so "True" and
                            // "true" both match; a null value throws here and the whole version is
                            // skipped.
                            string recur = SourceWebVersiion["Recurrence"].ToString();
                            if (recur.ToLower() == "true")
                            {
                                // EventType must parse as an integer; any other text throws and
                                // sends this version to the outer catch.
                                newItem["EventType"] = int.Parse(SourceWebVersiion["EventType"].ToString());
                                newItem["TimeZone"] = SourceWebVersiion["TimeZone"].ToString();
                                newItem["Recurrence"] = 1;
                                // RecurrenceData and XMLTZone are read as display text through the
                                // source list's field definitions before being written to the
                                // destination.
                                SPField recurrenceDataField = SourceList.Fields["RecurrenceData"];
                                string RecurrenceData = recurrenceDataField.GetFieldValueAsText(SourceWebVersiion["RecurrenceData"]);
                                SPField xmlTZoneField = SourceList.Fields["XMLTZone"];
                                newItem["RecurrenceData"] = RecurrenceData;
                                string XMLTZone = xmlTZoneField.GetFieldValueAsText(SourceWebVersiion["XMLTZone"]);
                                newItem["XMLTZone"] = XMLTZone;
                            }
                        }
                        // This try wraps the whole field loop, so one field that throws stops the
                        // remaining fields for this version, yet the item is still saved
                        // afterwards.
                        try
                        {
                            // Fields are enumerated from the source list and matched in the
                            // destination by display title, not by internal name.
                            foreach (SPField Field in SourceList.Fields)
                            {
                                // Only editable, visible, non-unique fields that exist by title in
                                // the destination are copied; ID, attachments, WorkspaceLink and
                                // recurrence-type fields are skipped. End Time and fAllDayEvent
                                // are left out as well, so the values the event branch wrote are
                                // not overwritten.
                                if ((Field.Hidden == false)
                                    && (Field.EnforceUniqueValues == false)
                                    && (Field.InternalName != "ID")
                                    && (Field.InternalName.ToLower() != "attachments")
                                    && (Field.ReadOnlyField == false)
                                    && (DestinationList.Fields.ContainsField(Field.Title))
                                    && (Field.InternalName != "WorkspaceLink")
                                    && (Field.Title != "End Time")
                                    && (Field.InternalName != "fAllDayEvent")
                                    && (Field.Type != SPFieldType.Recurrence)
                                    )
                                {
                                    {
                                        string FieldData = string.Empty;
                                        // The source value is turned into its display text; an
                                        // empty string marks a field with no value.
                                        FieldData = Field.GetFieldValueAsText(SourceWebVersiion[Field.InternalName]);
                                        // FieldValue is a class field; the multi-value taxonomy
                                        // branch below splits it, so it has to hold this field's
                                        // text before that branch runs.
                                        FieldValue = FieldData;
                                        // Empty values are not written, so the destination keeps
                                        // whatever an earlier version supplied for that field.
                                        if (FieldData != "")
                                        {
                                            // Ordinary field types are converted straight into the
                                            // destination field; Invalid, Computed and User types
                                            // fall to the else branch, which checks the type name
                                            // and handles each special type separately.
                                            if (Field.Type != SPFieldType.Invalid && Field.Type != SPFieldType.Computed && Field.Type != SPFieldType.User)
                                            {
                                                newItem[Field.InternalName] = ConvertValueToFieldType(Field, FieldData, newItem);
                                            }
                                            else
                                            {
                                                // External data fields write the converted value
                                                // both to the related field and to the field itself,
                                                // then copy each secondary column.
                                                if (Field.TypeAsString == "BusinessData")//External Data
                                                {
                                                    SPBusinessDataField businessDataField = (SPBusinessDataField)Field;
                                                    newItem[businessDataField.RelatedField] = ConvertValueToFieldType(Field, FieldData, newItem);
                                                    newItem[Field.InternalName] = ConvertValueToFieldType(Field, FieldData, newItem);
                                                    string[] secondaryFields = businessDataField.GetSecondaryFieldsNames();
                                                    if (secondaryFields.Length > 0)
                                                    {
                                                        foreach (string secondaryField in secondaryFields)
                                                        {
                                                            // Secondary columns are addressed by "<field title>:
                                                            // <secondary name>", e.g. a field titled "Customer"
                                                            // with secondary "City" reads and writes "Customer:
                                                            // City".
                                                            FieldData = Field.GetFieldValueAsText(SourceWebVersiion[Field.Title + ": " + secondaryField]);
                                                            newItem[Field.Title + ": " + secondaryField] = ConvertValueToFieldType(Field, FieldData, newItem);
                                                        }
                                                    }
                                                }
                                                // Related-items values are copied only when the
                                                // source and destination lists share a site
                                                // collection; otherwise the field stays unset.
                                                if (Field.TypeAsString == "RelatedItems" && srcsiteId == CurrentSite.ID)
                                                {
                                                    RelatedItemsField relatedItemsField = (RelatedItemsField)Field;
                                                    newItem[Field.InternalName] = relatedItemsField.GetFieldValue(SourceWebVersiion[relatedItemsField.Title].ToString());
                                                }
                                                if (Field.Type == SPFieldType.User)
                                                {
                                                    // User values are converted using the source list
                                                    // item rather than the destination item.
                                                    newItem[Field.InternalName] = ConvertValueToFieldType(Field, FieldData, SourceWebVersiion.ListItem);
                                                }
                                                if (Field.InternalName == "ContentType")
                                                {
                                                    // A ContentType value is converted and written to
                                                    // ContentTypeId, not to ContentType itself.
                                                    newItem["ContentTypeId"] = ConvertValueToFieldType(Field, FieldData, newItem);
                                                }
                                                //To support multiple taxonomy field
                                                if (Field.TypeAsString == "TaxonomyFieldType")
                                                {
                                                    // The term lookup goes through the destination
                                                    // field's term store (SspId) and term set
                                                    // (TermSetId), using a taxonomy session on the
                                                    // destination site collection.
                                                    CurrentWeb.AllowUnsafeUpdates = true;
                                                    TaxonomyField taxonomymultiField = (TaxonomyField)DestinationList.Fields[Field.Title];
                                                    TaxonomySession taxonomysitecollectionSession = new TaxonomySession(CurrentSite);
                                                    TermStore termStore = taxonomysitecollectionSession.TermStores[taxonomymultiField.SspId];
                                                    TermSet termSet = termStore.GetTermSet(taxonomymultiField.TermSetId);
                                                    // GetTerms is given the label text with the
                                                    // default-label-only flag set, and the first match
                                                    // is stored; if nothing matches, indexing [0] throws
                                                    // and the rest of this version's fields are skipped.
                                                    TermCollection termCollection = termSet.GetTerms(FieldData, true);                                                    
                                                    taxonomymultiField.SetFieldValue(newItem, termCollection[0]);
                                                }
                                                if (Field.TypeAsString == "TaxonomyFieldTypeMulti")
                                                {
                                                    CurrentWeb.AllowUnsafeUpdates = true;
                                                    TaxonomyField taxonomymultiField = (TaxonomyField)DestinationList.Fields[Field.Title];
                                                    TaxonomySession taxonomysitecollectionSession = new TaxonomySession(CurrentSite);
                                                    TermStore termStore = taxonomysitecollectionSession.TermStores[taxonomymultiField.SspId];
                                                    TermSet termSet = termStore.GetTermSet(taxonomymultiField.TermSetId);
                                                    List<Term> termresults = new List<Term>();                                                    
                                                    // The text is split on semicolons and each part is
                                                    // looked up on its own; "Red;Blue" becomes two
                                                    // lookups giving a list of two terms.
                                                    foreach (string fm in FieldValue.Split(';'))
                                                    {
                                                        TermCollection termCollection = termSet.GetTerms(fm, true);
                                                        termresults.Add(termCollection[0]);
                                                    }                                                    
                                                    // All terms found are written in one call; any part
                                                    // with no matching term throws before this point.
                                                    taxonomymultiField.SetFieldValue(newItem, termresults);
                                                }
                                            }
                                        }
                                    }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Field-copy errors are only logged here, and execution falls through to
                        // the save below.
                        LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++51");

                    }
                    // Update saves the item with the values of this version; it runs even when the
                    // field loop stopped early.
                    newItem.Update();
                        // Moderation status is copied only when both lists have content approval
                        // enabled.
                        if (SourceList.EnableModeration)
                        {
                            if (DestinationList.EnableModeration)
                            {
                                newItem["_ModerationStatus"] = SourceWebVersiion["_ModerationStatus"];
                                // SystemUpdate(false) stores the moderation status without
                                // creating another version and without changing Modified or
                                // Editor.
                                newItem.SystemUpdate(false);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failed version is logged and written to the action, audit object and
                        // audit details records, naming versionItem and the destination list.
                        LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++52");
                        proxy.AddActionEntry("MergeList", "", currentWebUser, DateTime.UtcNow, ex.Message, "Error");
                        proxy.AddAuditObjectEntry(versionItem.DisplayName, DestinationList.Title, "ListItem", versionItem.Url);
                        proxy.AddAuditDetailsEntry(versionItem.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                    }
                }
            }
        }
        /// <summary>
        /// Brings destination items that match srcitem by Title and key column up to the source's
        /// current values, applying column mappings and copying attachments. Each field is handled
        /// in its own try, so one bad field does not stop the others.
        /// </summary>
        public void CurrentVersionAdder(SPListItem srcitem, SPListItem existingitem)
        {
            using (SPSite CurrentSite = new SPSite(currentSiteId))
            using (SPSite SourceSite = new SPSite(srcsiteId))
            {
                SPWeb SourceWeb = SourceSite.OpenWeb(srcWebId);
                SPWeb CurrentWeb = CurrentSite.OpenWeb(destWebId);
                SPList SourceList = SourceWeb.Lists[srcListId];
                SPList DestinationList = CurrentWeb.Lists[destlistId];
                // MovingItemsWithVersions runs before the matching items are queried and updated.
                MovingItemsWithVersions(srcitem, existingitem);
                {
                    try
                    {
                        // The key column is resolved on the source item's own list, and its value
                        // is read as display text for the query.
                        SPField IDField = srcitem.ParentList.Fields[keyReferenceColumn];
                        string IDValue = IDField.GetFieldValueAsText(srcitem[IDField.InternalName]);
                        SPQuery query = new SPQuery();
                        // RecursiveAll searches items inside folders too, not only the list root.
                        query.ViewAttributes = "Scope=\"RecursiveAll\"";
                        // At most 100 matching destination items are returned and updated per
                        // call.
                        query.RowLimit = 100;
                        // Titles and key values are XML-escaped because they are placed straight
                        // into the CAML text. A title such as "A & B" becomes "A &amp; B".
                        string sFilter1 = string.Format("<Where><And><Eq><FieldRef Name='{0}'/><Value Type='Text'>{1}</Value></Eq>", "Title", System.Security.SecurityElement.Escape(srcitem.Title));
                        // The key comparison uses the key field's internal name and type name, so
                        // the destination list must hold a field with that internal name.
                        string sFilter2 = string.Format("<Eq><FieldRef Name='{0}'/><Value Type='{1}'>{2}</Value></Eq></And></Where>", IDField.InternalName, IDField.TypeAsString, System.Security.SecurityElement.Escape(IDValue));
                        query.Query = sFilter1 + sFilter2;
                        // The query runs against the destination list; with no matches the loop
                        // body never runs and nothing is changed.
                        SPListItemCollection items = DestinationList.GetItems(query);
                        foreach (SPListItem item in items)
                        {
                            // For event lists the scheduling columns are copied from the source
                            // item's current values, in the same way as in VersionAdder.
                            if (SourceList.BaseTemplate == SPListTemplateType.Events)
                            {
                                item["Location"] = srcitem["Location"];
                                item["Start Time"] = srcitem["Start Time"];
                                item["End Time"] = srcitem["End Time"];
                                item["Description"] = srcitem["Description"];
                                item["Title"] = srcitem["Title"];
                                item["fAllDayEvent"] = srcitem["fAllDayEvent"];
                                // Every matched item gets a new random UID each time this runs.
                                item["UID"] = Guid.NewGuid();
                                string recur = srcitem["Recurrence"].ToString();
                                if (recur.ToLower() == "true")
                                {
                                    item["EventType"] = int.Parse(srcitem["EventType"].ToString());
                                    item["TimeZone"] = srcitem["TimeZone"].ToString();
                                    item["Recurrence"] = 1;
                                    SPField recurrenceDataField = SourceList.Fields["RecurrenceData"];
                                    string RecurrenceData = recurrenceDataField.GetFieldValueAsText(srcitem["RecurrenceData"]);
                                    SPField xmlTZoneField = SourceList.Fields["XMLTZone"];
                                    item["RecurrenceData"] = RecurrenceData;
                                    string XMLTZone = xmlTZoneField.GetFieldValueAsText(srcitem["XMLTZone"]);
                                    item["XMLTZone"] = XMLTZone;
                                }
                            }
                            // Fields come from the source list and are looked up in the
                            // destination by title, with the same exclusions as in VersionAdder.
                            foreach (SPField Field in SourceList.Fields)
                            {
                                // The try sits inside the loop, so a failing field is logged and
                                // the next field is still processed.
                                try
                                {
                                    // The display text is read for every field, before the filter,
                                    // so a field whose value can't be read is logged even if it
                                    // would have been skipped.
                                    string FieldData = Field.GetFieldValueAsText(srcitem[Field.InternalName]);
                                    // FieldDisplayName is a class field that is overwritten on
                                    // every pass.
                                    FieldDisplayName = Field.Title;
                                    if ((Field.Hidden == false)
                                        && (Field.EnforceUniqueValues == false)
                                        && (Field.InternalName != "ID")
                                        && (Field.InternalName.ToLower() != "attachments")
                                        && (Field.ReadOnlyField == false)
                                        && (DestinationList.Fields.ContainsField(Field.Title))
                                        && (Field.InternalName != "WorkspaceLink")
                                        && (Field.Title != "End Time")
                                        && (Field.InternalName != "fAllDayEvent")
                                        && (Field.Type != SPFieldType.Recurrence)
                                        )
                                    {
                                        {
                                            FieldValue = FieldData;

                                            // Empty values are skipped, so a matched item keeps
                                            // its existing value when the source field is empty.
                                            if (FieldData != "")
                                            {
                                                if (Field.Type != SPFieldType.Invalid && Field.Type != SPFieldType.Computed && Field.Type != SPFieldType.User)
                                                {
                                                    // Conversion uses the matched destination item as
                                                    // context, unlike the user branch, which passes the
                                                    // source item.
                                                    item[Field.InternalName] = ConvertValueToFieldType(Field, FieldData, item);
                                                }
                                                else
                                                {
                                                    if (Field.TypeAsString == "BusinessData")//External Data
                                                    {
                                                        SPBusinessDataField businessDataField = (SPBusinessDataField)Field;
                                                        item[businessDataField.RelatedField] = ConvertValueToFieldType(Field, FieldData, item);
                                                        item[Field.InternalName] = ConvertValueToFieldType(Field, FieldData, item);
                                                        string[] secondaryFields = businessDataField.GetSecondaryFieldsNames();
                                                        if (secondaryFields.Length > 0)
                                                        {
                                                            foreach (string secondaryField in secondaryFields)
                                                            {
                                                                string fname = secondaryField;
                                                                FieldData = Field.GetFieldValueAsText(srcitem[Field.Title + ": " + fname]);
                                                                item[Field.Title + ": " + fname] = ConvertValueToFieldType(Field, FieldData, item);
                                                            }
                                                        }
                                                    }
                                                    if (Field.TypeAsString == "RelatedItems" && srcsiteId == CurrentSite.ID)
                                                    {
                                                        RelatedItemsField relatedItemsField = (RelatedItemsField)Field;
                                                        item[Field.InternalName] = relatedItemsField.GetFieldValue(srcitem[relatedItemsField.Title].ToString());
                                                    }
                                                    if (Field.Type == SPFieldType.User)
                                                    {
                                                        item[Field.InternalName] = ConvertValueToFieldType(Field, FieldData, srcitem);
                                                    }
                                                    if (Field.InternalName == "ContentType")
                                                    {
                                                        item["ContentTypeId"] = ConvertValueToFieldType(Field, FieldData, item);
                                                    }
                                                    //To support multiple taxonomy field
                                                    if (Field.TypeAsString == "TaxonomyFieldType")
                                                    {
                                                        CurrentWeb.AllowUnsafeUpdates = true;
                                                        TaxonomyField taxonomymultiField = (TaxonomyField)DestinationList.Fields[Field.Title];
                                                        TaxonomySession taxonomysitecollectionSession = new TaxonomySession(CurrentSite);
                                                        TermStore termStore = taxonomysitecollectionSession.TermStores[taxonomymultiField.SspId];
                                                        TermSet termSet = termStore.GetTermSet(taxonomymultiField.TermSetId);
                                                        // The first term whose default label matches is
                                                        // used; an empty result throws and only this field
                                                        // is skipped.
                                                        TermCollection termCollection = termSet.GetTerms(FieldData, true);
                                                        taxonomymultiField.SetFieldValue(item, termCollection[0]);
                                                    }
                                                    if (Field.TypeAsString == "TaxonomyFieldTypeMulti")
                                                    {
                                                        CurrentWeb.AllowUnsafeUpdates = true;
                                                        TaxonomyField taxonomymultiField = (TaxonomyField)DestinationList.Fields[Field.Title];
                                                        TaxonomySession taxonomysitecollectionSession = new TaxonomySession(CurrentSite);
                                                        TermStore termStore = taxonomysitecollectionSession.TermStores[taxonomymultiField.SspId];
                                                        TermSet termSet = termStore.GetTermSet(taxonomymultiField.TermSetId);
                                                        List<Term> termresults = new List<Term>();
                                                        // FieldValue holds this field's text at this point,
                                                        // so its semicolon-separated parts are looked up one
                                                        // by one.
                                                        foreach (string fm in FieldValue.Split(';'))
                                                        {
                                                            TermCollection termCollection = termSet.GetTerms(fm, true);
                                                            termresults.Add(termCollection[0]);
                                                        }
                                                        taxonomymultiField.SetFieldValue(item, termresults);
                                                    }
                                                }
                                            }
                                        }
                                    }
                                        // Column mapping runs for every source field whose title
                                        // is in srcmappedColumns, including fields the filter
                                        // above rejected, as long as mappingFieldEnable is true.
                                        if ((mappingFieldEnable == true) && srcmappedColumns.Contains(Field.Title))
                                        {
                                            {
                                                // srcmappedColumns and destmappedColumns are
                                                // parallel lists matched by index; if they are
                                                // ["Owner","Due"] and ["Manager","Deadline"], the
                                                // source field "Due" gets index 1 and writes to
                                                // "Deadline".
                                                int fieldIndex = srcmappedColumns.IndexOf(Field.Title);
                                                SPField srcmappedField = SourceList.Fields[srcmappedColumns[fieldIndex]];
                                                SPField destmappedField = DestinationList.Fields[destmappedColumns[fieldIndex]];
                                                SPListItem currentItem = existingitem;
                                                FieldData = "";
                                                // The mapped value is always read from the source
                                                // field named in the mapping list, which is the same
                                                // field as Field because the match is on title.
                                                FieldData = srcmappedField.GetFieldValueAsText(srcitem[srcmappedField.InternalName]);
                                                // When the destination also has a field with the
                                                // source title, the value is written there too, and
                                                // this happens even when the value is empty.
                                                if (DestinationList.Fields.ContainsField(srcmappedField.Title))
                                                {
                                                    SPField destinationfield = DestinationList.Fields[srcmappedField.Title];
                                                    item[destinationfield.InternalName] = ConvertValueToFieldType(destinationfield, FieldData, item);
                                                }
                                                FieldValue = FieldData;
                                                // MappingValue and FieldValue both keep the mapped
                                                // text; the multi-value taxonomy branch below splits
                                                // FieldValue.
                                                MappingValue = FieldValue;
                                                if (FieldData != "")
                                                {
                                                    try
                                                    {
                                                        // A direct conversion is used only when the
                                                        // destination type is ordinary and neither side is a
                                                        // user field; otherwise the branches below check the
                                                        // type name.
                                                        if (destmappedField.Type != SPFieldType.Invalid
                                                            && destmappedField.Type != SPFieldType.Computed
                                                            && srcmappedField.Type != SPFieldType.User
                                                            && destmappedField.Type != SPFieldType.User)
                                                        {
                                                            item[destmappedField.InternalName] = ConvertValueToFieldType(destmappedField, FieldData, item);
                                                        }
                                                        else
                                                        {
                                                            // For external data the related and main destination
                                                            // columns get the converted value.
                                                            if (destmappedField.TypeAsString == "BusinessData")//External Data
                                                            {
                                                                SPBusinessDataField businessDataField = (SPBusinessDataField)destmappedField;
                                                                item[businessDataField.RelatedField] = ConvertValueToFieldType(destmappedField, FieldData, item);
                                                                item[destmappedField.InternalName] = ConvertValueToFieldType(destmappedField, FieldData, item);
                                                                string[] secondaryFields = businessDataField.GetSecondaryFieldsNames();
                                                                if (secondaryFields.Length > 0)
                                                                {
                                                                    foreach (string secondaryField in secondaryFields)
                                                                    {
                                                                        string fname = secondaryField;
                                                                        // Secondary columns here are read and written under
                                                                        // the source field's title and converted with the
                                                                        // source field.
                                                                        FieldData = Field.GetFieldValueAsText(srcitem[Field.Title + ": " + fname]);
                                                                        item[Field.Title + ": " + fname] = ConvertValueToFieldType(Field, FieldData, item);
                                                                    }
                                                                }
                                                            }
                                                            if (Field.TypeAsString == "RelatedItems" && srcsiteId == CurrentSite.ID)
                                                            {
                                                                RelatedItemsField relatedItemsField = (RelatedItemsField)Field;
                                                                item[Field.InternalName] = relatedItemsField.GetFieldValue(srcitem[relatedItemsField.Title].ToString());
                                                            }
                                                            // If either side is a user field, the value is
                                                            // converted into the destination field using the
                                                            // source item as context.
                                                            if (destmappedField.Type == SPFieldType.User || srcmappedField.Type == SPFieldType.User)
                                                            {
                                                                item[destmappedField.InternalName] = ConvertValueToFieldType(destmappedField, FieldData, srcitem);
                                                            }
                                                            if (destmappedField.InternalName == "ContentType")
                                                            {
                                                                item["ContentTypeId"] = ConvertValueToFieldType(destmappedField, FieldData, item);
                                                            }
                                                            //To support multiple taxonomy field
                                                            if (destmappedField.TypeAsString == "TaxonomyFieldType")
                                                            {
                                                                CurrentWeb.AllowUnsafeUpdates = true;
                                                                // The mapped destination field is cast to a taxonomy
                                                                // field directly, so its term store and term set
                                                                // decide which term is looked up.
                                                                TaxonomyField taxonomymultiField = (TaxonomyField)destmappedField;
                                                                TaxonomySession taxonomysitecollectionSession = new TaxonomySession(CurrentSite);
                                                                TermStore termStore = taxonomysitecollectionSession.TermStores[taxonomymultiField.SspId];
                                                                TermSet termSet = termStore.GetTermSet(taxonomymultiField.TermSetId);
                                                                TermCollection termCollection = termSet.GetTerms(FieldData, true);
                                                                taxonomymultiField.SetFieldValue(item, termCollection[0]);
                                                            }
                                                            // Multi-value mapped terms are split on semicolons;
                                                            // each part needs a match or the mapping for this
                                                            // field is abandoned.
                                                            if (destmappedField.TypeAsString == "TaxonomyFieldTypeMulti")
                                                            {
                                                                CurrentWeb.AllowUnsafeUpdates = true;
                                                                TaxonomyField taxonomymultiField = (TaxonomyField)destmappedField;
                                                                TaxonomySession taxonomysitecollectionSession = new TaxonomySession(CurrentSite);
                                                                TermStore termStore = taxonomysitecollectionSession.TermStores[taxonomymultiField.SspId];
                                                                TermSet termSet = termStore.GetTermSet(taxonomymultiField.TermSetId);
                                                                List<Term> termresults = new List<Term>();
                                                                foreach (string fm in FieldValue.Split(';'))
                                                                {
                                                                    TermCollection termCollection = termSet.GetTerms(fm, true);
                                                                    termresults.Add(termCollection[0]);
                                                                }
                                                                taxonomymultiField.SetFieldValue(item, termresults);
                                                            }
                                                        }
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        // Mapping errors are logged and the field loop moves
                                                        // on.
                                                        LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++53");
                                                    }
                                                }
                                            }
                                        }
                                }
                                catch (Exception ex)
                                {
                                    // Any other failure for this field is logged, and the next
                                    // source field is processed.
                                    LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++54");
                                }
                            }
                            // The destination list is queried again with the same Title and key
                            // filter to drive the attachment copy.
                            SPField sIDField = srcitem.ParentList.Fields[keyReferenceColumn];
                            string sIDValue = sIDField.GetFieldValueAsText(srcitem[sIDField.InternalName]);
                            SPQuery sInternalQuery = new SPQuery();
                            sInternalQuery.ViewAttributes = "Scope=\"RecursiveAll\"";
                            // This query is also capped at 100 results.
                            sInternalQuery.RowLimit = 100;
                            string ssInternalFilter1 = string.Format("<Where><And><Eq><FieldRef Name='{0}'/><Value Type='Text'>{1}</Value></Eq>", "Title", System.Security.SecurityElement.Escape(srcitem.Title));
                            string ssInternalFilter2 = string.Format("<Eq><FieldRef Name='{0}'/><Value Type='{1}'>{2}</Value></Eq></And></Where>", sIDField.InternalName, sIDField.TypeAsString, System.Security.SecurityElement.Escape(sIDValue));
                            sInternalQuery.Query = ssInternalFilter1 + ssInternalFilter2;
                            SPListItemCollection sInternalItems = DestinationList.GetItems(sInternalQuery);

                            foreach (SPListItem sInternalItem in sInternalItems)
                            {
                                try
                                {
                                    // Attachments are always taken from srcitem; with none,
                                    // nothing is copied.
                                    SPAttachmentCollection attachments = srcitem.Attachments;
                                    if (attachments.Count != 0)
                                    {
                                        foreach (string attachment in attachments)
                                        {
                                            // The source file is fetched from the source web by
                                            // joining the attachment folder prefix and the file
                                            // name.
                                            SPFile sFile = srcitem.ParentList.ParentWeb.GetFile(srcitem.Attachments.UrlPrefix + attachment);
                                            // The existence check uses existingitem's attachment
                                            // folder inside the web of the current matched item.
                                            SPFile destfile = item.ParentList.ParentWeb.GetFile(existingitem.Attachments.UrlPrefix + attachment);
                                            byte[] sFileData = sFile.OpenBinary();
                                            string attachmentname = attachment;
                                            // When a file with that name already exists there, the
                                            // new copy gets a prefix, so "report.pdf" becomes
                                            // "<ticks>_report.pdf" with the current tick count.
                                            if (destfile.Exists)
                                            {
                                                attachmentname = DateTime.Now.Ticks.ToString() + "_" + attachment;
                                            }
                                            // Attachments are added to the matched item in memory
                                            // and only stored by the SystemUpdate below.
                                            item.Attachments.Add(attachmentname, sFileData);
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // A failed attachment copy is logged, and the remaining
                                    // matches are still processed.
                                    LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++55");
                                }
                            }
                            // SystemUpdate(false) saves field values and attachments without
                            // adding a version or changing Modified and Editor.
                            item.SystemUpdate(false);

                            // SystemFieldsUpdate is called only after the item has been saved.
                            this.SystemFieldsUpdate(srcitem, item);
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failure in the query or loop is logged and recorded in the audit
                        // entries under srcitem's name and URL, and processing of any remaining
                        // matches stops.
                        LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++56");
                        proxy.AddActionEntry("MergeList", "", currentWebUser, DateTime.UtcNow, ex.Message, "Error");
                        proxy.AddAuditObjectEntry(srcitem.DisplayName, DestinationList.Title, "ListItem", srcitem.Url);
                        proxy.AddAuditDetailsEntry(srcitem.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                    }
                }
            }
        }
    }
}
