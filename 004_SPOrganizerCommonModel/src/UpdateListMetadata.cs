/*
 * Applies one metadata value to one field of a SharePoint list in the current web. It can create
 * the field from another list's definition, make the value the field default, and write it onto
 * every existing item. UpdateMetadata drives the work: it pages through items 1000 at a time,
 * converts FieldValue for the field's type through ConvertValueToFieldType, saves each item, and
 * records success or failure through the service proxy's action, audit-object and audit-detail
 * entries. The moderation-status, content-type and taxonomy conversions walk and save the whole
 * list themselves. Public fields such as old, itemValue, url and Definition carry per-item state
 * between UpdateMetadata and the helpers. Nested classes give XML-serializable shapes for business
 * data details.
 */
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.Taxonomy;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.WebPartPages;
using DORNEMEX.Service;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Configuration;
using System.Xml.Serialization;
using System.IO;
using System.Threading;


namespace SPOrganizer.Common.Model
{
    public partial class UpdateListMetadata
    {
        /// <summary>
        /// When true, UpdateMetadata writes FieldValue onto every item of the list, including items
        /// inside folders, since the queries use recursive scope.
        /// </summary>
        public bool IsValueUpdateToExistingItems { get; set; }

        /// <summary>
        /// Chooses how each changed item is saved: true calls Update, which adds a version, and
        /// false calls UpdateOverwriteVersion, which replaces the current version. The content-type
        /// path always uses UpdateOverwriteVersion, whatever this holds.
        /// </summary>
        public bool HasCreateNewVersion { get; set; }

        /// <summary>
        /// ID of the target list. UpdateMetadata and ConvertValueToFieldType find it by scanning
        /// the context web's lists; the other helpers index Lists by it on a web they open
        /// themselves.
        /// </summary>
        public Guid ListGuid { get; set; }

        /// <summary>
        /// When true, FieldValue becomes the field's default value before any items are touched. A
        /// failure there is logged and the rest of UpdateMetadata still runs.
        /// </summary>
        public bool HasSetMetadataValuetoDefault { get; set; }

        /// <summary>
        /// When true and the list has no field with the name in FieldDispalyName, CreatefieldInList
        /// copies the field definition from another list in the same web.
        /// </summary>
        public bool HasCreatedFieldNotExists { get; set; }

        /// <summary>
        /// The new value as text. Its format depends on the field type: lookups, users and
        /// multi-value taxonomy split it on ';', and multi-choice splits on ';' or else ','. Number
        /// and currency parse it as a double, and content type and moderation status treat it as a
        /// name.
        /// </summary>
        public string FieldValue { get; set; }

        /// <summary>
        /// Name used both for the ContainsField checks and as the key for every Fields indexer
        /// lookup in this class.
        /// </summary>
        public string FieldDispalyName { get; set; }

        /// <summary>
        /// Passed to GetPropertyID together with FieldValue when a Business Data field is
        /// converted.
        /// </summary>
        public string FilterValue { get; set; }

        public virtual string LookupValue { get; set; }

        /// <summary>
        /// Holds the key that propertyKey returns after calling GetPropertyID.
        /// </summary>
        public string proKey { get; set; }

        /// <summary>
        /// Service proxy created when the object is constructed. Every audit call in this class
        /// goes through it.
        /// </summary>
        DORNEMEXServiceApplicationProxy proxy = DORNEMEXServiceClient.GetProxy();

        /// <summary>
        /// Passed to AddFieldAsXml as its add-to-default-view argument when a missing field is
        /// copied into the list.
        /// </summary>
        public bool IsAddNewFieldToDefaultView { get; set; }

        public string secfield { get; set; }

        public string secondaryfldValues { get; set; }

        public string[] secondaryfldnames;

        public List<string> secfldValues;

        /// <summary>
        /// XML text of a one-row DataTable holding root web title, list, field and new value. It is
        /// rebuilt for each item and passed as the definition of every action entry.
        /// </summary>
        public string Definition;
        public string remarks;
        /// <summary>
        /// Message prefix naming the field, list and value. On failure ex.Message is appended
        /// before it is logged.
        /// </summary>
        public string exception;
        /// <summary>
        /// Display text of the item's current value for the field. It is sent as the previous value
        /// in audit details, and the Number conversion falls back to it.
        /// </summary>
        public string old;
        /// <summary>
        /// Absolute item URL made from the site URL and the item's relative Url, used in
        /// audit-object entries.
        /// </summary>
        public string url;
        /// <summary>
        /// Raw stored value of the field as a string. The Currency conversion falls back to it when
        /// the new value is out of range.
        /// </summary>
        public string itemValue;
        public string itemDisplayName;

