/*
 * Turns field text taken from a source list item into values that can be written to the matching
 * field of a destination list item, and copies an item's created, modified, author, editor and
 * approval data. ConvertValueToFieldType picks a conversion by field type. Its DateTime, Integer,
 * Boolean and AllDayEvent cases use the fieldValue argument, while the number, choice,
 * multi-choice, lookup, moderation and content type helpers read the shared FieldValue field, so
 * callers set FieldValue to the same text first, as SystemFieldsUpdate does. Most methods open
 * their own SPSite objects from the shared site and web IDs and find lists through srcListId and
 * destlistId. The private helpers catch and log their own exceptions and fall back to an empty,
 * null or default result instead of throwing.
 */
using Microsoft.SharePoint;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.Workflow;
using DORNEMEX.Service.Logging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security;

namespace DORNEMEX.Service.Metadata
{
    public partial class CopyListContent
    {
        /// <summary>
        /// Returns the fieldValue text unchanged when the type has no case or a parse fails, so the
        /// result may be a string, DateTime, int, double, a user, lookup or multi-choice value, or
        /// an int status. The item argument is read only by the User case.
        /// </summary>
        public object ConvertValueToFieldType(SPField field, string fieldValue, SPListItem item)
        {
            using (SPSite site = new SPSite(currentSiteId))
            {
                using (SPSite site1 = new SPSite(srcsiteId))
                {
                    SPWeb srcweb = site1.OpenWeb(srcWebId);
                    SPWeb destweb = site.OpenWeb(destWebId);
                    object value = fieldValue;

                    switch (field.Type)
                    {

                        case SPFieldType.DateTime:
                            // The initial Now is always replaced by TryParse; if parsing fails,
                            // value keeps the original text.
                            DateTime update = System.DateTime.Now;
                            if (DateTime.TryParse(fieldValue, out update))
                            {
                                // The parsed local time is written as it is, since the list item
                                // converts local time to UTC itself.
                                value = update;
                            }
                            break;

                        // On failure, for example with "12.5" or an empty string, the text is
                        // passed through as it is.
                        case SPFieldType.Integer:
                            int x;
                            if (int.TryParse(fieldValue, out x))
                                value = x;
                            break;

                        case SPFieldType.Number:
                            // GetNumberValue parses the shared FieldValue, not fieldValue, and
                            // returns null for unparsable or out-of-range text, in which case the
                            // field's MaximumValue is written instead: with limits 0 to 100, "150"
                            // gives null and then 100.
                            var result = GetNumberValue(field);
                            double value1 = 0;
                            if (result != null)
                            {
                                value1 = double.Parse(result);
                            }
                            else
                            {
                                SPFieldNumber numberField = field as SPFieldNumber;
                                value1 = numberField.MaximumValue;
                            }
                            value = value1;
                            break;

                        case SPFieldType.User:

                            SPFieldUser fieldUser = (SPFieldUser)field;
                            List<string> users = new List<string>();
                            // A multi-user field yields a collection and a single-user field a
                            // single value, and both end as a list of login names. The stored
                            // value is read from item by the field's display Title, so item must
                            // hold this field; SystemFieldsUpdate passes the source item for
                            // Author and Editor.
                            if (fieldUser.FieldValueType.FullName == "Microsoft.SharePoint.SPFieldUserValueCollection")
                            {
                                SPFieldUserValueCollection userValueCol = (SPFieldUserValueCollection)fieldUser.GetFieldValue(item[fieldUser.Title].ToString());
                                foreach (SPFieldUserValue userValue in userValueCol)
                                {
                                    SPFieldUserValue user = userValue;
                                    users.Add(user.User.LoginName);
                                }
                            }
                            // FullName and ToString() of a Type both give the namespace-qualified
                            // name, so at most one of the two checks matches.
                            if (fieldUser.FieldValueType.ToString() == "Microsoft.SharePoint.SPFieldUserValue")
                            {
                                SPFieldUserValue user = (SPFieldUserValue)fieldUser.GetFieldValue(item[fieldUser.Title].ToString());
                                users.Add(user.User.LoginName);
                            }
                            // GetUserObject resolves each login on the destination web, so the
                            // result carries destination user IDs.
                            value = GetUserObject(users);
                            break;
                        case SPFieldType.Choice:
                            // The choice helpers take their allowed values from the source list
                            // field named by FieldDisplayName, not from field.
                            value = GetChoiceObject();
                            break;
                        case SPFieldType.MultiChoice:
                            value = GetMultiChoiceObject();
                            break;
                        case SPFieldType.Boolean:
                            // Only "yes" and "no", in any letter case, are mapped; other text such
                            // as "1" or "True" passes through unchanged. A null fieldValue throws
                            // here.
                            if (string.Equals(fieldValue.ToLower(), "yes"))
                            {
                                value = "True";
                            }
                            else if (string.Equals(fieldValue.ToLower(), "no"))
                            {
                                value = "False";
                            }
                            break;
                        case SPFieldType.AllDayEvent:
                            if (string.Equals(fieldValue.ToLower(), "yes"))
                            {
                                value = "True";
                            }
                            else if (string.Equals(fieldValue.ToLower(), "no"))
                            {
                                value = "False";
                            }
                            break;
                        case SPFieldType.Lookup:
                            // Sets the shared destlistId from the first entry of destlstwebid;
                            // GetContentTypeObject and SystemFieldsUpdate also read destlistId to
                            // open the destination list.
                            destlistId = new Guid(destlstwebid[0]);
                            SPList destList = destweb.Lists[destlistId];
                            // The field is found by display title on the destination list, so the
                            // lookup target list and shown column come from the destination side.
                            SPField srcField = destList.Fields.GetField(field.Title);
                            SPFieldLookup destField = srcField as SPFieldLookup;
                            value = GetLookupObject(destField);
                            break;
                        case SPFieldType.ModStat:
                            value = GetModStatusObject();
                            break;
                        case SPFieldType.Computed:
                            // Only the ContentType column is converted; other computed fields keep
                            // their text.
                            if (field.InternalName == "ContentType")
                            {
                                value = GetContentTypeObject();
                            }
                            break;
                    }
                    return value;
                }
            }
        }

