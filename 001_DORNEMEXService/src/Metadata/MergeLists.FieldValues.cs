/*
 * Converts text values read from a source SharePoint list into the objects each column type of a
 * destination list accepts, and copies an item's Created, Modified, Editor, Author and moderation
 * values across. ConvertValueToFieldType switches on the column type and hands choice,
 * multi-choice, lookup, user, number, moderation and content type values to private helpers. Most
 * helpers read the shared FieldValue member rather than a parameter, so FieldValue must hold the
 * text before conversion, as SystemFieldsUpdate sets it each time. Every helper opens the source
 * and destination sites from the shared site, web and list IDs, and most helpers log failures and
 * return an empty or default result instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Security;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Taxonomy;
using System.Linq;
using DORNEMEX.Service.Logging;


namespace DORNEMEX.Service.Metadata
{
    public partial class MergeLists
    {
        #region " Convert Value To Field Type "
        /// <summary>
        /// Syncronise Field Values Converts to match Field Type
        /// </summary>
        public object ConvertValueToFieldType(SPField field, string fieldValue, SPListItem item)
        {
            // Returns the converted value, or the raw text when the column type has no case below.
            // The method itself has no catch, so a failed cast or a null fieldValue in the user
            // and yes/no cases reaches the caller.
            using (SPSite curntSite = new SPSite(currentSiteId))
            {
                using (SPSite srcSite = new SPSite(srcsiteId))
                {
                    #region "SPSite data"
                    SPWeb srcWeb = srcSite.OpenWeb(srcWebId);
                    SPWeb curntWeb = curntSite.OpenWeb(destWebId);
                    #endregion
                    #region "local Variables"
                    // Starting with the raw text means any case that assigns nothing, and any
                    // column type not listed, returns fieldValue unchanged.
                    object obj = fieldValue;//returnObj
                    DateTime dateTime;
                    int no;
                    string numvalue;
                    double numbervalue;
                    SPFieldNumber numfld;
                    SPFieldUser userfld;
                    List<string> login;
                    SPFieldUserValueCollection userValueCollection;
                    SPFieldUserValue userResult;
                    SPList destlist;
                    SPField dest;
                    SPFieldLookup lkpVal;
                    #endregion
                    // The Number, Choice, MultiChoice, Lookup, ModStat and ContentType paths read
                    // FieldValue, not the fieldValue parameter, so the two must match for those
                    // columns.
                    switch (field.Type)
                    {
                        case SPFieldType.DateTime:
                            dateTime = DateTime.Now;
                            // When the text does not parse, obj keeps the original string and the
                            // item is left to interpret it.
                            if (DateTime.TryParse(fieldValue, out dateTime))
                            {
                                // The parsed local time is written as it is, since the list item
                                // converts local time to UTC itself.
                                obj = dateTime;
                            }
                            break;
                        // Calculated, currency and text values pass through as text with no
                        // checks.
                        case SPFieldType.Calculated:
                            obj = fieldValue;
                            break;
                        case SPFieldType.Currency:
                            obj = fieldValue;
                            break;
                        case SPFieldType.Integer:
                            // Only whole numbers convert; "12.5" or "abc" is returned as the
                            // original string.
                            if (int.TryParse(fieldValue, out no))
                                obj = no;
                            break;
                        case SPFieldType.Number:
                            // GetNumberValue may rewrite FieldValue, for example "45%" to "0.45",
                            // so the fallback parse below sees the rewritten text.
                            numvalue = GetNumberValue(field);
                            numbervalue = 0.00;
                            // GetNumberValue returns null when the text is out of the column's
                            // range or cannot be parsed. When it is out of range the column's
                            // MaximumValue is written instead, and when it cannot be parsed the
                            // column is left empty. For example, with a range of 0 to 100, "150"
                            // becomes 100.
                            if (numvalue != null)
                            {
                                numbervalue = double.Parse(numvalue);
                            }
                            else if (double.TryParse(FieldValue, out numbervalue))
                            {
                                // A value below MinimumValue also lands here, so with a range of
                                // 10 to 100 the text "5" is written as 100. A percentage that
                                // overflows works the same way: "250%" with a range of 0 to 1
                                // becomes "2.5", is out of range and is written as 1.
                                numfld = field as SPFieldNumber;
                                numbervalue = numfld.MaximumValue;
                            }
                            else
                            {
                                // Clearing obj leaves the column empty rather than writing text
                                // that could not be read as a number.
                                obj = null;
                                break;
                            }
                            obj = numbervalue;
                            break;
                        case SPFieldType.Text:
                            obj = fieldValue;
                            break;
                        case SPFieldType.User:
                            // The direct cast throws InvalidCastException if the column is not a
                            // user column, and nothing in this method catches it.
                            userfld = (SPFieldUser)field;
                            login = new List<string>();
                            // A multi-user column is recognised by its value type's name. Its
                            // value is read from the item passed in, by column Title, and not from
                            // fieldValue. Each user's login is collected. A mapped column takes
                            // its ';'-separated users from fieldValue instead.
                            if (destmappedColumns != null && mappingFieldEnable && destmappedColumns.Contains(userfld.Title))
                            {
                                // Empty parts are dropped and each login is trimmed, so "alice;
                                // bob;" gives the two logins "alice" and "bob".
                                foreach (string mappedUser in fieldValue.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                                {
                                    login.Add(mappedUser.Trim());
                                }
                            }
                            else if (userfld.FieldValueType.FullName == "Microsoft.SharePoint.SPFieldUserValueCollection")
                            {
                                // The stored item text is parsed back into a user collection
                                // through the column itself, and item[userfld.Title] must not be
                                // null here.
                                userValueCollection = (SPFieldUserValueCollection)userfld.GetFieldValue(item[userfld.Title].ToString());
                                foreach (SPFieldUserValue usr in userValueCollection)
                                {
                                    userResult = usr;

                                    login.Add(userResult.User.LoginName);

                                }
                            }
                            else if (userfld.FieldValueType.ToString() == "Microsoft.SharePoint.SPFieldUserValue")
                            {
                                userResult = (SPFieldUserValue)userfld.GetFieldValue(item[userfld.Title].ToString());

                                login.Add(userResult.User.LoginName);
                            }
                            // If no branch adds a login, the list is empty and GetUserObject
                            // returns an empty collection, which clears the column.
                            obj = GetUserObject(login);
                            break;
                        case SPFieldType.Choice:
                            // The helper checks FieldValue against the source column's choices and
                            // returns null when it is not one of them.
                            obj = GetChoiceObject();
                            break;
                        case SPFieldType.MultiChoice:
                            obj = GetMultiChoiceObject();
                            break;
                        case SPFieldType.Boolean:
                            // Only "yes" and "no", in any letter case, map to "True" and "False";
                            // other text such as "1" or "true" passes through as it is.
                            if (string.Equals(fieldValue.ToLower(), "yes"))
                            {
                                obj = "True";
                            }
                            else if (string.Equals(fieldValue.ToLower(), "no"))
                            {
                                obj = "False";
                            }
                            break;
                        case SPFieldType.AllDayEvent:
                            if (string.Equals(fieldValue.ToLower(), "yes"))
                            {
                                obj = "True";
                            }
                            else if (string.Equals(fieldValue.ToLower(), "no"))
                            {
                                obj = "False";
                            }
                            break;
                        case SPFieldType.Lookup:
                            // Sets the shared destlistId from the first entry of destlstwebid.
                            // GetContentTypeObject and SystemFieldsUpdate read destlistId later.
                            // The destination column is found by Title, and if it is not a lookup
                            // column lkpVal is null and GetLookupObject logs the error and returns
                            // an empty collection.
                            destlistId = new Guid(destlstwebid[0]);
                            destlist = curntWeb.Lists[destlistId];
                            dest = destlist.Fields.GetField(field.Title);
                            lkpVal = dest as SPFieldLookup;
                            obj = GetLookupObject(lkpVal);
                            break;
                        case SPFieldType.ModStat:
                            obj = GetModStatusObject();
                            break;
                        case SPFieldType.Computed:
                            // Only the ContentType column is converted; any other computed column
                            // returns its text unchanged.
                            if (field.InternalName == "ContentType")
                            {
                                obj = GetContentTypeObject();
                            }
                            break;
                    }
                    
                    return obj;
                }
            }
        }
        #endregion

        #region " Get Number Value "
        /// <summary>
        /// Get Number Value
        /// </summary>
        private string GetNumberValue(SPField field)
        {
            // Returns the number as text when it parses and lies within the column's range, or
            // null when it is out of range or cannot be parsed.
            string strNumValue = null;

            try
            {
                // A column that is not a number column gives null here. The exception on the next
                // line is caught below and the method returns null.
                SPFieldNumber spFldNumber = field as SPFieldNumber;
                double min = spFldNumber.MinimumValue;
                double max = spFldNumber.MaximumValue;
                // A percentage is turned into a fraction, so "45%" becomes 0.45. Only the part
                // before '%' is read, so "12.5%" becomes 0.125.
                if (FieldValue.Contains('%'))
                {
                    string[] percentageVal = FieldValue.Split('%');
                    double val = double.Parse(percentageVal[0].Trim());

                    // FieldValue itself is overwritten with the fraction, so this rewrite stays in
                    // place for every later reader of FieldValue, including the caller's fallback
                    // parse.
                    FieldValue = (val * 0.01).ToString();
                }




                double numVal = double.Parse(FieldValue.Trim());

                // Both bounds are inclusive, so with a range of 0 to 100 both 0 and 100 are
                // accepted.
                if (numVal < min || numVal > max)
                {
                    strNumValue = null;
                    LoggingService.LogError("SPIOServiceError", "Specified value is out of range");

                }
                else
                {
                    strNumValue = numVal.ToString();
                }
            }
            catch (Exception ex)
            {

                // Text such as "abc" or an empty value ends here after logging, and null is
                // returned.
                LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++38");

                
            }


            return strNumValue;
        }
        #endregion

        #region " Get ContentType Object"
        /// <summary>
        /// Get ContentType Object
        /// </summary>
        private string GetContentTypeObject()
        {
            // Finds the content type named by FieldValue. If the destination web lacks it, the
            // type and its fields are built there from the source. The type is then attached to
            // the destination list named by destlistId, and the ID of the list's copy is returned.
            string contentTypeId = "";
            try
            {
                using (SPSite destSite = new SPSite(currentSiteId))
                {
                    using (SPSite sourceSite = new SPSite(srcsiteId))
                    {
                        SPWeb srcWeb = sourceSite.OpenWeb(srcWebId);
                        SPWeb destWeb = destSite.OpenWeb(destWebId);
                        srcWeb.AllowUnsafeUpdates = true;
                        destWeb.AllowUnsafeUpdates = true;
                        SPList sourceList = srcWeb.Lists[srcListId];

                        // AvailableContentTypes also holds types inherited from parent webs, so a
                        // type defined higher in the destination site counts as present and skips
                        // the creation block.
                        SPContentType contentTypeSource = srcWeb.AvailableContentTypes[FieldValue];
                        SPContentType contentTypeDest = destWeb.AvailableContentTypes[FieldValue];

                        if (contentTypeDest == null)
                        {
                            // ContentTypeCreate is called before anything else in this branch.
                            // contentTypeDest is null at this point.
                            ContentTypeCreate(srcWeb, destWeb, contentTypeSource, contentTypeDest, contentTypeSource.Fields);
                            //Deploying the fields

                            foreach (SPFieldLink fieldLink in contentTypeSource.FieldLinks)
                            {

                                Guid fieldId = fieldLink.Id;
                                string fieldDefinition = fieldLink.SchemaXml;
                                // Field definitions are added only when the destination web cannot
                                // already see a field with that ID, so shared site columns are not
                                // added twice.
                                if (!destWeb.AvailableFields.Contains(fieldId))
                                {
                                    destWeb.Fields.AddFieldAsXml(fieldDefinition);

                                }
                            }

                            // The new type reuses the source type's ID string and name, so source
                            // and destination types carry the same ID. It is created only if no
                            // type of that name exists in destWeb.ContentTypes.
                            SPContentTypeId contentId = new SPContentTypeId(contentTypeSource.Id.ToString());
                            SPContentType contentType = destWeb.ContentTypes[contentTypeSource.Name];
                            if (contentType == null)
                            {

                                contentType = new SPContentType(contentId, destWeb.ContentTypes, contentTypeSource.Name);
                                destWeb.ContentTypes.Add(contentType);
                            }

                            foreach (SPFieldLink fieldLink in contentTypeSource.FieldLinks)
                            {
                                SPField col = destWeb.AvailableFields[fieldLink.Id];
                                SPFieldLink updColumn = new SPFieldLink(col);
                                // A link is added only if the type does not yet hold it, and the
                                // type is saved after each link, so a failure partway keeps the
                                // links added so far.
                                if (contentType.FieldLinks[updColumn.Id] == null)
                                {
                                    contentType.FieldLinks.Add(updColumn);
                                }
                                contentType.Update();
                            }

                            destWeb.Update();

                            srcWeb.Update();

                        }

                        // The lookup runs again so that a type created above is found before it is
                        // attached to the list.
                        contentTypeDest = destWeb.AvailableContentTypes[FieldValue];
                        SPList destList = destWeb.Lists[destlistId];
                        // Content types are switched on for the list and saved before a type is
                        // added to it.
                        if (!destList.ContentTypesEnabled)
                        {
                            destList.ContentTypesEnabled = true;
                            destList.Update();
                        }
                        SPContentType contentTypesDest = destList.ContentTypes[contentTypeDest.Name];
                        if (contentTypesDest == null)
                        {
                            destList.ContentTypes.Add(contentTypeDest);
                            destList.Update();
                        }
                        // The type is read back from the list's own collection so that the ID
                        // returned belongs to the list's copy.
                        SPContentType contentTypeUpd = destList.ContentTypes[contentTypeDest.Name];

                        // The ID of the content type on the destination list is returned. If any
                        // step throws, an empty string is returned instead.
                        contentTypeId = contentTypeUpd.Id.ToString();
                    }
                }
            }
            catch(Exception ex)
            {
              LoggingService.LogError("SPIOServiceError",ex.Message+"+++++++39");
            }

            return contentTypeId;
        }
        #endregion

        #region " Get Moderation Status Object"
        /// <summary>
        /// Get Moderation Value Object
        /// </summary>
        private int GetModStatusObject()
        {
            try
            {

                // Status text maps to the numbers the moderation column stores. For example,
                // "Denied" and "Rejected" both give 1. Unknown text, or a null FieldValue (whose
                // exception is caught), gives 2, the same as "pending".
                switch (FieldValue.ToLower())
                {

                    // Matching ignores letter case because the text is lowered first, so
                    // "Approved" and "APPROVED" both give 0.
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
                LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++40");
            }
            return 2;

        }
        #endregion

        #region " Get Lookup Object"
        /// <summary>
        /// Get Lookup Object
        /// </summary>
        private SPFieldLookupValueCollection GetLookupObject(SPFieldLookup lookupField)
        {
            // Turns FieldValue into lookup values by searching the lookup's target list for items
            // whose shown column equals each ';'-separated part. The result holds every match
            // found, and it is empty when nothing matches or a setup step throws.
            SPFieldLookupValueCollection result = new SPFieldLookupValueCollection();
            SPWeb sourceWeb, currentWeb;
            SPList currentList;
            SPField destFld;
            string val;
            string[] vals;
            SPFieldLookupValue lookupValue;
            SPFieldMultiChoiceValue multiChoiceValue;
            try
            {
                using (SPSite destSite = new SPSite(currentSiteId))
                {
                    using (SPSite sourceSite = new SPSite(srcsiteId))
                    {

                        #region "Source web and Destination web"

                        sourceWeb = sourceSite.OpenWeb(srcWebId);
                        currentWeb = destSite.OpenWeb(destWebId);

                        #endregion

                        #region "Source list and Destination list"

                        // The target list is found by the lookup column's LookupList GUID in the
                        // destination web, and destFld is the column the lookup shows.
                        currentList = currentWeb.Lists[new Guid(lookupField.LookupList)];
                        destFld = currentList.Fields.GetField(lookupField.LookupField);

                        #endregion

                        val = FieldValue;

                        sourceWeb.AllowUnsafeUpdates = true;

                        currentWeb.AllowUnsafeUpdates = true;

                        // Empty parts are dropped, so "Apples;;Pears" gives the two searches
                        // "Apples" and "Pears".
                        vals = val.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);

                        lookupValue = new SPFieldLookupValue();
                        multiChoiceValue = new SPFieldMultiChoiceValue();

                        foreach (var variable in vals)
                        {
                            try
                            {
                                var query = new SPQuery();
                                // RecursiveAll lets the search reach items inside folders, and
                                // each search returns at most 100 rows.
                                query.ViewAttributes = "Scope=\"RecursiveAll\"";
                                query.RowLimit = 100;
                                // Both the column name and the searched text are XML-escaped, so
                                // characters such as '<' or '&' in a value do not break the CAML
                                // query.
                                string queryCaml = string.Format("<Where><Eq><FieldRef Name='{0}'/><Value Type='Text'>{1}</Value></Eq></Where>", SecurityElement.Escape(destFld.InternalName), SecurityElement.Escape(variable.Trim()));
                                query.Query = queryCaml;
                                var items = currentList.GetItems(query);

                                if (items != null)
                                {
                                    // Every matching item is added with its own ID. Two items
                                    // sharing the text "Apples" therefore both go in, and a part
                                    // with no match adds nothing. The untrimmed part is used as
                                    // the lookup text.
                                    foreach (SPListItem data in items)
                                    {
                                        lookupValue = new SPFieldLookupValue(data.ID, variable);
                                        result.Add(lookupValue);
                                    }

                                }
                                else
                                {
                                    LoggingService.LogMessage("SPIOService", "Entered value is not valid");
                                }
                            }

                            catch (Exception ex)
                            {
                                // A failed search for one part is logged and the loop moves on to
                                // the next part.
                                LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++41");
                            }

                        }
                        return result;


                    }
                }
            }

            catch (Exception ex)
            {

                LoggingService.LogError("SPIOServiceError", ex.Message);
            }

            return result;
        } 
        #endregion

        #region " Get MultiChoice Object "
        /// <summary>
        /// Get MultiChoice Object
        /// </summary>
        private SPFieldMultiChoiceValue GetMultiChoiceObject()
        {
            // Builds a multi-choice value from FieldValue, keeping only the parts that are choices
            // of the source list's column named by FieldDisplayName. An empty value is returned
            // when nothing matches or a step throws.
            SPFieldMultiChoiceValue multiChoiceValue = new SPFieldMultiChoiceValue();
            try
            {
                using (SPSite destSite = new SPSite(currentSiteId))
                {
                    using (SPSite sourceSite = new SPSite(srcsiteId))
                    {
                        SPWeb srcWeb = sourceSite.OpenWeb(srcWebId);
                        SPWeb destWeb = destSite.OpenWeb(destWebId);
                        SPList sourceList = srcWeb.Lists[srcListId];
                        string[] result = null;
                        // The column is looked up by its display name on the source list, and the
                        // cast throws if it is not a multi-choice column. That exception is caught
                        // below.
                        SPFieldMultiChoice multiChoice = ((SPFieldMultiChoice)(sourceList.Fields[FieldDisplayName]));
                        


                        // ';' takes priority over ','. So "Red; Blue, Green" splits into "Red" and
                        // " Blue, Green", and the second part is kept only if "Blue, Green" is
                        // itself a choice.
                        if (FieldValue.Contains(';'))
                        {
                            result = FieldValue.Split(';');
                        }
                        else if (FieldValue.Contains(','))
                        {
                            result = FieldValue.Split(',');
                        }


                        List<string> itemsFields = new List<string>();
                        foreach (var fld in multiChoice.Choices)
                        {
                            itemsFields.Add(fld);
                        }


                        if (result != null)
                        {
                            foreach (var value in result)
                            {
                                // Each part is trimmed and then compared with exact,
                                // case-sensitive matching, so "red" does not match a choice "Red".
                                if (itemsFields.Contains(value.Trim()))
                                {
                                    multiChoiceValue.Add(value.Trim());
                                }
                            }
                        }
                        else
                        {
                            // With no separator the whole text is compared untrimmed, so " Red"
                            // with a leading space is dropped.
                            if (itemsFields.Contains(FieldValue))
                                multiChoiceValue.Add(FieldValue);
                        }
                        return multiChoiceValue;

                    }
                }
            }
             catch (Exception ex)
             {
                 LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++42");
         }

            return multiChoiceValue;
        }
        #endregion

        #region " Get Choice value"
        /// <summary>
        /// Get Choice value
        /// </summary>
        private string GetChoiceObject()
        {

            // Returns FieldValue when it exactly matches, letter case included, one of the choices
            // of the source column named by FieldDisplayName. Otherwise, or when a step throws, it
            // returns null.
            string itemVal = null;
            try
            {
                using (SPSite destSite = new SPSite(currentSiteId))
                {
                    using (SPSite sourceSite = new SPSite(srcsiteId))
                    {
                        SPWeb srcWeb = sourceSite.OpenWeb(srcWebId);
                        SPWeb destWeb = destSite.OpenWeb(destWebId);
                        SPList sourceList = srcWeb.Lists[srcListId];

                        SPFieldChoice singleChoice = ((SPFieldChoice)(sourceList.Fields[FieldDisplayName]));
                        List<string> itemfieldval = new List<string>();
                        foreach (var fld in singleChoice.Choices)
                        {
                            itemfieldval.Add(fld);
                        }
                        if (itemfieldval.Contains(FieldValue))
                            itemVal = FieldValue;
                        else
                            itemVal = null;
                        // RelatedField is set only on the source column object held in memory.
                        singleChoice.RelatedField = itemVal;




                    }
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++43");
            }
            return itemVal;
        }
        #endregion

        #region "Get User Object"
        /// <summary>
        /// Get User Object
        /// </summary>
        private SPFieldUserValueCollection GetUserObject(List<string> fieldValue)
        {

            // Resolves each login through the destination web and returns them as a user value
            // collection. An empty list gives an empty collection.
            SPFieldUserValueCollection userValueCollections = new SPFieldUserValueCollection();
            try
            {

                using (SPSite destSite = new SPSite(currentSiteId))
                {
                    using (SPSite sourceSite = new SPSite(srcsiteId))
                    {

                        SPWeb srcWeb = sourceSite.OpenWeb(srcWebId);
                        SPWeb destWeb = destSite.OpenWeb(destWebId);

                        destWeb.AllowUnsafeUpdates = true;

                        foreach (string spUser in fieldValue)
                        {
                            // EnsureUser adds the login to the destination web when it is not
                            // already a user there, and throws for a name it cannot resolve.
                            SPUser user = destWeb.EnsureUser(spUser);
                            // The value pairs the destination user's ID and name with the source
                            // web object.
                            userValueCollections.Add(new SPFieldUserValue(srcWeb, user.ID, user.Name));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // When one login fails, the loop stops and the collection holds only the users
                // resolved before it.
                LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++44");
            }
            return userValueCollections;
        }
        #endregion

        #region " Get User object For userside columns"
        /// <summary>
        /// Get User object For userside columns
        /// </summary>
        private string userobject(string updateValue)
        {
            // Resolves one or more ';'-separated names through the source web and returns their
            // login names, each followed by ';'.
            try
            {

                using (SPSite destSite = new SPSite(currentSiteId))
                {
                    using (SPSite sourceSite = new SPSite(srcsiteId))
                    {

                        SPWeb srcWeb = sourceSite.OpenWeb(srcWebId);


                        if (updateValue.Contains(';'))
                        {
                            // "alice;bob" becomes "loginA;loginB;". A trailing ';' leaves an empty
                            // part that is also passed to EnsureUser.
                            string[] users = updateValue.Split(';');
                            updateValue = "";
                            foreach (string user in users)
                            {
                                updateValue = updateValue + srcWeb.EnsureUser(user).LoginName + ";";

                            }



                        }
                        else
                        {
                            // A single name still gets a trailing ';', so "alice" becomes
                            // "loginA;".
                            updateValue = srcWeb.EnsureUser(updateValue).LoginName + ";";

                        }



                    }

                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++45");

            }
            // If EnsureUser throws partway through the loop, the partly built string is returned.
            // If it throws for a single name, the name comes back unchanged.
            return updateValue;
        }
        #endregion

        #region " Updating system fields"
        /// <summary>
        /// updating System Fields
        /// </summary>
        private void SystemFieldsUpdate(SPListItem srcitem, SPListItem destitem)
        {

            // Copies Created, Modified, Editor and Author from srcitem to destitem in that order,
            // then saves without a new version. When both lists use moderation, it also copies the
            // approval status and saves a second time.
            using (SPSite destSite = new SPSite(currentSiteId))
            {
                using (SPSite sourceSite = new SPSite(srcsiteId))
                {
                    SPWeb srcWeb = sourceSite.OpenWeb(srcWebId);
                    SPWeb destWeb = destSite.OpenWeb(destWebId);

                    try
                    {
                        SPList src = srcWeb.Lists[srcListId];
                        SPList dest = destWeb.Lists[destlistId];

                        {

                            // For each system column, a mapped column that has mapping enabled
                            // takes MappingValue; every other column takes the source item's
                            // display text. The text is placed in FieldValue so that helpers
                            // reading FieldValue see the same value.
                            SPField crdFld = src.Fields.GetFieldByInternalName("Created");
                            
                            {
                                if(destmappedColumns!=null)
                                {
                                    if (destmappedColumns.Contains(crdFld.Title) && mappingFieldEnable)
                                    {
                                        FieldValue = MappingValue;

                                    }
                                    else
                                    {
                                        FieldValue = crdFld.GetFieldValueAsText(srcitem[crdFld.InternalName]);
                                    }
                                }
                                else
                                {
                                    FieldValue = crdFld.GetFieldValueAsText(srcitem[crdFld.InternalName]);
                                }
                            }
                            
                            // Created and Modified are date columns, so the item argument is not
                            // read; the DateTime case only parses the text.
                            destitem[crdFld.InternalName] = ConvertValueToFieldType(crdFld, FieldValue, destitem);

                            //Modified
                            {

                                SPField modFld = src.Fields.GetFieldByInternalName("Modified");
                                
                                {
                                    if (destmappedColumns != null)
                                    {
                                        if (destmappedColumns.Contains(modFld.Title) && mappingFieldEnable)
                                        {
                                            FieldValue = MappingValue;

                                        }
                                        else
                                        {
                                            FieldValue = modFld.GetFieldValueAsText(srcitem[modFld.InternalName]);
                                        }
                                    }
                                    else
                                    {
                                        FieldValue = modFld.GetFieldValueAsText(srcitem[modFld.InternalName]);
                                    }
                                }
                                
                                destitem[modFld.InternalName] = ConvertValueToFieldType(modFld, FieldValue, destitem);

                                //Editor
                                {

                                    SPField modByFld = src.Fields.GetFieldByInternalName("Editor");
                                    
                                    {
                                        if (destmappedColumns != null)
                                        {
                                            if (destmappedColumns.Contains(modByFld.Title) && mappingFieldEnable)
                                            {
                                                FieldValue = MappingValue;

                                            }
                                            else
                                            {
                                                FieldValue = modByFld.GetFieldValueAsText(srcitem[modByFld.InternalName]);

                                                // Editor and Author text is resolved to login names
                                                // through the source web before conversion.
                                                string userResult = userobject(FieldValue);
                                                FieldValue = userResult;
                                            }
                                        }
                                        else
                                        {
                                            FieldValue = modByFld.GetFieldValueAsText(srcitem[modByFld.InternalName]);

                                            string userResult = userobject(FieldValue);
                                            FieldValue = userResult;
                                        }
                                    }


                                    // srcitem is passed rather than destitem because the unmapped
                                    // User case reads the value from the item it is given, by
                                    // column Title.
                                    destitem[modByFld.InternalName] = ConvertValueToFieldType(modByFld, FieldValue, srcitem);

                                    //Created By
                                    {
                                        SPField crdByFld = src.Fields.GetFieldByInternalName("Author");
                                        
                                        {
                                            if (destmappedColumns != null)
                                            {
                                                if (destmappedColumns.Contains(crdByFld.Title) && mappingFieldEnable)
                                                {
                                                    FieldValue = MappingValue;

                                                }
                                                else
                                                {
                                                    FieldValue = crdByFld.GetFieldValueAsText(srcitem[crdByFld.InternalName]);

                                                    string userResult = userobject(FieldValue);
                                                    FieldValue = userResult;
                                                }
                                            }
                                            else
                                            {
                                                FieldValue = crdByFld.GetFieldValueAsText(srcitem[crdByFld.InternalName]);

                                                string userResult = userobject(FieldValue);
                                                FieldValue = userResult;
                                            }
                                        }

                                        destitem[crdByFld.InternalName] = ConvertValueToFieldType(crdByFld, FieldValue, srcitem);
                                        // UpdateOverwriteVersion saves the four values onto the
                                        // current version without adding a new one.
                                        destitem.UpdateOverwriteVersion();

                                        // Moderation status is copied only when both the source
                                        // and destination lists have moderation turned on.
                                        if (src.EnableModeration && dest.EnableModeration)
                                        {
                                            SPField moderationField = src.Fields.GetFieldByInternalName("_ModerationStatus");
                                            if (destmappedColumns != null)
                                            {
                                                if (destmappedColumns.Contains(moderationField.Title) && mappingFieldEnable)
                                                {
                                                    FieldValue = MappingValue;

                                                }
                                                else
                                                {
                                                    FieldValue = moderationField.GetFieldValueAsText(srcitem[moderationField.InternalName]);
                                                }
                                            }
                                            else
                                            {
                                                FieldValue = moderationField.GetFieldValueAsText(srcitem[moderationField.InternalName]);
                                            }

                                            destitem[moderationField.InternalName] = ConvertValueToFieldType(moderationField, FieldValue, destitem);
                                            // SystemUpdate(false) saves the status without
                                            // changing Modified or Editor and without a new
                                            // version, so the dates and users written above stay
                                            // in place.
                                            destitem.SystemUpdate(false);
                                        }
                                    }

                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure stops the remaining columns and saves, and is logged here
                        // instead of reaching the caller.
                        LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++46");
                    }
                }
            }
        }
        #endregion

    }

}