        /// <summary>
        /// Runs the configured steps in order: create the missing field, set its default, then
        /// rewrite existing items. The list is updated at the end. If no list in the context web
        /// has ListGuid, the method does nothing.
        /// </summary>
        public void UpdateMetadata()
        {
            // The context web belongs to the current request, so it is not disposed here.
            SPWeb ParentWeb = SPContext.Current.Web;

            // A linear search with FirstOrDefault, so an unknown GUID yields null instead of an
            // exception.
            SPList List = ParentWeb.Lists.OfType<SPList>().FirstOrDefault(item => item.ID == ListGuid);

            if (List != null)
            {
                // Field creation comes first so that the default-value and item-update steps can
                // find the field.
                if (!List.Fields.ContainsField(FieldDispalyName))
                {
                    if (HasCreatedFieldNotExists)
                    {
                        CreatefieldInList(List);
                    }
                }
                if (HasSetMetadataValuetoDefault)
                {
                    try
                    {
                        // The Fields indexer throws when no field has this name; the catch below
                        // turns that into a logged error.
                        SPField field = List.Fields[FieldDispalyName];
                        field.DefaultValue = FieldValue;
                        // Update(true) pushes the changed default on to lists that use this field,
                        // as well as saving the field itself.
                        field.Update(true);
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(LoggingCategory.Configuration, ex.Message);
                    }
                }
                if (IsValueUpdateToExistingItems)
                {
                    // The query walks every item in every folder (recursive scope), bypasses the
                    // list view threshold through the throttle override, and reads 1000 rows per
                    // page.
                    SPQuery OSPQuery = new SPQuery();
                    OSPQuery.ViewAttributes = "Scope=\"Recursive\"";
                    OSPQuery.QueryThrottleMode = SPQueryThrottleOption.Override;
                    OSPQuery.RowLimit = 1000;
                    // This lookup sits before the try below, so a missing field ends
                    // UpdateMetadata with an exception instead of a logged error.
                    SPField field = List.Fields[FieldDispalyName];
                    if (field != null)
                    {
                        #region condition
                        try
                        {
                            // Pages through the list. ListItemCollectionPosition is null after the
                            // last page, and it stays null if the first page is empty, so the loop
                            // stops in both cases.
                            do
                            {
                                SPListItemCollection itemCollection = List.GetItems(OSPQuery);
                                foreach (SPListItem item in itemCollection)
                                {
                                    try
                                    {
                                        SPListItem updateItem = ParentWeb.Lists[List.Title].GetItemByIdSelectedFields(item.ID, new string[] { field.InternalName });
                                        itemDisplayName = item.DisplayName;
                                        // An item in the Approved state is first moved to Pending
                                        // and saved without a new version, before its field value
                                        // is changed.
                                        SPModerationInformation _ModerationInfo = item.ModerationInformation;
                                        if (_ModerationInfo != null)
                                        {
                                            SPModerationStatusType status = _ModerationInfo.Status;
                                            if (status == SPModerationStatusType.Approved)
                                            {
                                                _ModerationInfo.Status = SPModerationStatusType.Pending;
                                                item.UpdateOverwriteVersion();
                                            }
                                        }
                                        // The current value is captured before conversion because
                                        // ConvertValueToFieldType reads old and itemValue when a
                                        // number or currency is out of range.
                                        old = field.GetFieldValueAsText(item[field.InternalName]);
                                        // An empty display text sets itemValue to the empty string
                                        // instead of calling ToString on the raw value.
                                        if (old != "")
                                        { itemValue = item[field.InternalName].ToString(); }
                                        else { itemValue = old; }
                                        remarks = "updating " + field.InternalName + " field in " + List.Title + " list in web as " + FieldValue;
                                        exception = "updating " + field.InternalName + " field in " + List.Title + " list as " + FieldValue;
                                        url = SPContext.Current.Site.Url + "/" + item.Url;
                                        // Serializes a one-row table for the audit definition. For
                                        // example, list "Docs", field "Dept" and value "HR" give
                                        // an XML document whose RootWeb element holds those three
                                        // values plus the root web title.
                                        StringWriter writer = new StringWriter();
                                        DataTable dt = new DataTable("RootWeb");
                                        dt.Columns.Add("Parent Web");
                                        dt.Columns.Add("List");
                                        dt.Columns.Add("Field");
                                        dt.Columns.Add("Updated Value");
                                        DataRow row = dt.NewRow();
                                        row["Parent Web"] = SPContext.Current.Site.RootWeb.Title;
                                        row["List"] = List.Title;
                                        row["Field"] = field.InternalName;
                                        row["Updated Value"] = FieldValue;
                                        dt.Rows.Add(row);
                                        dt.WriteXml(writer);
                                        Definition = writer.ToString();
                                        // For the moderation-status, content-type and taxonomy
                                        // types, the conversion walks and saves the whole list
                                        // itself each time it runs. Because this line runs once
                                        // per item, those passes repeat for every item.
                                        item[field.Id] = ConvertValueToFieldType(field, FieldValue);
                                        // Invalid (managed terms) columns other than Business
                                        // Data, ModStat and Computed columns
                                        // are written by their own helpers, so the item is not
                                        // saved here. The success audit entries below are still
                                        // written for them.
                                        if ((field.Type != SPFieldType.Invalid || field.TypeAsString == "BusinessData") && field.Type != SPFieldType.ModStat && field.Type != SPFieldType.Computed)
                                        {
                                            if (HasCreateNewVersion)
                                            {
                                                item.Update();
                                            }
                                            else
                                            {
                                                item.UpdateOverwriteVersion();
                                            }
                                        }
                                        // Success is recorded in three parts: an action entry with
                                        // the definition XML, an audit-object entry for the item,
                                        // and an audit-detail entry giving the old and new values.
                                        proxy.AddActionEntry(OrganizerConstants.METADATATEMPLATEMANAGEMENT, Definition, ParentWeb.CurrentUser.LoginName.ToString(), DateTime.UtcNow, OrganizerConstants.SUCCESS, OrganizerConstants.SEVERITY_HIGH);
                                        proxy.AddAuditObjectEntry(item.DisplayName, List.Title, OrganizerConstants.ADDODIFY, url);
                                        proxy.AddAuditDetailsEntry(field.InternalName, old, FieldValue, DateTime.UtcNow, OrganizerConstants.SUCCESS, OrganizerConstants.SEVERITY_HIGH);
                                    }
                                    catch (SPQueryThrottledException ex)
                                    {
                                        // A throttled query sends the user to the SharePoint error
                                        // page with the exception message.
                                        SPUtility.TransferToErrorPage(ex.Message);
                                    }
                                    catch (TimeoutException ex)
                                    {
                                        LoggingService.LogError(LoggingCategory.Configuration, ex.Message);
                                    }
                                    catch (ThreadAbortException ex)
                                    {
                                        // The runtime rethrows a ThreadAbortException when its
                                        // catch block ends, so logging it here does not stop the
                                        // abort.
                                        LoggingService.LogError(LoggingCategory.Configuration, ex.Message);
                                    }
                                    catch (Exception ex)
                                    {
                                        // Any other failure is logged and audited as critical, and
                                        // the loop then moves on to the next item.
                                        exception = exception + " and the exception is " + ex.Message;
                                        LoggingService.LogError(LoggingCategory.Configuration, exception);
                                        proxy.AddActionEntry(OrganizerConstants.METADATATEMPLATEMANAGEMENT, Definition, ParentWeb.CurrentUser.LoginName.ToString(), DateTime.UtcNow, ex.Message, OrganizerConstants.SEVERITY_CRITICAL);
                                        proxy.AddAuditObjectEntry(itemDisplayName, List.Title, OrganizerConstants.FAILURE, url);
                                        proxy.AddAuditDetailsEntry(field.InternalName, old, FieldValue, DateTime.UtcNow, ex.Message, OrganizerConstants.SEVERITY_CRITICAL);
                                    }
                                    // Runs after each item but stores the same page position each
                                    // time; the do-while test reads it once the page is done.
                                    OSPQuery.ListItemCollectionPosition = itemCollection.ListItemCollectionPosition;
                                }
                            }
                            while (OSPQuery.ListItemCollectionPosition != null);
                        }
                        catch (SPQueryThrottledException ex)
                        {
                            SPUtility.TransferToErrorPage(ex.Message);
                        }
                        catch (TimeoutException ex)
                        {
                            LoggingService.LogError(LoggingCategory.Configuration, ex.Message);
                        }
                        catch (ThreadAbortException ex)
                        {
                            LoggingService.LogError(LoggingCategory.Configuration, ex.Message);
                        }
                        catch (Exception ex)
                        {
                            exception = exception + " and the exception is " + ex.Message;
                            LoggingService.LogError(LoggingCategory.Configuration, exception);
                        }
                        #endregion
                    }
                }
                // Runs whenever the list was found, even if none of the steps was enabled.
                List.Update();
            }
        }