        /// <summary>
        /// Parses the shared FieldValue into a number within the field's minimum and maximum and
        /// returns it as text, or null when it is out of range or anything throws.
        /// </summary>
        private string GetNumberValue(SPField field)
        {
            string results = null;
            try
            {
                // If field is not an SPFieldNumber, numberField is null and the next line throws
                // into the catch, giving null.
                SPFieldNumber numberField = field as SPFieldNumber;
                double minValue = numberField.MinimumValue;
                double maxValue = numberField.MaximumValue;
                // A percent form is scaled first: "45%" becomes 45 * 0.01 = 0.45, and FieldValue
                // itself is overwritten with "0.45", which later readers of FieldValue will see.
                if (FieldValue.Contains('%'))
                {
                    var values = FieldValue.Split('%');
                    // Only a whole number may precede the percent sign; "12.5%" makes int.Parse
                    // throw, which is logged and returns null.
                    var dd = int.Parse(values[0].Trim());
                    FieldValue = (dd * 0.01).ToString();
                }

                double value = double.Parse(FieldValue.Trim());

                // Both bounds are inclusive, so a value equal to MinimumValue or MaximumValue is
                // accepted.
                if (value < minValue || value > maxValue)
                {
                    results = null;
                    LoggingService.LogError(LoggingService.ConstLoggingCategory.SPIOServiceError, "Specified value is out of range");
                }
                else
                {
                    results = value.ToString();
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(LoggingService.ConstLoggingCategory.SPIOServiceError, ex.Message + "+++++++38");

            }
            return results;
        }

        /// <summary>
        /// Makes sure the content type named in FieldValue exists on the destination web and on the
        /// destination list. It returns the destination list content type's ID as text, or an empty string if
        /// any step throws.
        /// </summary>
        private string GetContentTypeObject()
        {
            string destcntypeid = "";
            try
            {
                using (SPSite site = new SPSite(currentSiteId))
                {
                    using (SPSite site1 = new SPSite(srcsiteId))
                    {
                        SPWeb srcweb = site1.OpenWeb(srcWebId);
                        SPWeb destweb = site.OpenWeb(destWebId);

                        srcweb.AllowUnsafeUpdates = true;
                        destweb.AllowUnsafeUpdates = true;

                        SPList sourlist = srcweb.Lists[srcListId];

                        // FieldValue is used as the content type name; AvailableContentTypes also
                        // includes content types inherited from parent webs.
                        SPContentType srccntype = srcweb.AvailableContentTypes[FieldValue];
                        SPContentType destcntype = destweb.AvailableContentTypes[FieldValue];
                        if (destcntype == null) //If content type not exists then create new content type
                        {

                            ContentTypeCreate(srcweb, destweb, srccntype, destcntype, srccntype.Fields);

                            // Columns the destination web cannot see by ID are added from each
                            // field link's SchemaXml before the links are copied, since the link
                            // loop below looks each column up by the same ID.
                            foreach (SPFieldLink field in srccntype.FieldLinks)
                            {

                                Guid fieldId = field.Id;
                                string schemaXml = field.SchemaXml;
                                if (!destweb.AvailableFields.Contains(fieldId))
                                {
                                    destweb.Fields.AddFieldAsXml(schemaXml);
                                }

                            }

                            // The new content type is made a child of the source content type's ID
                            // and is added only if the destination web has none with that name.
                            SPContentTypeId parentid = new SPContentTypeId(srccntype.Id.ToString());
                            SPContentType newct = destweb.ContentTypes[srccntype.Name];
                            if (newct == null)
                            {
                                newct = new SPContentType(parentid, destweb.ContentTypes, srccntype.Name);
                                destweb.ContentTypes.Add(newct);
                            }

                            // Each missing field link is added, and the content type is saved
                            // after every link.
                            foreach (SPFieldLink field in srccntype.FieldLinks)
                            {
                                SPField ctype = destweb.AvailableFields[field.Id];
                                SPFieldLink flink = new SPFieldLink(ctype);
                                if (newct.FieldLinks[flink.Id] == null)
                                {
                                    newct.FieldLinks.Add(flink);
                                }
                                newct.Update();
                            }



                            destweb.Update();
                            srcweb.Update();

                        }
                        // Read again so a content type just created above is found by name.
                        destcntype = destweb.AvailableContentTypes[FieldValue];
                        SPList destlist = destweb.Lists[destlistId];

                        // A list takes added content types only once ContentTypesEnabled is on, so
                        // it is switched on and saved first.
                        if (!destlist.ContentTypesEnabled)
                        {
                            destlist.ContentTypesEnabled = true;
                            destlist.Update();
                        }

                        // Adding a web content type to a list creates a list-level copy with its
                        // own ID, so the returned ID is read back from the list's collection
                        // rather than from destcntype.
                        SPContentType cnttype = destlist.ContentTypes[destcntype.Name];
                        if (cnttype == null)
                        {
                            destlist.ContentTypes.Add(destcntype);
                            destlist.Update();
                        }

                        SPContentType c = destlist.ContentTypes[destcntype.Name];
                        destcntypeid = c.Id.ToString();
                    }
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(LoggingService.ConstLoggingCategory.SPIOServiceError, ex.Message + "+++++++39");
            }
            return destcntypeid;
        }

        /// <summary>
        /// Maps the shared FieldValue, in any letter case, to SharePoint's moderation status
        /// numbers: Approved 0, Denied 1, Pending 2, Draft 3, Scheduled 4. "rejected" counts as
        /// denied; unknown text, and a null FieldValue whose exception is caught, give 0.
        /// </summary>
        private int GetModStatusObject()
        {
            try
            {
                string modstat = FieldValue.ToLower();
                switch (modstat)
                {
                    case "approved":
                        return 0;
                    case "denied":
                        return 1;
                    case "rejected":
                        return 1;
                    case "pending":
                        return 2;
                    case "draft":
                        return 3;
                    case "scheduled":
                        return 4;
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(LoggingService.ConstLoggingCategory.SPIOServiceError, ex.Message + "+++++++40");

            }
            return 0;
        }

        /// <summary>
        /// Builds a multi-value lookup from the shared FieldValue, split on ';'. Each trimmed entry
        /// is matched for equality on the lookup's shown column in the target list, and every
        /// matching item is added by ID, so one entry can yield several values or none. A failure
        /// on one entry is logged and the rest still run.
        /// </summary>
        private SPFieldLookupValueCollection GetLookupObject(SPFieldLookup lookupField)
        {
            SPFieldLookupValueCollection lookupValues = new SPFieldLookupValueCollection();
            try
            {
                using (SPSite site = new SPSite(currentSiteId))
                {
                    using (SPSite site1 = new SPSite(srcsiteId))
                    {
                        SPWeb srcWeb = site1.OpenWeb(srcWebId);
                        SPWeb destWeb = site.OpenWeb(destWebId);
                        // LookupList holds the target list's ID as a GUID string; the target list
                        // is opened on the destination web.
                        SPList destList = destWeb.Lists[new Guid(lookupField.LookupList)];
                        SPField destLookuField = destList.Fields.GetField(lookupField.LookupField);
                        string strValue = FieldValue;
                        srcWeb.AllowUnsafeUpdates = true;
                        destWeb.AllowUnsafeUpdates = true;
                        // RemoveEmptyEntries drops empty pieces: "Alpha;;Beta" gives two queries,
                        // for "Alpha" and "Beta".
                        string[] items = strValue.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
                        SPFieldLookupValue nextLookup = new SPFieldLookupValue();
                        SPFieldMultiChoiceValue value = new SPFieldMultiChoiceValue();
                        foreach (string item in items)
                        {
                            try
                            {
                                SPQuery query = new SPQuery();
                                // RecursiveAll makes the query also search items inside folders;
                                // RowLimit caps each entry at 100 matches.
                                query.ViewAttributes = "Scope=\"RecursiveAll\"";
                                query.RowLimit = 100;
                                // SecurityElement.Escape turns characters such as & and < into XML
                                // entities so the entry text cannot break the CAML markup.
                                String CAMLQuery = String.Format("<Where><Eq><FieldRef Name='{0}'/><Value Type='Text'>{1}</Value></Eq></Where>", destLookuField.InternalName, SecurityElement.Escape(item.Trim()));
                                query.Query = CAMLQuery;
                                SPListItemCollection filterItems = destList.GetItems(query);
                                if (filterItems != null)
                                {
                                    foreach (SPListItem destItem in filterItems)
                                    {
                                        // The stored lookup text is the entry as split, before
                                        // trimming.
                                        nextLookup = new SPFieldLookupValue(destItem.ID, item);
                                        lookupValues.Add(nextLookup);
                                    }
                                }
                                else
                                {
                                    LoggingService.LogMessage(LoggingService.ConstLoggingCategory.SPIOService, "Entered value is not valid");
                                }

                            }
                            catch (Exception ex)
                            {
                                LoggingService.LogError(LoggingService.ConstLoggingCategory.SPIOServiceError, ex.Message + "+++++++41");
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(LoggingService.ConstLoggingCategory.SPIOServiceError, ex.Message);
            }
            return lookupValues;
        }

        /// <summary>
        /// Returns a multi-choice value holding only those parts of the shared FieldValue that are
        /// choices of the source field, or an empty value on any error.
        /// </summary>
        private SPFieldMultiChoiceValue GetMultiChoiceObject()
        {
            SPFieldMultiChoiceValue multiChoice = new SPFieldMultiChoiceValue();
            try
            {
                using (SPSite site = new SPSite(currentSiteId))
                {
                    using (SPSite site1 = new SPSite(srcsiteId))
                    {
                        SPWeb srcweb = site1.OpenWeb(srcWebId);
                        SPWeb destweb = site.OpenWeb(destWebId);
                        SPList sourlist = srcweb.Lists[srcListId];
                        string[] value = null;
                        // A field that is not multi-choice makes this cast throw, and an empty
                        // value is returned.
                        SPFieldMultiChoice fieldObject = (SPFieldMultiChoice)sourlist.Fields[FieldDisplayName];
                        List<string> cnoices = new List<string>();
                        // ';' wins over ',': "Red; Blue, Green" splits into "Red" and " Blue,
                        // Green", and after trimming "Red" is kept while "Blue, Green" is kept
                        // only if it is itself a choice.
                        if (Enumerable.Contains(FieldValue, ';'))
                        {
                            value = FieldValue.Split(';');
                        }
                        else if (Enumerable.Contains(FieldValue, ','))
                        {
                            value = FieldValue.Split(',');
                        }
                        foreach (string ch in fieldObject.Choices)
                        {
                            cnoices.Add(ch);
                        }

                        if (value != null)
                        {
                            foreach (string item in value)
                            {
                                // Matching is exact and case-sensitive; parts that are not choices
                                // are dropped without logging.
                                if (cnoices.Contains(item.Trim()))
                                {
                                    multiChoice.Add(item.Trim());
                                }
                            }

                        }
                        else
                        {
                            // With no separator the whole value is compared untrimmed, so " Red"
                            // would not match "Red".
                            if (cnoices.Contains(FieldValue))
                                multiChoice.Add(FieldValue);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(LoggingService.ConstLoggingCategory.SPIOServiceError, ex.Message + "+++++++42");
            }
            return multiChoice;
        }

        /// <summary>
        /// Returns FieldValue when it exactly matches, case-sensitively, one of the source field's
        /// choices, and null otherwise or on any error.
        /// </summary>
        private string GetChoiceObject()
        {
            string value = null;
            try
            {
                using (SPSite site = new SPSite(currentSiteId))
                {
                    using (SPSite site1 = new SPSite(srcsiteId))
                    {
                        SPWeb srcweb = site1.OpenWeb(srcWebId);
                        SPWeb destweb = site.OpenWeb(destWebId);
                        SPList sourlist = srcweb.Lists[srcListId];
                        SPFieldChoice fieldObject = (SPFieldChoice)sourlist.Fields[FieldDisplayName];
                        List<string> ch = new List<string>();
                        foreach (string itemt in fieldObject.Choices)
                        {
                            ch.Add(itemt);
                        }
                        if (ch.Contains(FieldValue))
                            value = FieldValue;
                        else
                            value = null;

                        fieldObject.RelatedField = value;
                    }
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(LoggingService.ConstLoggingCategory.SPIOServiceError, ex.Message + "+++++++43");
            }
            return value;
        }

        /// <summary>
        /// Resolves each login with EnsureUser on the destination web, which adds the user to that
        /// web if needed, and builds a user collection from the IDs and names found. If one login
        /// throws, the loop stops and only the users before it are returned.
        /// </summary>
        private SPFieldUserValueCollection GetUserObject(List<string> fieldValue)
        {
            SPFieldUserValueCollection userValues = new SPFieldUserValueCollection();
            try
            {
                using (SPSite site = new SPSite(currentSiteId))
                {
                    using (SPSite site1 = new SPSite(srcsiteId))
                    {
                        SPWeb srcweb = site1.OpenWeb(srcWebId);
                        SPWeb destweb = site.OpenWeb(destWebId);
                        destweb.AllowUnsafeUpdates = true;

                        foreach (string item in fieldValue)
                        {
                            SPUser user = destweb.EnsureUser(item);
                            userValues.Add(new SPFieldUserValue(srcweb, user.ID, user.Name));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(LoggingService.ConstLoggingCategory.SPIOServiceError, ex.Message + "+++++++44");
            }
            return userValues;
        }

        /// <summary>
        /// Turns user field text into login names, each followed by ';', by resolving every
        /// ';'-separated part with EnsureUser on the source web: "userA;userB" becomes
        /// "loginA;loginB;". If resolving throws, a single name is returned unchanged.
        /// </summary>
        private string userobject(string updateValue)
        {
            try
            {
                using (SPSite site = new SPSite(currentSiteId))
                {
                    using (SPSite site1 = new SPSite(srcsiteId))
                    {
                        SPWeb srcweb = site1.OpenWeb(srcWebId);
                        if (Enumerable.Contains(updateValue, ';'))
                        {
                            var value = updateValue.Split(';');
                            // updateValue is cleared before rebuilding, so a failure midway
                            // returns only the logins resolved so far.
                            updateValue = "";
                            foreach (var item in value)
                            {
                                updateValue = updateValue + srcweb.EnsureUser(item).LoginName + ";";
                            }
                        }
                        else
                        {
                            updateValue = srcweb.EnsureUser(updateValue).LoginName + ";";
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(LoggingService.ConstLoggingCategory.SPIOServiceError, ex.Message + "+++++++45");
            }

            return updateValue;
        }

        /// <summary>
        /// Copies Created, Modified, Editor and Author from srcitem to destitem and then, if the
        /// source list uses content approval, the moderation status. Each step sets the shared
        /// FieldValue before converting, because the helpers read it.
        /// </summary>
        private void SystemFieldsUpdate(SPListItem srcitem, SPListItem destitem)
        {
            using (SPSite site = new SPSite(currentSiteId))
            {
                using (SPSite site1 = new SPSite(srcsiteId))
                {
                    SPWeb srcweb = site1.OpenWeb(srcWebId);
                    SPWeb destweb = site.OpenWeb(destWebId);
                    try
                    {
                        SPList sourlist = srcweb.Lists[srcListId];
                        SPList destlist = destweb.Lists[destlistId];
                        // GetFieldByInternalName throws when a column is missing; the catch then
                        // logs it and every later step is skipped.
                        SPField fieldobject = sourlist.Fields.GetFieldByInternalName("Created");
                        FieldValue = fieldobject.GetFieldValueAsText(srcitem[fieldobject.InternalName]);
                        destitem[fieldobject.InternalName] = ConvertValueToFieldType(fieldobject, FieldValue, destitem);

                        fieldobject = sourlist.Fields.GetFieldByInternalName("Modified");
                        FieldValue = fieldobject.GetFieldValueAsText(srcitem[fieldobject.InternalName]);
                        destitem[fieldobject.InternalName] = ConvertValueToFieldType(fieldobject, FieldValue, destitem);

                        fieldobject = sourlist.Fields.GetFieldByInternalName("Editor");
                        FieldValue = fieldobject.GetFieldValueAsText(srcitem[fieldobject.InternalName]);
                        // User text is turned into login names, and the User case reads its value
                        // from srcitem, which is passed here instead of destitem.
                        var update = userobject(FieldValue);
                        FieldValue = update;
                        destitem[fieldobject.InternalName] = ConvertValueToFieldType(fieldobject, FieldValue, srcitem);

                        fieldobject = sourlist.Fields.GetFieldByInternalName("Author");
                        FieldValue = fieldobject.GetFieldValueAsText(srcitem[fieldobject.InternalName]);
                        update = userobject(FieldValue);
                        FieldValue = update;
                        destitem[fieldobject.InternalName] = ConvertValueToFieldType(fieldobject, FieldValue, srcitem);

                        // UpdateOverwriteVersion saves the item without a new version, keeping the
                        // Created, Modified, Author and Editor values just set.
                        destitem.UpdateOverwriteVersion();

                        //Migrates approval status
                        if (sourlist.EnableModeration)
                        {
                            if (!destlist.EnableModeration)
                            {
                                // The destination list is given the same content approval setting
                                // as the source list before its status column is written.
                                destlist.EnableModeration = true;
                                destlist.Update();
                            }
                            fieldobject = sourlist.Fields.GetFieldByInternalName("_ModerationStatus");
                            FieldValue = fieldobject.GetFieldValueAsText(srcitem[fieldobject.InternalName]);
                            destitem[fieldobject.InternalName] = ConvertValueToFieldType(fieldobject, FieldValue, destitem);
                            // SystemUpdate(false) saves the status without changing Modified or
                            // Editor and without a new version.
                            destitem.SystemUpdate(false);
                        }
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(LoggingService.ConstLoggingCategory.SPIOServiceError, ex.Message + "+++++++46");
                    }
                }
            }
        }
    }
}