        #region Convert value to the specified fieldtype based on the field

        /// <summary>
        /// Turns the text value into the object the field type expects. Types not listed, and
        /// parses that fail, return the input string unchanged. Only the DateTime, Integer, Boolean
        /// and default cases read the value parameter; the other helpers read FieldValue, old or
        /// itemValue directly.
        /// </summary>
        public object ConvertValueToFieldType(SPField field, string value)
        {
            SPWeb ParentWeb = SPContext.Current.Web;
            object convertedValue = value;
            switch (field.Type)
            {
                // User values come from FieldValue as ';'-separated login names, not from the
                // value parameter.
                case SPFieldType.User:
                    convertedValue = GetUserValues();
                    break;
                case SPFieldType.DateTime:
                    DateTime temp;
                    // Parsing uses the current culture, so a value such as "03/04/2024" is read
                    // according to the server's date order.
                    if (DateTime.TryParse(value, out temp))
                        convertedValue = temp;
                    break;
                case SPFieldType.Integer:
                    int number;
                    if (int.TryParse(value, out number))
                        convertedValue = number;
                    break;
                case SPFieldType.Number:
                    // GetNumberValue returns null when FieldValue lies outside the field's minimum
                    // and maximum. The existing display text old is then parsed instead, which
                    // keeps the current value. For example, with range 0 to 10, "12" falls back to
                    // an old of "5" and gives 5.0. An empty old makes double.Parse throw, and the
                    // caller's catch logs it.
                    string strNumberValues = GetNumberValue(field);
                    double dNumberValues = 0;
                    if (strNumberValues != null)
                    {
                        dNumberValues = double.Parse(strNumberValues);
                    }
                    else
                    {
                        dNumberValues = double.Parse(old);
                    }
                    convertedValue = dNumberValues;
                    break;
                case SPFieldType.Currency:
                    // Same range check as Number, but the fallback parses itemValue, the raw
                    // stored value, and not the display text.
                    string strCurrencyValues = GetCurrencyValue(field);
                    double dCurrencyValues = 0;
                    if (strCurrencyValues != null)
                    {
                        dCurrencyValues = double.Parse(strCurrencyValues);
                    }
                    else
                    {
                        dCurrencyValues = double.Parse(itemValue);
                    }
                    convertedValue = dCurrencyValues;
                    break;
                case SPFieldType.Lookup:
                    SPFieldLookup lookupField = field as SPFieldLookup;
                    // Builds a lookup value collection from the ';'-separated names in FieldValue,
                    // matched against the lookup list.
                    convertedValue = GetLookupValues(lookupField);
                    break;
                case SPFieldType.Computed:
                    // Only the content type column is handled. ContentTypeUpdate changes every
                    // matching item, and the returned value stays the input string.
                    if (field.InternalName == OrganizerConstants.CONTENTTYPE)
                    {
                        ContentTypeUpdate();
                    }
                    break;
                case SPFieldType.Invalid:
                    // Business Data and the two taxonomy cases are checked by TypeAsString. Only
                    // Business Data returns a value to assign. The single and multi helpers set and save every item
                    // themselves, and any other Invalid type yields null.
                    if (field.TypeAsString == "BusinessData")
                    {
                        convertedValue = propertyKey();
                    }
                    else if (string.Equals(field.TypeAsString, OrganizerConstants.TAXONOMYSINGLE))
                    {
                        GetTaxonomyFieldValueSingle();
                    }
                    else if (string.Equals(field.TypeAsString, OrganizerConstants.TAXONOMYMULTI))
                    {
                        GetTaxonomyFieldValueMulti();
                    }
                    else
                    {
                        // Any other Invalid field type returns null, and UpdateMetadata does not
                        // save the item for it.
                        convertedValue = null;
                    }
                    break;
                case SPFieldType.Choice:
                    convertedValue = GetChoiceValue();
                    break;
                case SPFieldType.MultiChoice:
                    convertedValue = GetMultiChoiceValue();
                    break;
                case SPFieldType.Boolean:
                    // The input is lowercased and compared with the YES and NO constants, which
                    // are mapped to the ONE and ZERO constants. Any other text is returned
                    // unchanged.
                    if (string.Equals(value.ToLower(), OrganizerConstants.YES))
                    {
                        convertedValue = OrganizerConstants.ONE;
                    }
                    else if (string.Equals(value.ToLower(), OrganizerConstants.NO))
                    {
                        convertedValue = OrganizerConstants.ZERO;
                    }
                    break;
                case SPFieldType.ModStat:
                    // Moderation status is changed by walking the whole list here and not by
                    // assigning a column value. The last status matched becomes the return value,
                    // as an int.
                    SPList List = ParentWeb.Lists.OfType<SPList>().FirstOrDefault(item => item.ID == ListGuid);
                    SPQuery OSPQuery = new SPQuery();
                    OSPQuery.ViewAttributes = "Scope=\"Recursive\"";
                    OSPQuery.QueryThrottleMode = SPQueryThrottleOption.Override;
                    OSPQuery.RowLimit = 1000;
                    SPField field1 = List.Fields[FieldDispalyName];
                    do
                    {
                        SPListItemCollection itemCollection = List.GetItems(OSPQuery);
                        foreach (SPListItem item in itemCollection)
                        {
                            try
                            {

                                remarks = "updating " + field1.InternalName + " field in " + List.Title + " list in web as " + FieldValue;
                                exception = "updating " + field1.InternalName + " field in " + List.Title + " list as " + FieldValue;
                                url = SPContext.Current.Site.Url + "/" + item.Url;
                                StringWriter writer = new StringWriter();
                                DataTable dt = new DataTable("RootWeb");
                                dt.Columns.Add("Parent Web");
                                dt.Columns.Add("List");
                                dt.Columns.Add("Field");
                                dt.Columns.Add("Updated Value");
                                DataRow row = dt.NewRow();
                                row["Parent Web"] = SPContext.Current.Site.RootWeb.Title;
                                row["List"] = List.Title;
                                row["Field"] = field1.InternalName;
                                row["Updated Value"] = FieldValue;
                                dt.Rows.Add(row);
                                dt.WriteXml(writer);
                                Definition = writer.ToString();
                                // As in the other paths, an Approved item is set to Pending and
                                // saved first. With FieldValue "Approved", the item is then set
                                // back to Approved and saved again.
                                SPModerationInformation _ModerationInfo = item.ModerationInformation;
                                if (_ModerationInfo != null)
                                {
                                    SPModerationStatusType status = _ModerationInfo.Status;
                                    if (status == SPModerationStatusType.Approved)
                                    { 
                                        _ModerationInfo.Status = SPModerationStatusType.Pending;
                                        item.UpdateOverwriteVersion();
                                    }
                                }

                                // Status names are compared with FieldValue case-insensitively, so
                                // "denied" selects Denied. A value matching none of the five names
                                // leaves only the Pending reset in place.
                                if (string.Equals(FieldValue, SPModerationStatusType.Approved.ToString(), StringComparison.InvariantCultureIgnoreCase))
                                {
                                    _ModerationInfo.Status = SPModerationStatusType.Approved;
                                    convertedValue = (int)SPModerationStatusType.Approved;
                                    item.UpdateOverwriteVersion();
                                }
                                else if (string.Equals(FieldValue, SPModerationStatusType.Denied.ToString(), StringComparison.InvariantCultureIgnoreCase))
                                {
                                    _ModerationInfo.Status = SPModerationStatusType.Denied;
                                    convertedValue = (int)SPModerationStatusType.Denied;
                                    item.UpdateOverwriteVersion();
                                }
                                else if (string.Equals(FieldValue, SPModerationStatusType.Draft.ToString(), StringComparison.InvariantCultureIgnoreCase))
                                {
                                    _ModerationInfo.Status = SPModerationStatusType.Draft;
                                    convertedValue = (int)SPModerationStatusType.Draft;
                                    item.UpdateOverwriteVersion();
                                }
                                else if (string.Equals(FieldValue, SPModerationStatusType.Pending.ToString(), StringComparison.InvariantCultureIgnoreCase))
                                {
                                    _ModerationInfo.Status = SPModerationStatusType.Pending;
                                    convertedValue = (int)SPModerationStatusType.Pending;
                                    item.UpdateOverwriteVersion();
                                }
                                else if (string.Equals(FieldValue, SPModerationStatusType.Scheduled.ToString(), StringComparison.InvariantCultureIgnoreCase))
                                {
                                    _ModerationInfo.Status = SPModerationStatusType.Scheduled;
                                    convertedValue = (int)SPModerationStatusType.Scheduled;
                                    item.UpdateOverwriteVersion();
                                }

                            }
                            catch (SPQueryThrottledException ex)
                            {
                                SPUtility.TransferToErrorPage(ex.Message);
                            }
                            catch (TimeoutException ex)
                            {
                                LoggingService.LogError(LoggingCategory.Configuration, ex.Message);
                            }
                            catch (ThreadAbortException ex)
                            {
                                LoggingService.LogError(LoggingCategory.Configuration, ex.Message);
                            }
                            catch (Exception ex)
                            {
                                exception = exception + " and the exception is " + ex.Message;
                                LoggingService.LogError(LoggingCategory.Configuration, exception);
                                proxy.AddActionEntry(OrganizerConstants.METADATATEMPLATEMANAGEMENT, Definition, ParentWeb.CurrentUser.LoginName.ToString(), DateTime.UtcNow, ex.Message, OrganizerConstants.SEVERITY_CRITICAL);
                                proxy.AddAuditObjectEntry(itemDisplayName, List.Title, OrganizerConstants.FAILURE, url);
                                proxy.AddAuditDetailsEntry(field1.InternalName, old, FieldValue, DateTime.UtcNow, ex.Message, OrganizerConstants.SEVERITY_CRITICAL);
                            }
                        }
                        // Unlike UpdateMetadata, the page position is taken once per page, after
                        // the foreach.
                        OSPQuery.ListItemCollectionPosition = itemCollection.ListItemCollectionPosition;
                    }
                    while (OSPQuery.ListItemCollectionPosition != null);
                    break;
                default:
                    break;
            }
            return convertedValue;
        }
        #endregion

        #region GetLookupValues
        /// <summary>
        /// Splits FieldValue on ';', dropping empty entries. Each entry is queried against the
        /// lookup list's target field, and every match adds the matching item's ID paired with the
        /// entry text. For example, "HR;IT" with one match each gives two lookup values, and an
        /// entry with no match adds nothing.
        /// </summary>
        private SPFieldLookupValueCollection GetLookupValues(SPFieldLookup lookupField)
        {
            SPWeb ParentWeb = SPContext.Current.Web;
            // The lookup field stores its source list's ID as a string, so it is parsed into a
            // Guid to index the web's lists.
            SPList lookupList = ParentWeb.Lists[new Guid(lookupField.LookupList)];
            SPField lookupTarget = lookupList.Fields[lookupField.LookupField];
            string lookupText = FieldValue;
            ParentWeb.AllowUnsafeUpdates = true;
            string[] lookupValues = lookupText.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
            SPFieldLookupValue lookupValue = new SPFieldLookupValue();
            SPFieldLookupValueCollection lookupCollection = new SPFieldLookupValueCollection();
            foreach (string value in lookupValues)
            {
                SPQuery OSPQuery = new SPQuery();
                OSPQuery.ViewAttributes = "Scope=\"Recursive\"";
                // At most 100 matching items are read for each entered value.
                OSPQuery.RowLimit = 100;
                // Each value is XML-escaped before it goes into the CAML template, so characters
                // such as '&' or '<' cannot break the query text.
                string camlQuery = string.Format(OrganizerConstants.LOOKUPQUERY, lookupTarget.InternalName, System.Security.SecurityElement.Escape(value));
                OSPQuery.Query = camlQuery;
                SPListItemCollection items = lookupList.GetItems(OSPQuery);
                if (items != null)
                {
                    foreach (SPListItem item in items)
                    {
                        lookupValue = new SPFieldLookupValue(item.ID, value);
                        lookupCollection.Add(lookupValue);
                    }
                }
                else
                {
                    LoggingService.LogMessage(LoggingCategory.Configuration, OrganizerConstants.LOOKUPITEMNOTFOUND);
                }
            }
            return lookupCollection;
        }
        #endregion

            #region CreatefieldInList
        /// <summary>
        /// Copies a field with the same name from the first non-application document library or
        /// generic list in the web that already has it. When no such list exists, nothing is added.
        /// </summary>
        private void CreatefieldInList(SPList desList)
        {
            SPWeb ParentWeb = SPContext.Current.Web;

            try
            {
                // The destination list is not among these lists, because this method is only
                // called when that list lacks the field.
                IEnumerable<SPList> lists = ParentWeb.Lists.OfType<SPList>()
                        .Where(lst => !lst.IsApplicationList &&
                          (lst.BaseType == SPBaseType.DocumentLibrary ||
                           lst.BaseType == SPBaseType.GenericList) &&
                          lst.Fields.ContainsField(FieldDispalyName));
                SPList list = lists.FirstOrDefault();
                if (list != null)
                {
                    SPField sField = list.Fields.ContainsField(FieldDispalyName) ? list.Fields[FieldDispalyName] : null;

                    if (sField != null)
                    {
                        // The source field's full schema XML is reused, so the new field keeps its
                        // internal name, type and settings.
                        desList.Fields.AddFieldAsXml(sField.SchemaXml, IsAddNewFieldToDefaultView, SPAddFieldOptions.AddFieldToDefaultView);
                    }
                }
            }
            finally
            {
                // ParentWeb is the context web here, so the check leaves it undisposed; SharePoint
                // owns that object.
                if (ParentWeb != null && ParentWeb != SPContext.Current.Web)
                    ParentWeb.Dispose();
            }
        }
        #endregion

        #region GetUserValues
        /// <summary>
        /// Resolves the ';'-separated login names in FieldValue against all users of the web. Each
        /// user found becomes a user value holding its ID and name, and names that match no user
        /// are left out of the result.
        /// </summary>
        private SPFieldUserValueCollection GetUserValues()
        {
            SPWeb ParentWeb = SPContext.Current.Web;
            ParentWeb.AllowUnsafeUpdates = true;
            string[] loginNames = FieldValue.Split(';');
            SPFieldUserValueCollection userValues = new SPFieldUserValueCollection();
            SPUserCollection users = ParentWeb.AllUsers.GetCollection(loginNames);
            foreach (SPUser user in users)
            {
                userValues.Add(new SPFieldUserValue(ParentWeb, user.ID, user.Name));
            }
            // Saves the web, whose AllowUnsafeUpdates was set above so the change is permitted.
            ParentWeb.Update();
            return userValues;
        }
        #endregion

            #region GetTaxonomyFieldValueMultiInlist
        /// <summary>
        /// Sets the single-value taxonomy field on every item to the first term whose label matches
        /// FieldValue, and saves each item. It runs on a web it opens itself and disposes in the
        /// finally block.
        /// </summary>
        public void GetTaxonomyFieldValueSingle()
        {
            

            SPWeb ParentWeb = null;
            try
            {
                SPSite site = Microsoft.SharePoint.SPContext.Current.Site;
                ParentWeb = site.OpenWeb();
                ParentWeb.AllowUnsafeUpdates = true;
                SPList list = ParentWeb.Lists[ListGuid];
                TaxonomyField taxField = (TaxonomyField)list.Fields[FieldDispalyName];
                TaxonomySession session = new TaxonomySession(site);
                // Finds the term store and term set that the field is bound to, using the field's
                // SspId and TermSetId.
                TermStore termStore = session.TermStores[taxField.SspId];
                TermSet termset = termStore.GetTermSet(taxField.TermSetId);
                // If no term matches, terms[0] throws inside the per-item try below, so each item
                // logs and audits a failure.
                TermCollection terms = termset.GetTerms(FieldValue, true);
                SPQuery OSPQuery = new SPQuery();
                OSPQuery.ViewAttributes = "Scope=\"Recursive\"";
                OSPQuery.QueryThrottleMode = SPQueryThrottleOption.Override;
                OSPQuery.RowLimit = 1000;
                do
                {
                    SPListItemCollection items = list.GetItems(OSPQuery);
                    foreach (SPListItem item in items)
                    {
                        remarks = "updating " + FieldDispalyName + " field in " + list.Title + " list in web as " + FieldValue;
                        exception = "updating " + FieldDispalyName + " field in " + list.Title + " list as " + FieldValue;
                        url = SPContext.Current.Site.Url + "/" + item.Url;
                        StringWriter writer = new StringWriter();
                        DataTable dt = new DataTable("RootWeb");
                        dt.Columns.Add("Parent Web");
                        dt.Columns.Add("List");
                        dt.Columns.Add("Field");
                        dt.Columns.Add("Updated Value");
                        DataRow row = dt.NewRow();
                        row["Parent Web"] = SPContext.Current.Site.RootWeb.Title;
                        row["List"] = list.Title;
                        row["Field"] = taxField.Title;
                        row["Updated Value"] = FieldValue;
                        dt.Rows.Add(row);
                        dt.WriteXml(writer);
                        Definition = writer.ToString();
                        SPModerationInformation _ModerationInfo = item.ModerationInformation;
                        if (_ModerationInfo != null)
                        {
                            SPModerationStatusType status = _ModerationInfo.Status;
                            if (status == SPModerationStatusType.Approved)
                            {
                                _ModerationInfo.Status = SPModerationStatusType.Pending;
                                item.UpdateOverwriteVersion();
                            }
                        }
                        try
                        {
                            // Items are saved after the value is set, with or without a new
                            // version according to HasCreateNewVersion, as in UpdateMetadata.
                            taxField.SetFieldValue(item, terms[0]);
                            if (HasCreateNewVersion)
                                item.Update();
                            else
                                item.UpdateOverwriteVersion();
                        }
                        catch (SPQueryThrottledException ex)
                        {
                            SPUtility.TransferToErrorPage(ex.Message);
                        }
                        catch (TimeoutException ex)
                        {
                            LoggingService.LogError(LoggingCategory.Configuration, ex.Message);
                        }
                        catch (ThreadAbortException ex)
                        {
                            LoggingService.LogError(LoggingCategory.Configuration, ex.Message);
                        }
                        catch (Exception ex)
                        {
                            exception = exception + " and the exception is " + ex.Message;
                            LoggingService.LogError(LoggingCategory.Configuration, exception);
                            proxy.AddActionEntry(OrganizerConstants.METADATATEMPLATEMANAGEMENT, Definition, ParentWeb.CurrentUser.LoginName.ToString(), DateTime.UtcNow, ex.Message, OrganizerConstants.SEVERITY_CRITICAL);
                            proxy.AddAuditObjectEntry(itemDisplayName, list.Title, OrganizerConstants.FAILURE, url);
                            proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, ex.Message, OrganizerConstants.SEVERITY_CRITICAL);
                        }
                    }
                    OSPQuery.ListItemCollectionPosition = items.ListItemCollectionPosition;
                }
                while (OSPQuery.ListItemCollectionPosition != null);

            }
            catch (SPQueryThrottledException ex)
            {
                    // Errors outside the per-item try, such as a field that is not a TaxonomyField
                    // or a missing term store, send the user to the error page.
                    SPUtility.TransferToErrorPage(ex.Message);
                    LoggingService.LogError(LoggingCategory.Configuration, ex.Message);
            }
            catch (Exception ex)
            {
                    SPUtility.TransferToErrorPage(ex.Message);
                    LoggingService.LogError(LoggingCategory.Configuration, ex.Message);
            }
            finally
            {
                if (ParentWeb != null)
                    ParentWeb.Dispose();
            }
        }

        /// <summary>
        /// Multi-value version of the taxonomy update. Every ';'-separated label in FieldValue is
        /// resolved to the first matching term, and the whole term list is set on every item.
        /// </summary>
        public void GetTaxonomyFieldValueMulti()
        {
            

            SPWeb ParentWeb = null;
            try
            {
                SPSite site = Microsoft.SharePoint.SPContext.Current.Site;
                ParentWeb = site.OpenWeb();
                ParentWeb.AllowUnsafeUpdates = true;
                SPList list = ParentWeb.Lists[ListGuid];
                // The field is looked up twice; the cast on the next line throws if the field is
                // not a TaxonomyField.
                SPField field = list.Fields[FieldDispalyName];
                TaxonomyField taxField = (TaxonomyField)list.Fields[FieldDispalyName];
                TaxonomySession session = new TaxonomySession(site);
                TermStore termStore = session.TermStores[taxField.SspId];
                TermSet termset = termStore.GetTermSet(taxField.TermSetId);
                List<Term> multterms = new List<Term>();
                string[] multivalue = FieldValue.Split(';');

                // Terms are resolved once, before paging. A label with no matching term throws
                // here, outside the per-item try, so the outer catch ends the whole run.
                foreach (var item in multivalue)
                {
                    TermCollection terms = termset.GetTerms(item, true);
                    multterms.Add(terms[0]);
                }
                SPQuery OSPQuery = new SPQuery();
                OSPQuery.ViewAttributes = "Scope=\"Recursive\"";
                OSPQuery.QueryThrottleMode = SPQueryThrottleOption.Override;
                OSPQuery.RowLimit = 1000;
                do
                {
                    SPListItemCollection items = list.GetItems(OSPQuery);
                    foreach (SPListItem item in items)
                    {
                        try
                        {
                            remarks = "updating " + FieldDispalyName + " field in " + list.Title + " list in web as " + FieldValue;
                            exception = "updating " + FieldDispalyName + " field in " + list.Title + " list as " + FieldValue;
                            url = SPContext.Current.Site.Url + "/" + item.Url;
                            StringWriter writer = new StringWriter();
                            DataTable dt = new DataTable("RootWeb");
                            dt.Columns.Add("Parent Web");
                            dt.Columns.Add("List");
                            dt.Columns.Add("Field");
                            dt.Columns.Add("Updated Value");
                            DataRow row = dt.NewRow();
                            row["Parent Web"] = SPContext.Current.Site.RootWeb.Title;
                            row["List"] = list.Title;
                            row["Field"] = taxField.Title;
                            row["Updated Value"] = FieldValue;
                            dt.Rows.Add(row);
                            dt.WriteXml(writer);
                            Definition = writer.ToString();
                            SPModerationInformation _ModerationInfo = item.ModerationInformation;
                            if (_ModerationInfo != null)
                            {
                                SPModerationStatusType status = _ModerationInfo.Status;
                                if (status == SPModerationStatusType.Approved)
                                {
                                    _ModerationInfo.Status = SPModerationStatusType.Pending;
                                    item.UpdateOverwriteVersion();
                                }
                            }
                            // Every item receives the same list of terms in the order given in
                            // FieldValue.
                            taxField.SetFieldValue(item, multterms);
                            if (HasCreateNewVersion)
                                item.Update();
                            else
                                item.UpdateOverwriteVersion();
                        }
                        catch (SPQueryThrottledException ex)
                        {
                            SPUtility.TransferToErrorPage(ex.Message);
                        }
                        catch (TimeoutException ex)
                        {
                            LoggingService.LogError(LoggingCategory.Configuration, ex.Message);
                        }
                        catch (ThreadAbortException ex)
                        {
                            LoggingService.LogError(LoggingCategory.Configuration, ex.Message);
                        }
                        catch (Exception ex)
                        {
                            exception = exception + " and the exception is " + ex.Message;
                            LoggingService.LogError(LoggingCategory.Configuration, exception);
                            proxy.AddActionEntry(OrganizerConstants.METADATATEMPLATEMANAGEMENT, Definition, ParentWeb.CurrentUser.LoginName.ToString(), DateTime.UtcNow, ex.Message, OrganizerConstants.SEVERITY_CRITICAL);
                            proxy.AddAuditObjectEntry(itemDisplayName, list.Title, OrganizerConstants.FAILURE, url);
                            proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, ex.Message, OrganizerConstants.SEVERITY_CRITICAL);
                        }
                    }
                    OSPQuery.ListItemCollectionPosition = items.ListItemCollectionPosition;
                }
                while (OSPQuery.ListItemCollectionPosition != null);

            }
            catch (SPQueryThrottledException ex)
            {
                    SPUtility.TransferToErrorPage(ex.Message);
                    LoggingService.LogError(LoggingCategory.Configuration, ex.Message);
            }
            catch (Exception ex)
            {
                    SPUtility.TransferToErrorPage(ex.Message);
                    LoggingService.LogError(LoggingCategory.Configuration, ex.Message);
            }
            finally
            {
                if (ParentWeb != null)
                    ParentWeb.Dispose();
            }
        }

        #endregion


        #region propertyKey
        /// <summary>
        /// Calls GetPropertyID with the site URL, list ID, field name, FilterValue and FieldValue,
        /// then returns whatever proKey holds after that call.
        /// </summary>
        public string propertyKey()
        {
            GetPropertyID(SPContext.Current.Site.Url, ListGuid, FieldDispalyName, FilterValue, FieldValue);
            string propKey = proKey;
            return propKey;
        }
        #endregion

        #region GetChoiceFieldValues
        /// <summary>
        /// Returns FieldValue if it exactly matches one of the choice field's options, and null
        /// otherwise. The match is case-sensitive, so "red" does not match "Red". It opens its own
        /// web and disposes it.
        /// </summary>
        public string GetChoiceValue()
        {
            string SelectedChoice = null;
            SPSite site = Microsoft.SharePoint.SPContext.Current.Site;
            SPWeb ParentWeb = site.OpenWeb();
            SPList list = ParentWeb.Lists[ListGuid];
            SPFieldChoice field = (SPFieldChoice)list.Fields[FieldDispalyName];
            List<string> choices = new List<string>();
            foreach (string choice in field.Choices)
            {
                choices.Add(choice);
            }
            if (choices.Contains(FieldValue))
                SelectedChoice = FieldValue;
            else
                SelectedChoice = null;
            field.RelatedField = SelectedChoice;
            ParentWeb.Dispose();
            return SelectedChoice;
        }
        #endregion

        #region GetMultiChoiceFieldValues
        /// <summary>
        /// Splits FieldValue on ';', or on ',' if there is no ';', and keeps only entries that
        /// exactly match a choice. For example, "Red;Blue;Pink" with choices Red and Blue gives Red
        /// and Blue. Entries are not trimmed, so " Blue" does not match.
        /// </summary>
        public SPFieldMultiChoiceValue GetMultiChoiceValue()
        {
            FieldValidation fieldValidate = new FieldValidation();
            SPSite site = Microsoft.SharePoint.SPContext.Current.Site;
            SPFieldMultiChoiceValue values = new SPFieldMultiChoiceValue();
            SPWeb ParentWeb = site.OpenWeb();
            SPList list = ParentWeb.Lists[ListGuid];
            string[] MultiChoice = null;
            SPFieldMultiChoice field = (SPFieldMultiChoice)list.Fields[FieldDispalyName];
            if (FieldValue.Contains(';'))
                MultiChoice = FieldValue.Split(';');
            else if (FieldValue.Contains(','))
                MultiChoice = FieldValue.Split(',');
            List<string> choices = new List<string>();
            foreach (var item in field.Choices)
            {
                choices.Add(item);
            }
            if (MultiChoice != null)
            {
                foreach (var item in MultiChoice)
                {
                    if (choices.Contains(item))
                        values.Add(item);
                }
            }
            else
            {
                // With no separator, the whole of FieldValue is treated as one choice.
                if (choices.Contains(FieldValue))
                    values.Add(FieldValue);
            }
            ParentWeb.Dispose();
            return values;
        }
        #endregion

        #region GetNumberFieldValues
        /// <summary>
        /// Parses FieldValue as a double, which throws on non-numeric text, and checks it against
        /// the number field's minimum and maximum. In range, the value comes back as a string; out
        /// of range, null is returned and an error is logged.
        /// </summary>
        public string GetNumberValue(SPField field)
        {
            string value = null;
            SPFieldNumber sfdt = field as SPFieldNumber;
            double minvalue = sfdt.MinimumValue;
            double maxvalue = sfdt.MaximumValue;
            double UpdatedValue = double.Parse(FieldValue);
            // The bounds are inclusive: a value equal to the minimum or the maximum is accepted.
            if (UpdatedValue < minvalue || UpdatedValue > maxvalue)
            {
                value = null;
                LoggingService.LogError(LoggingCategory.General, OrganizerConstants.OUTOFRANGEERRORMESSAGE);
            }
            else
            {
                value = UpdatedValue.ToString();
            }
            return value;
        }
        #endregion

        #region GetCurrencyFieldValues
        /// <summary>
        /// Same check as GetNumberValue, but it uses the currency field's minimum and maximum.
        /// </summary>
        public string GetCurrencyValue(SPField field)
        {
            string value = null;
            SPFieldCurrency sfdt = field as SPFieldCurrency;
            double minvalue = sfdt.MinimumValue;
            double maxvalue = sfdt.MaximumValue;
            double UpdatedValue = double.Parse(FieldValue);
            if (UpdatedValue < minvalue || UpdatedValue > maxvalue)
            {
                value = null;
                LoggingService.LogError(LoggingCategory.General, OrganizerConstants.OUTOFRANGEERRORMESSAGE);
            }
            else
            {
                value = UpdatedValue.ToString();
            }
            return value;
        }
        #endregion

        #region ContentTypeUpdate
        /// <summary>
        /// Changes the content type of matching items to the list content type named by FieldValue.
        /// It runs on a web it opens itself and disposes at the end.
        /// </summary>
        public void ContentTypeUpdate()
        {
            SPSite site = SPContext.Current.Site;
            SPWeb ParentWeb = site.OpenWeb();
            ParentWeb.AllowUnsafeUpdates = true;
            SPList list = ParentWeb.Lists[ListGuid];
            SPField field = list.Fields[FieldDispalyName];
            string ContentTypeId = string.Empty;
            try
            {
                // The ContentTypes indexer throws when the name is unknown. The failure is then
                // audited and logged, and ContentTypeId stays empty for the scan below.
                SPContentType objContentType = list.ContentTypes[FieldValue];
                ContentTypeId = objContentType.Id.ToString();
            }
            catch (Exception ex)
            {
                proxy.AddActionEntry(OrganizerConstants.METADATATEMPLATEMANAGEMENT, Definition, ParentWeb.CurrentUser.LoginName.ToString(), DateTime.UtcNow, OrganizerConstants.CTYPENOTFOUND + FieldValue + OrganizerConstants.CTYPENOTFOUND1 + list.Title, OrganizerConstants.SEVERITY_CRITICAL);
                proxy.AddAuditObjectEntry(list.Title, ParentWeb.Title, OrganizerConstants.FAILURE, url);
                proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, OrganizerConstants.CTYPENOTFOUND + FieldValue + OrganizerConstants.CTYPENOTFOUND1 + list.Title, OrganizerConstants.SEVERITY_CRITICAL);
                LoggingService.LogError(LoggingCategory.General, OrganizerConstants.CTYPENOTFOUND + FieldValue + OrganizerConstants.CTYPENOTFOUND2 + list.Title);
            }
            // Item IDs are collected in a first paged pass and changed in a second, so the query
            // finishes paging before any item is written.
            List<int> items = new List<int>();
            SPQuery OSPQuery = new SPQuery();
            OSPQuery.ViewAttributes = "Scope=\"Recursive\"";
            OSPQuery.QueryThrottleMode = SPQueryThrottleOption.Override;
            OSPQuery.RowLimit = 1000;
            do
            {
                SPListItemCollection itemCollection = list.GetItems(OSPQuery);
                foreach (SPListItem item in itemCollection)
                {
                    SPContentType currContentType = item.ContentType;
                    string itemcontenttype = currContentType.Id.ToString();
                    // An item qualifies when its current content type and the target share the
                    // same base prefix: document, list item or folder. The document case also
                    // requires that the list's base template is not a document library.
                    if (ContentTypeId.StartsWith(OrganizerConstants.DOCUMENTCONTENT, StringComparison.InvariantCultureIgnoreCase) && itemcontenttype.StartsWith(OrganizerConstants.DOCUMENTCONTENT, StringComparison.InvariantCultureIgnoreCase)
                                                                                                          && list.BaseTemplate != SPListTemplateType.DocumentLibrary)
                    {
                        items.Add(item.ID);
                    }
                    if (ContentTypeId.StartsWith(OrganizerConstants.LISTCONTENT, StringComparison.InvariantCultureIgnoreCase) && itemcontenttype.StartsWith(OrganizerConstants.LISTCONTENT, StringComparison.InvariantCultureIgnoreCase))
                    {
                        items.Add(item.ID);
                    }
                    if (ContentTypeId.StartsWith(OrganizerConstants.FOLDERCONTENT, StringComparison.InvariantCultureIgnoreCase) && itemcontenttype.StartsWith(OrganizerConstants.FOLDERCONTENT, StringComparison.InvariantCultureIgnoreCase))
                    {
                        items.Add(item.ID);
                    }
                }
                OSPQuery.ListItemCollectionPosition = itemCollection.ListItemCollectionPosition;
            }
            while (OSPQuery.ListItemCollectionPosition != null);
            foreach (int item in items)
            {
                SPListItem oitem = null;
                try
                {
                    // Each item is fetched again by ID, since only IDs were kept from the paged
                    // pass.
                    oitem = list.GetItemById(item);
                    remarks = "updating " + FieldDispalyName + " field in " + list.Title + " list in web as " + FieldValue;
                    exception = "updating " + FieldDispalyName + " field in " + list.Title + " list as " + FieldValue;
                    url = SPContext.Current.Site.Url + "/" + oitem.Url;
                    StringWriter writer = new StringWriter();
                    DataTable dt = new DataTable("RootWeb");
                    dt.Columns.Add("Parent Web");
                    dt.Columns.Add("List");
                    dt.Columns.Add("Field");
                    dt.Columns.Add("Updated Value");
                    DataRow row = dt.NewRow();
                    row["Parent Web"] = SPContext.Current.Site.RootWeb.Title;
                    row["List"] = list.Title;
                    row["Field"] = field.Title;
                    row["Updated Value"] = FieldValue;
                    dt.Rows.Add(row);
                    dt.WriteXml(writer);
                    Definition = writer.ToString();
                    SPModerationInformation _ModerationInfo = oitem.ModerationInformation;
                    if (_ModerationInfo != null)
                    {
                        SPModerationStatusType status = _ModerationInfo.Status;
                        if (status == SPModerationStatusType.Approved)
                        {
                            _ModerationInfo.Status = SPModerationStatusType.Pending;
                            oitem.UpdateOverwriteVersion();
                        }
                    }
                    // The item's content type is changed by writing the target ID into the content
                    // type ID column, and the item is saved without a new version.
                    oitem[OrganizerConstants.CONTENTTYPEID] = ContentTypeId;
                    oitem.UpdateOverwriteVersion();
                }
                catch (Exception ex)
                {
                    exception = exception + " and the exception is " + ex.Message;
                    LoggingService.LogError(LoggingCategory.Configuration, exception);
                    proxy.AddActionEntry(OrganizerConstants.METADATATEMPLATEMANAGEMENT, Definition, ParentWeb.CurrentUser.LoginName.ToString(), DateTime.UtcNow, ex.Message, OrganizerConstants.SEVERITY_CRITICAL);
                    proxy.AddAuditObjectEntry(itemDisplayName, list.Title, OrganizerConstants.FAILURE, url);
                    proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, ex.Message, OrganizerConstants.SEVERITY_CRITICAL);
                }
            }
            ParentWeb.Dispose();
        }
        #endregion

        /// <summary>
        /// XML shape for a secondary business data value that can nest further values. It is
        /// serialized as BdcValue items inside a SecondaryBdcValues array.
        /// </summary>
        [Serializable]
        [XmlType(TypeName = "SecondaryBdcDetails", Namespace = "http://schemas.microsoft.com/sharepoint/soap/")]
        public class SecfldValues
        {
            [XmlElement]
            public string SecfldValue;

            [XmlArray("SecondaryBdcValues")]
            [XmlArrayItem("BdcValue")]

            public List<SecfldValues> SecfieldValues = new List<SecfldValues>();

            /// <summary>
            /// XmlSerializer needs this public parameterless constructor; the internal one below
            /// sets the value directly.
            /// </summary>
            public SecfldValues() { }

            /// <summary>
            /// BdcValues collection class to initialize and hold column values
            /// </summary>
            /// <param name="value"></param>
            internal SecfldValues(string value)
            {
                SecfldValue = value;
            }


        }

        /// <summary>
        /// XML shape for one secondary business data column as a name and value pair.
        /// </summary>
        [Serializable]
        [XmlType(TypeName = "SecondaryBdcDetails", Namespace = "http://schemas.microsoft.com/sharepoint/soap/")]
        public class SecondaryBdcDetails
        {
            [XmlElement]
            public string SecondaryBdcFieldName;

            [XmlElement]
            public string SecondaryBdcFieldValue;

            /// <summary>
            /// Parameterless constructor kept for XmlSerializer.
            /// </summary>
            public SecondaryBdcDetails() { }

            /// <summary>
            /// BDC Details class to intilaize and hold the values
            /// </summary>
            /// <param name="fldname"></param>
            /// <param name="fldValue"></param>
            internal SecondaryBdcDetails(string fldname, string fldValue)
            {
                SecondaryBdcFieldName = fldname;
                SecondaryBdcFieldValue = fldValue;
            }

        }

        /// <summary>
        /// XML shape for a business data property: its field name, its key and encoded key, and a
        /// list of secondary name and value pairs serialized as SecondaryBdcValues/BdcValue.
        /// </summary>
        [Serializable]
        [XmlType(TypeName = "LobSystemDetails", Namespace = "http://schemas.microsoft.com/sharepoint/soap/")]
        public class LobSystemDetails
        {
            [XmlElement]
            public string PropertyFieldName;

            [XmlElement]
            public string PropertyFieldKey;

            [XmlElement]
            public string EncodedPropertyFieldKey;

            [XmlArrayItem("BdcValue")]
            [XmlArray("SecondaryBdcValues")]
            public List<SecondaryBdcDetails> SecondaryBdcValues = new List<SecondaryBdcDetails>();

            /// <summary>
            /// Parameterless constructor kept for XmlSerializer; the secondary list starts empty
            /// and not null.
            /// </summary>
            public LobSystemDetails() { }
        }
    }
}
