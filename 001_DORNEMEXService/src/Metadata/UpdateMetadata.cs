/*
 * Applies a table of imported metadata to SharePoint lists, folders and list items, converting
 * each cell to its field's type and auditing through the service proxy. In UpdateListMetadata, row
 * 0 holds field titles, and each later row gives a target URL in column 0 and values in the other
 * columns. A URL that resolves to an item goes to ItemMetadataUpdate, which writes that item or,
 * for a folder, everything beneath it; otherwise MetadataUpdate writes every item in the list.
 * Both call ConvertValueToFieldType, whose helpers read the current cell and the open site, web
 * and list from fields set by that loop, so they only work during it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Taxonomy;
using Microsoft.BusinessData.Runtime;
using Microsoft.SharePoint.BusinessData.Runtime;
using System.Xml;
using Microsoft.BusinessData.MetadataModel;
using Microsoft.BusinessData.MetadataModel.Collections;
using System.Xml.Serialization;
using System.Data;
using System.IO;
using System.Security;
using Microsoft.SharePoint.Utilities;
using System.Threading;
using Microsoft.SharePoint.Administration.Claims;

namespace DORNEMEX.Service.Metadata
{
    /// <summary>
    /// To update metadata columns of lists, folders and list items from an imported table
    /// </summary>

    public partial class UpdateMetadata
    {
        /// <summary>
        /// The current cell's text. UpdateListMetadata reassigns it for every cell, and for a
        /// BusinessData field with a colon it is cut down to the part after the first colon. The
        /// helpers read it from here rather than taking it as a parameter.
        /// </summary>
        public string FieldValue = null;
        /// <summary>
        /// Title of the list field that matches the current column header, or null when the list
        /// has no such field. Every helper looks its field up again with
        /// list.Fields[FieldDispalyName].
        /// </summary>
        public string FieldDispalyName = null;
        public string[] secondaryfldnames;
        public List<string> secfldValues;
        /// <summary>
        /// Only set when a BusinessData cell contains a colon, and otherwise left at the value from
        /// an earlier cell; propertyKey passes it on to GetPropertyID.
        /// </summary>
        public string FilterValue = null;
        /// <summary>
        /// Holds the URL from column 0 of the current row. ItemMetadataUpdate, the taxonomy helpers
        /// and ContentTypeUpdate resolve it again with GetListItem to choose between list, folder
        /// and single-item handling.
        /// </summary>
        public string ListTitle = null;
        /// <summary>
        /// Loop counters of UpdateListMetadata kept as fields. Inside ItemMetadataUpdate and
        /// MetadataUpdate, a local DataRow named row hides the row field within its block.
        /// </summary>
        public int column = 1;
        public int row = 1;
        /// <summary>
        /// XML description of the current update, written by the moderation-status, taxonomy and
        /// content-type paths and used as the description of their action entries.
        /// </summary>
        public string Definition;
        public string remarks;
        /// <summary>
        /// Failure message built by the same paths; each catch appends " due to " and the exception
        /// message before logging and auditing it.
        /// </summary>
        public string exception;
        /// <summary>
        /// Passed as the previous value in most audit detail entries, while MetadataUpdate and the
        /// per-child failure path of ItemMetadataUpdate pass the value they read from the item
        /// instead.
        /// </summary>
        public string old;
        /// <summary>
        /// Login name given to UpdateListMetadata, recorded on action entries; GetUserObject
        /// decodes it as a claim to choose the claim format for user cells.
        /// </summary>
        public string currentUser = "";
        /// <summary>
        /// URL of the item being audited, built as site URL, a slash and the item's URL, and shared
        /// by the object entries of whichever path set it last.
        /// </summary>
        public string url;
        public string itemValue;
        public string itemDisplayName;

        #region [Fields]

        /// <summary>
        /// Opened in UpdateListMetadata and disposed and set to null in its finally block, so every
        /// other method depends on being called from inside that method.
        /// </summary>
        private SPSite site = null;
        private SPWeb web = null;
        /// <summary>
        /// Target list of the current row: the resolved item's parent list, or the list found from
        /// the row URL.
        /// </summary>
        private SPList list = null;
        /// <summary>
        /// The item the row URL resolved to, or null when the row targets a whole list.
        /// ConvertValueToFieldType's moderation-status branch reads this field to choose which item
        /// to moderate.
        /// </summary>
        private SPListItem item = null;
        private string _LookupValue;
        public virtual string LookupValue
        {
            get { return _LookupValue; }
            set { _LookupValue = value; }
        }
        private string _propKey;
        /// <summary>
        /// Read by propertyKey after GetPropertyID has run, so whatever that call leaves here
        /// becomes the converted BusinessData value.
        /// </summary>
        public string proKey
        {
            get { return _propKey; }
            set { _propKey = value; }
        }
        public string secfield { get; set; }
        public string secondaryfldValues { get; set; }

        #endregion

        #region Methods

        /// <summary>
        /// This method will import and update the metadata information from excel
        /// </summary>
        /// <param name="siteId">site id</param>
        /// <param name="webId">web id</param>
        /// <param name="excelTable">excelTable</param>
        /// <param name="currUser">current user login name</param>
        public void UpdateListMetadata(Guid siteId, Guid webId, DataTable excelTable, String currUser)
        {
            // Site and web are opened from the given IDs and kept in fields for the helpers; the
            // finally block below disposes both however the loops end.
            site = new SPSite(siteId);
            web = site.OpenWeb(webId);
            currentUser = currUser;
            try
            {
                // Row 0 holds the headers, so row runs from 0 to Count-2 and the code reads
                // Rows[row + 1]; a table of 4 rows processes rows 1, 2 and 3, and a table with
                // only a header row processes nothing.
                for (row = 0; row < excelTable.Rows.Count - 1; row++)
                {
                    try
                    {
                        // The cast expects a string; any other cell value, such as a database
                        // null, throws, and the per-row catch logs it and moves on to the next
                        // row.
                        ListTitle = (string)excelTable.Rows[row + 1][0];
                        // A URL that resolves to a list item, file or folder puts the row in item
                        // mode and takes the list from the item; otherwise item stays null and the
                        // URL is resolved as a list, which selects list mode further down.
                        item = web.GetListItem(ListTitle);
                        if (item == null)
                        {
                            list = web.GetListFromUrl(ListTitle);
                        }
                        else
                        {
                            list = item.ParentList;
                        }
                        column = 1;
                        // Column 0 holds the URL, so column runs from 0 to Count-2 and the code
                        // reads index column + 1; the header at the same index in row 0 names the
                        // field for that cell.
                        for (column = 0; column < excelTable.Columns.Count - 1; column++)
                        {
                            SPFieldCollection fieldCollection = list.Fields;
                            // Headers match field titles ignoring case, so a header of "status"
                            // matches a field titled "Status". The query runs when the foreach
                            // below enumerates it, once per cell.
                            IEnumerable<string> deepFilterFields = from SPField fld in fieldCollection where string.Equals(fld.Title, (string)excelTable.Rows[0][column + 1], StringComparison.InvariantCultureIgnoreCase) select fld.Title;

                            // Inside this loop, item is the matched field title, not the
                            // SPListItem field tested further down. If several fields share the
                            // title, the last one wins; a header the list does not have leaves
                            // the name null and its cell is skipped.
                            FieldDispalyName = null;
                            foreach (var item in deepFilterFields)
                            {
                                FieldDispalyName = list.Fields[item].ToString();
                            }
                            // Same string cast as the URL cell; a non-string value throws and the
                            // rest of this row is skipped through the per-row catch.
                            FieldValue = (string)excelTable.Rows[row + 1][column + 1];
                            // A blank cell, or a header with no matching field, leaves that field
                            // untouched on every item the row targets.
                            if (FieldValue != string.Empty && FieldDispalyName != null)
                            {
                                // After the foreach, item again means the field set from the row
                                // URL: null sends the cell to MetadataUpdate for the whole list,
                                // otherwise ItemMetadataUpdate handles that one item or folder.
                                if (item == null)
                                    MetadataUpdate();
                                else
                                    ItemMetadataUpdate();
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        //..Logging
                        Logging.LoggingService.LogError("SPIOServiceError", e.Message);
                    }
                }
            }
            catch (Exception e)
            {
                //..Logging
                Logging.LoggingService.LogError("SPIOServiceError", e.Message);
            }

            finally
            {
                // Runs even when the outer loop throws; setting the fields to null keeps the
                // helpers from reaching the disposed site and web after the import.
                if (web != null)
                {
                    web.Dispose();
                    web = null;
                }
                if (site != null)
                {
                    site.Dispose();
                    site = null;
                }
            }
        }
        /// <summary>
        /// Writes the current cell to the item named by ListTitle. For a folder, it pages through
        /// everything beneath it, writing and auditing each child, and then writes the folder
        /// itself; for any other item it writes only that item. Failures while resolving the item
        /// and its field, before the try, reach UpdateListMetadata's per-row catch.
        /// </summary>
        public void ItemMetadataUpdate()
        {
            // Resolves the URL again rather than reusing the item field, so this method works on
            // its own SPListItem object.
            SPListItem ccitem = web.GetListItem(ListTitle);
            SPList list1 = ccitem.ParentList;
            SPField field1 = list1.Fields[FieldDispalyName];
            // BusinessData cells may carry "filter:value": "Region:North" sets FilterValue to
            // "Region" and FieldValue to "North". Only the first two parts are kept, so "a:b:c"
            // gives "a" and "b". The shared field is overwritten, so every later helper sees the
            // split value.
            if (FieldValue.Contains(':') && field1.TypeAsString == "BusinessData")
            {
                string[] _val = FieldValue.Split(':');
                FilterValue = _val[0].ToString();
                FieldValue = _val[1].ToString();
            }

            if (field1 != null)
            {

                DORNEMEXServiceApplicationProxy proxy = DORNEMEXServiceClient.GetProxy();
                string defDescription = string.Empty;
                string excepDescription = string.Empty;
                string value = string.Empty;
                try
                {
                    // Folder is non-null only for folder items, which selects the recursive path;
                    // files and plain items take the else branch.
                    if (ccitem.Folder != null)
                    {

                        SPQuery query = new SPQuery();
                        // RecursiveAll combined with query.Folder returns every file, item and
                        // subfolder below the folder at any depth. RowLimit 1000 together with
                        // ListItemCollectionPosition fetches them in pages of up to 1000, and
                        // Override asks that the list view threshold not apply to this query where
                        // the farm allows it.
                        query.ViewAttributes = "Scope=\"RecursiveAll\"";
                        query.RowLimit = 1000;
                        query.QueryThrottleMode = SPQueryThrottleOption.Override;
                        query.Folder = ccitem.Folder;
                        do
                        {
                            SPListItemCollection items = list1.GetItems(query);
                            // The folder's own status is checked once per page, so 2500 children
                            // give three pages and three checks; only the first check can find it
                            // Approved, because after that it is Pending.
                            SPModerationInformation modInfo = ccitem.ModerationInformation;
                            if (modInfo != null)
                            {
                                if (modInfo.Status == SPModerationStatusType.Approved)
                                {
                                    modInfo.Status = SPModerationStatusType.Pending;
                                    ccitem.UpdateOverwriteVersion();
                                }
                            }
                            // Each child that is Approved goes back to Pending and is saved before
                            // its value changes. UpdateOverwriteVersion saves without adding a
                            // version, and the same demote-then-write pattern is repeated in most
                            // write paths below.
                            foreach (SPListItem childitem in items)
                            {
                                SPModerationInformation modInfo1 = childitem.ModerationInformation;
                                if (modInfo1 != null)
                                {
                                    if (modInfo1.Status == SPModerationStatusType.Approved)
                                    {
                                        modInfo1.Status = SPModerationStatusType.Pending;
                                        childitem.UpdateOverwriteVersion();
                                    }
                                }
                                remarks = "Field " + FieldDispalyName + " in the list " + list1.Title + " is updated to " + FieldValue;
                                excepDescription = "Field " + FieldDispalyName + " in the list " + list1.Title + " is not updated to " + FieldValue;
                                url = site.Url + "/" + ccitem.Url;
                                // The action description is a one-row DataTable with the columns
                                // Site, List, Column and Value, serialized to XML and rebuilt for
                                // each child.
                                StringWriter stringWriter = new StringWriter();
                                DataTable dataTable = new DataTable("MetadataUpdate");
                                dataTable.Columns.Add("Site");
                                dataTable.Columns.Add("List");
                                dataTable.Columns.Add("Column");
                                dataTable.Columns.Add("Value");
                                DataRow row = dataTable.NewRow();
                                row["Site"] = web.Title;
                                row["List"] = list1.Title;
                                row["Column"] = FieldDispalyName;
                                row["Value"] = FieldValue;
                                dataTable.Rows.Add(row);
                                dataTable.WriteXml(stringWriter);
                                defDescription = stringWriter.ToString();

                                try
                                {

                                    // The current value is read first so that a failure can record
                                    // it as the value being replaced (empty when there is none).
                                    value = Convert.ToString(childitem[field1.InternalName]);
                                    // ConvertValueToFieldType turns the text into the value the
                                    // field type expects; for moderation-status, taxonomy and
                                    // content-type fields it also saves and audits the item
                                    // itself.
                                    childitem[field1.Id] = ConvertValueToFieldType(field1, FieldValue, childitem);
                                    // Fields of type Invalid (custom types such as taxonomy and
                                    // BusinessData), ModStat and Computed are left out here, so
                                    // for them this loop neither saves the assignment above nor
                                    // writes success entries.
                                    if (field1.Type != SPFieldType.Invalid && field1.Type != SPFieldType.ModStat && field1.Type != SPFieldType.Computed)
                                    {
                                        childitem.UpdateOverwriteVersion();
                                        // A success is recorded as three entries: the action with
                                        // its XML description and the user, the object with the
                                        // item's name, list, type and URL, and the detail with the
                                        // field, previous value and new value.
                                        proxy.AddActionEntry("ImportMetadata", defDescription, currentUser, DateTime.UtcNow, "Done", "Success");
                                        proxy.AddAuditObjectEntry(childitem.DisplayName, list1.Title, "SharePointListItem", url);
                                        proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, "Done", "Success");
                                    }


                                }
                                catch (SPQueryThrottledException exp)
                                {
                                    // A throttled query passes its message to SharePoint's error
                                    // page instead of being audited. Timeouts and thread aborts
                                    // are only logged, and the runtime raises a
                                    // ThreadAbortException again when its catch block ends.
                                    SPUtility.TransferToErrorPage(exp.Message);
                                }
                                catch (TimeoutException exp)
                                {
                                    //Logging Exception
                                    Logging.LoggingService.LogError("SPIOService", exp.Message);
                                }
                                catch (ThreadAbortException exp)
                                {
                                    //Logging Exception
                                    Logging.LoggingService.LogError("SPIOService", exp.Message);
                                }

                                catch (Exception e)
                                {
                                    // Any other failure for one child is logged and audited as
                                    // Error with the value read before the change, and the loop
                                    // carries on with the next child.
                                    excepDescription = excepDescription + " due to " + e.Message;
                                    //..Logging
                                    Logging.LoggingService.LogError("SPIOService", excepDescription);
                                    proxy.AddActionEntry("ImportMetadata", defDescription, currentUser, DateTime.UtcNow, e.Message, "Error");
                                    proxy.AddAuditObjectEntry(childitem.DisplayName, list1.Title, "SharePointList", childitem.Url);
                                    proxy.AddAuditDetailsEntry(FieldDispalyName, value, FieldValue, DateTime.UtcNow, e.Message, "Error");
                                }
                            }
                            // The query carries the position into the next GetItems call; a null
                            // position means the last page has been read, which ends the do-while.
                            query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                        } while (query.ListItemCollectionPosition != null);
                        // The folder itself receives the value only after all of its children;
                        // this path writes no audit entries for the folder.
                        ccitem[field1.Id] = ConvertValueToFieldType(field1, FieldValue, ccitem);
                        // For ordinary field types, the folder is moved from Approved to Pending
                        // and saved; for the three excluded types, the converter has already
                        // handled the folder.
                        if (field1.Type != SPFieldType.Invalid && field1.Type != SPFieldType.ModStat && field1.Type != SPFieldType.Computed)
                        {
                            SPModerationInformation modInfo = ccitem.ModerationInformation;
                            if (modInfo != null)
                            {
                                if (modInfo.Status == SPModerationStatusType.Approved)
                                {
                                    modInfo.Status = SPModerationStatusType.Pending;
                                    ccitem.UpdateOverwriteVersion();
                                }
                            }
                            if (field1.Type != SPFieldType.Invalid && field1.Type != SPFieldType.ModStat && field1.Type != SPFieldType.Computed)
                            {
                                ccitem.UpdateOverwriteVersion();
                            }
                        }
                        
                    }
                    else
                    {
                        // Single item: its moderation status is reset before the value is
                        // assigned, and then it is saved and audited once.
                        SPModerationInformation modInfo = ccitem.ModerationInformation;
                        if (modInfo != null)
                        {
                            if (modInfo.Status == SPModerationStatusType.Approved)
                            {
                                modInfo.Status = SPModerationStatusType.Pending;
                                ccitem.UpdateOverwriteVersion();
                            }
                        }
                        ccitem[field1.Id] = ConvertValueToFieldType(field1, FieldValue, ccitem);
                        if (field1.Type != SPFieldType.Invalid && field1.Type != SPFieldType.ModStat && field1.Type != SPFieldType.Computed)
                        {
                            remarks = "Field " + FieldDispalyName + " in the list " + list1.Title + " is updated to " + FieldValue;
                            excepDescription = "Field " + FieldDispalyName + " in the list " + list1.Title + " is not updated to " + FieldValue;
                            url = site.Url + "/" + ccitem.Url;
                            StringWriter stringWriter = new StringWriter();
                            DataTable dataTable = new DataTable("MetadataUpdate");
                            dataTable.Columns.Add("Site");
                            dataTable.Columns.Add("List");
                            dataTable.Columns.Add("Column");
                            dataTable.Columns.Add("Value");
                            DataRow row = dataTable.NewRow();
                            row["Site"] = web.Title;
                            row["List"] = list1.Title;
                            row["Column"] = FieldDispalyName;
                            row["Value"] = FieldValue;
                            dataTable.Rows.Add(row);
                            dataTable.WriteXml(stringWriter);
                            defDescription = stringWriter.ToString();
                            try
                            {
                                if (field1.Type != SPFieldType.Invalid && field1.Type != SPFieldType.ModStat && field1.Type != SPFieldType.Computed)
                                {
                                    ccitem.UpdateOverwriteVersion();
                                    // Read after the save, so it holds the new value; the success
                                    // entries pass the old field as the previous value instead.
                                    value = ccitem[field1.InternalName].ToString();
                                    proxy.AddActionEntry("ImportMetadata", defDescription, currentUser, DateTime.UtcNow, "Done", "Success");
                                    proxy.AddAuditObjectEntry(ccitem.DisplayName, list1.Title, "SharePointListItem", url);
                                    proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, "Done", "Success");
                                }
                            }
                            catch (SPQueryThrottledException exp)
                            {
                                SPUtility.TransferToErrorPage(exp.Message);
                            }
                            catch (TimeoutException exp)
                            {
                                //Logging Exception
                                Logging.LoggingService.LogError("SPIOService", exp.Message);
                            }
                            catch (ThreadAbortException exp)
                            {
                                //Logging Exception
                                Logging.LoggingService.LogError("SPIOService", exp.Message);
                            }

                            catch (Exception e)
                            {
                                // A failure on the single item is audited with old as the previous
                                // value, unlike the per-child failure path, which uses the value
                                // read from the item.
                                excepDescription = excepDescription + " due to " + e.Message;
                                //..Logging
                                Logging.LoggingService.LogError("SPIOService", excepDescription);
                                proxy.AddActionEntry("ImportMetadata", defDescription, currentUser, DateTime.UtcNow, e.Message, "Error");
                                proxy.AddAuditObjectEntry(ccitem.DisplayName, list1.Title, "SharePointList", url);
                                proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, e.Message, "Error");
                            }
                        }
                    }//else
                }
                catch (SPQueryThrottledException exp)
                {
                    SPUtility.TransferToErrorPage(exp.Message);
                }
                catch (TimeoutException exp)
                {
                    //Logging Exception
                    Logging.LoggingService.LogError("SPIOService", exp.Message);
                }
                catch (ThreadAbortException exp)
                {
                    //Logging Exception
                    Logging.LoggingService.LogError("SPIOService", exp.Message);
                }

                catch (Exception e)
                {
                    // Reached by failures outside the per-child blocks, such as while fetching a
                    // page of the folder query. These are audited against the column, using the
                    // list's default view URL, and the message is appended without " due to ".
                    excepDescription = excepDescription + e.Message;
                    //..Logging
                    Logging.LoggingService.LogError("SPIOService", e.Message);
                    proxy.AddActionEntry("ImportMetadata", defDescription, currentUser, DateTime.UtcNow, excepDescription, "Error");
                    proxy.AddAuditObjectEntry(FieldDispalyName, list1.Title, "Column", list1.DefaultViewUrl);
                    proxy.AddAuditDetailsEntry(FieldDispalyName, value, FieldValue, DateTime.UtcNow, excepDescription, "Error");
                }
            }
            // The list is saved after every cell, even after a caught failure; an exception from
            // this call goes to UpdateListMetadata's per-row catch, which skips the rest of that
            // row.
            list1.Update();
        }

        /// <summary>
        /// Writes the current cell to every item of the list, including items inside folders, and
        /// audits each one. It is called only when the row URL did not resolve to an item; any
        /// exception that escapes is logged, and the caller moves on to the next cell.
        /// </summary>
        public void MetadataUpdate()
        {
            try
            {
                // A null list, when the row URL resolved to neither an item nor a list, skips the
                // cell with no log entry.
                if (list != null)
                {
                    DORNEMEXServiceApplicationProxy proxy = DORNEMEXServiceClient.GetProxy();
                    string defDescription = string.Empty;
                    string excepDescription = string.Empty;
                    string value = string.Empty;
                    // Same paged query as the folder path in ItemMetadataUpdate, but without a
                    // Folder, so RecursiveAll spans the whole list in pages of up to 1000.
                    SPQuery query = new SPQuery();
                    query.ViewAttributes = "Scope=\"RecursiveAll\"";
                    query.QueryThrottleMode = SPQueryThrottleOption.Override;
                    query.RowLimit = 1000;
                    SPField field = list.Fields[FieldDispalyName];

                    // Same colon split as in ItemMetadataUpdate. It runs once per cell, before the
                    // item loop, so every item in the list gets the same filter and value.
                    if (FieldValue.Contains(':') && field.TypeAsString == "BusinessData")
                    {
                        string[] _val = FieldValue.Split(':');
                        FilterValue = _val[0].ToString();
                        FieldValue = _val[1].ToString();
                    }
                    if (field != null)
                    {
                        try
                        {
                            do
                            {
                                SPListItemCollection items = list.GetItems(query);

                                // This loop variable hides the item field, but
                                // ConvertValueToFieldType still reads the field, which is null in
                                // list mode, so its moderation-status branch acts on the item
                                // passed in.
                                foreach (SPListItem item in items)
                                {
                                    StringWriter stringWriter = new StringWriter();
                                    // Read before the conversion so the audit records the value
                                    // being replaced (empty when there is none).
                                    value = Convert.ToString(item[field.InternalName]);
                                    // This description table is named ColumnCreation, has no Value
                                    // column and takes the site title from the root web, so its
                                    // XML differs from the one ItemMetadataUpdate writes.
                                    DataTable dataTable = new DataTable("ColumnCreation");
                                    dataTable.Columns.Add("Site");
                                    dataTable.Columns.Add("List");
                                    dataTable.Columns.Add("Column");
                                    DataRow row = dataTable.NewRow();
                                    row["Site"] = site.RootWeb.Title;
                                    row["List"] = list.Title;
                                    row["Column"] = FieldDispalyName;
                                    dataTable.Rows.Add(row);
                                    dataTable.WriteXml(stringWriter);
                                    defDescription = stringWriter.ToString();
                                    // Rebuilt for each item, so the outer catch below reports the
                                    // message belonging to the last item reached.
                                    excepDescription = "The metadata of the field " + field.Title + " in the list " + list.Title + " is not updated.";
                                    try
                                    {
                                        //..Update Moderation information
                                        SPModerationInformation modInfo = item.ModerationInformation;
                                        if (modInfo != null)
                                        {
                                            if (modInfo.Status == SPModerationStatusType.Approved)
                                            {
                                                modInfo.Status = SPModerationStatusType.Pending;
                                                item.UpdateOverwriteVersion();
                                            }
                                        }
                                        SPList orgList = web.Lists[list.Title];

                                        SPListItem oitem = orgList.GetItemByIdSelectedFields(item.ID, field.InternalName);
                                        // The converted value is assigned by field ID; for the
                                        // excluded types below, this assignment is not saved here.
                                        item[field.Id] = ConvertValueToFieldType(field, FieldValue, item);

                                        // Ordinary fields are saved without a new version and
                                        // audited; the object entry names the column's list and
                                        // its default view URL rather than the item's URL.
                                        if (field.Type != SPFieldType.Invalid && field.Type != SPFieldType.ModStat && field.Type != SPFieldType.Computed)
                                        {
                                            item.UpdateOverwriteVersion();

                                            proxy.AddActionEntry("ImportMetadata", defDescription, currentUser, DateTime.UtcNow, "Done", "Success");
                                            proxy.AddAuditObjectEntry(item.DisplayName, list.Title, "Column", list.DefaultViewUrl);
                                            proxy.AddAuditDetailsEntry(FieldDispalyName, value, FieldValue, DateTime.UtcNow, "Done", "Success");
                                        }


                                    }
                                    catch (SPQueryThrottledException exp)
                                    {
                                        SPUtility.TransferToErrorPage(exp.Message);
                                    }
                                    catch (TimeoutException exp)
                                    {
                                        //Logging Exception
                                        Logging.LoggingService.LogError("SPIOService", exp.Message);
                                    }
                                    catch (ThreadAbortException exp)
                                    {
                                        //Logging Exception
                                        Logging.LoggingService.LogError("SPIOService", exp.Message);
                                    }
                                    catch (Exception e)
                                    {
                                        // A failure on one item is logged and audited as Error,
                                        // using the field's internal name rather than its title in
                                        // the detail entry, and the loop continues with the next
                                        // item.
                                        excepDescription = excepDescription + " due to " + e.Message;
                                        //..Logging
                                        Logging.LoggingService.LogError("SPIOService", excepDescription);
                                        proxy.AddActionEntry("ImportMetadata", defDescription, currentUser, DateTime.UtcNow, e.Message, "Error");
                                        proxy.AddAuditObjectEntry(item.DisplayName, list.Title, "SharePointList", item.Url);
                                        proxy.AddAuditDetailsEntry(field.InternalName, value, FieldValue, DateTime.UtcNow, e.Message, "Error");
                                    }
                                }
                                // The position returned with this page drives the next request;
                                // null ends the loop.
                                query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                            } while (query.ListItemCollectionPosition != null);
                        }
                        catch (SPQueryThrottledException exp)
                        {
                            SPUtility.TransferToErrorPage(exp.Message);
                        }
                        catch (TimeoutException exp)
                        {
                            //Logging Exception
                            Logging.LoggingService.LogError("SPIOService", exp.Message);
                        }
                        catch (ThreadAbortException exp)
                        {
                            //Logging Exception
                            Logging.LoggingService.LogError("SPIOService", exp.Message);
                        }

                        catch (Exception ee)
                        {
                            //..Logging
                            Logging.LoggingService.LogError("SPIOService", ee.Message);
                            // Catches failures while fetching a page; it reuses the description
                            // and previous value of the last item processed, or empty strings if
                            // no item was reached.
                            proxy.AddActionEntry("ImportMetadata", defDescription, currentUser, DateTime.UtcNow, excepDescription, "Error");
                            proxy.AddAuditObjectEntry(FieldDispalyName, list.Title, "Column", list.DefaultViewUrl);
                            proxy.AddAuditDetailsEntry(FieldDispalyName, value, FieldValue, DateTime.UtcNow, excepDescription, "Error");
                        }
                    }//if field != null
                    // Saves the list after the cell has been applied to all items, or after a
                    // caught failure.
                    list.Update();
                }
            }
            catch (Exception exp)
            {
                //..Logging
                Logging.LoggingService.LogError("SPIOServiceError", exp.Message);
            }
        }

        /// <summary>
        /// Maps the cell text to the value assigned to the field, according to the field type. A
        /// type with no case below, or a parse that fails, returns the text unchanged. An exception
        /// inside a branch is logged, and the method returns whatever convertedValue held at that
        /// moment, usually the text.
        /// </summary>
        private object ConvertValueToFieldType(SPField field, string value, SPListItem updateitem)
        {
            object convertedValue = value;
            try
            {
                switch (field.Type)
                {
                    // DateTime.TryParse uses the current culture; text that does not parse is
                    // returned as is, and the caller then assigns that text to the field.
                    case SPFieldType.DateTime:
                        DateTime dt;
                        if (DateTime.TryParse(value, out dt))
                            convertedValue = dt;
                        break;
                    // "42" becomes the integer 42; text such as "4.2" or "abc" fails TryParse and
                    // is returned unchanged.
                    case SPFieldType.Integer:
                        int i;
                        if (int.TryParse(value, out i))
                            convertedValue = i;
                        break;
                    // GetNumberValue returns null for a value outside the field's range, so such a
                    // cell leaves the item's value as it is. A non-numeric cell throws inside
                    // GetNumberValue, and the catch below returns the raw string. The text
                    // round-trips through val.ToString() and double.Parse in the same culture, so
                    // "2.5" comes back as 2.5.
                    case SPFieldType.Number:
                        string _number = GetNumberValue(field);
                        object number = updateitem[field.Id];
                        if (_number != null)
                        {
                            number = double.Parse(_number);
                        }
                        convertedValue = number;
                        break;
                    // Lookup fields always receive a collection of lookup values, built by
                    // GetMultiLookupObject from the cell.
                    case SPFieldType.Lookup:
                        convertedValue = GetMultiLookupObject(field as SPFieldLookup);
                        break;
                    // The moderation-status column: it sets the item's approval status directly
                    // rather than returning a value to assign.
                    case SPFieldType.ModStat:
                        // In list mode the item field is null, and for a folder each call concerns
                        // a different child, so both use the item passed in; for a single-item row
                        // the item field is used, which is a separate object for the same item.
                        SPListItem moderatedItem = (item == null || item.Folder != null) ? updateitem : item;
                        SPField modStatField = list.Fields[FieldDispalyName];
                        DORNEMEXServiceApplicationProxy modStatProxy = DORNEMEXServiceClient.GetProxy();
                        remarks = "Field " + FieldDispalyName + " in the list " + list.Title + " is updated to " + FieldValue;
                        exception = "Field " + FieldDispalyName + " in the list " + list.Title + " is not updated to " + FieldValue;
                        url = site.Url + "/" + moderatedItem.Url;
                        StringWriter modStatWriter = new StringWriter();
                        DataTable modStatTable = new DataTable("MetadataUpdate");
                        modStatTable.Columns.Add("Site");
                        modStatTable.Columns.Add("List");
                        modStatTable.Columns.Add("Column");
                        modStatTable.Columns.Add("Value");
                        DataRow modStatRow = modStatTable.NewRow();
                        modStatRow["Site"] = site.RootWeb.Title;
                        modStatRow["List"] = list.Title;
                        modStatRow["Column"] = FieldDispalyName;
                        modStatRow["Value"] = FieldValue;
                        modStatTable.Rows.Add(modStatRow);
                        modStatTable.WriteXml(modStatWriter);
                        Definition = modStatWriter.ToString();
                        try
                        {
                            SPModerationInformation modInfo = moderatedItem.ModerationInformation;
                            if (modInfo != null)
                            {
                                if (modInfo.Status == SPModerationStatusType.Approved)
                                {
                                    modInfo.Status = SPModerationStatusType.Pending;
                                    moderatedItem.UpdateOverwriteVersion();
                                }
                            }
                            // Matching ignores case and compares against the enum names:
                            // "approved" sets Approved and returns its integer value. Text that
                            // names none of the five statuses leaves the status as the demotion
                            // above left it and returns the text.
                            SPModerationStatusType[] statuses = new SPModerationStatusType[] { SPModerationStatusType.Approved, SPModerationStatusType.Denied, SPModerationStatusType.Pending, SPModerationStatusType.Draft, SPModerationStatusType.Scheduled };
                            foreach (SPModerationStatusType status in statuses)
                            {
                                if (string.Equals(FieldValue, status.ToString(), StringComparison.InvariantCultureIgnoreCase))
                                {
                                    // The status is set on the moderation information and saved
                                    // here; the callers skip their own save for this field type,
                                    // so this is the only save of the new status.
                                    modInfo.Status = status;
                                    convertedValue = (int)status;
                                    moderatedItem.UpdateOverwriteVersion();
                                    break;
                                }
                            }
                            // Success entries are written whether or not the text matched one of
                            // the statuses.
                            modStatProxy.AddActionEntry("ImportMetadata", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                            modStatProxy.AddAuditObjectEntry((item ?? updateitem).DisplayName, list.Title, "SharePointListItem", url);
                            modStatProxy.AddAuditDetailsEntry(modStatField.InternalName, old, FieldValue, DateTime.UtcNow, "Done", "Success");
                        }
                        catch (SPQueryThrottledException exp)
                        {
                            SPUtility.TransferToErrorPage(exp.Message);
                        }
                        catch (TimeoutException exp)
                        {
                            //Logging Exception
                            Logging.LoggingService.LogError("SPIOService", exp.Message);
                        }
                        catch (ThreadAbortException exp)
                        {
                            //Logging Exception
                            Logging.LoggingService.LogError("SPIOService", exp.Message);
                        }
                        catch (Exception e)
                        {
                            exception = exception + " due to " + e.Message;
                            //..Logging
                            Logging.LoggingService.LogError("SPIOService", exception);
                            modStatProxy.AddActionEntry("ImportMetadata", Definition, currentUser, DateTime.UtcNow, e.Message, "Error");
                            modStatProxy.AddAuditObjectEntry((item ?? updateitem).DisplayName, list.Title, "SharePointList", url);
                            modStatProxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, e.Message, "Error");
                        }
                        break;

                    // Multi-choice and single-choice values are filtered against the field's
                    // defined choices by the helpers below.
                    case SPFieldType.MultiChoice:
                        convertedValue = GetMultiChoiceValue();
                        break;
                    case SPFieldType.Choice:
                        convertedValue = GetChoiceValue();
                        break;
                    // "yes" and "no", in any case, become "True" and "False"; other text such as
                    // "TRUE" or "1" is returned unchanged.
                    case SPFieldType.Boolean:
                        if (value.ToLower().ToLowerInvariant().Equals("yes"))
                        {
                            convertedValue = "True";
                        }
                        else if (value.ToLower().ToLowerInvariant().Equals("no"))
                        {
                            convertedValue = "False";
                        }
                        break;
                    // Same rule as Number: an out-of-range amount returns the item's current
                    // value, so the item keeps what it had, and an in-range amount is parsed back
                    // to a double.
                    case SPFieldType.Currency:
                        string _currency = GetCurrencyValue(field);
                        object currency = updateitem[field.Id];
                        if (_currency != null)
                        {
                            currency = double.Parse(_currency);
                        }
                        convertedValue = currency;
                        break;
                    // User fields get a collection built from the semicolon-separated names in the
                    // cell.
                    case SPFieldType.User:
                        convertedValue = GetUserObject();
                        break;
                    // Custom field types report Invalid and are told apart by TypeAsString.
                    // BusinessData returns propertyKey's result; the taxonomy helpers write and
                    // audit the item themselves and the text is returned; any other custom type
                    // returns null, which the caller assigns.
                    case SPFieldType.Invalid:
                        if (field.TypeAsString == "BusinessData")
                        {
                            convertedValue = propertyKey(updateitem);
                        }
                        else if (field.TypeAsString.Equals("TaxonomyFieldType"))
                        {
                            GetTaxonomyFieldValueSingle(updateitem);
                        }
                        else if (field.TypeAsString.Equals("TaxonomyFieldTypeMulti"))
                        {
                            GetTaxonomyFieldValueMulti(updateitem);
                        }
                        else
                        {
                            convertedValue = null;
                        }
                        break;
                    // Among computed fields, only the content type column is handled;
                    // ContentTypeUpdate changes it directly, and the text returned here is
                    // assigned by the caller but not saved.
                    case SPFieldType.Computed:
                        if (field.InternalName == "ContentType")
                        {
                            ContentTypeUpdate(updateitem);
                        }
                        break;
                }
            }
            catch (Exception e)
            {
                //..Logging
                Logging.LoggingService.LogError("SPIOServiceError", e.Message);
            }
            return convertedValue;
        }

        /// <summary>
        /// Builds the lookup value for the current cell by searching the lookup's source list for
        /// each semicolon-separated value. Errors are logged, and the values collected so far are
        /// returned.
        /// </summary>
        private SPFieldLookupValueCollection GetMultiLookupObject(SPFieldLookup field)
        {
            SPFieldLookupValueCollection lookupCollection = new SPFieldLookupValueCollection();
            try
            {
                // The source list is found by GUID in this web; if the lookup points to a list
                // that is not in this web, the lookup throws and the catch returns an empty
                // collection.
                SPList sourceList = web.Lists[new Guid(field.LookupList)];
                SPField sourceField = sourceList.Fields[field.LookupField];
                string currFieldValue = FieldValue;
                web.AllowUnsafeUpdates = true;
                // Empty parts are dropped: "Red;;Blue;" gives "Red" and "Blue". Parts are not
                // trimmed, so "Red; Blue" searches for " Blue".
                string[] fldValues = currFieldValue.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
                SPFieldLookupValue lookupValue = new SPFieldLookupValue();
                SPFieldMultiChoiceValue multiValues = new SPFieldMultiChoiceValue();
                foreach (string fieldValue in fldValues)
                {
                    SPQuery query = new SPQuery();
                    query.ViewAttributes = "Scope=\"RecursiveAll\"";
                    query.RowLimit = 100;
                    // The CAML Eq compares the lookup's show field as Text; SecurityElement.Escape
                    // turns characters such as & and < into XML entities, so a value like "A&B"
                    // still forms valid query XML.
                    string forLookupQuery = string.Format("<Where><Eq><FieldRef Name='{0}'/><Value Type='Text'>{1}</Value></Eq></Where>", sourceField.InternalName, SecurityElement.Escape(fieldValue));
                    query.Query = forLookupQuery;
                    SPListItemCollection collection = sourceList.GetItems(query);
                    if (collection != null)
                    {
                        // Each matching item adds an entry with its ID and the cell text: if "Red"
                        // matches items 3 and 7, both are added, and a value with no match adds
                        // nothing. RowLimit caps the matches at 100 per value.
                        foreach (SPListItem itm in collection)
                        {
                            lookupValue = new SPFieldLookupValue(itm.ID, fieldValue);
                            lookupCollection.Add(lookupValue);
                        }
                    }
                    else
                    {
                        //..Logging
                        Logging.LoggingService.LogMessage("SPIOService", "Entered value is not valid");
                    }
                }
            }
            catch (Exception ee)
            {
                //..Logging
                Logging.LoggingService.LogError("SPIOServiceError", ee.Message);
            }

            return lookupCollection;
        }

        /// <summary>
        /// This method will convert the SPFieldUser value to their respective value by validating against user in directory or user information list
        /// </summary>
        private SPFieldUserValueCollection GetUserObject()
        {
            web.AllowUnsafeUpdates = true;
            SPFieldUserValueCollection userColl = new SPFieldUserValueCollection();
            try
            {

                // Split on semicolons without removing empty parts or trimming, so each part is
                // passed to EnsureUser exactly as written.
                string[] sourceUsersArray = FieldValue.Split(';');
                string sourceUser = null;
                SPClaimProviderManager mgr = SPClaimProviderManager.Local;
                foreach (string userName in sourceUsersArray)
                {
                    if (mgr != null)
                    {
                        // The claim decoded is the importing user's, not the one in the cell; its
                        // issuer decides the format used for every name in the cell.
                        SPClaim claim = mgr.DecodeClaim(currentUser);
                        SPOriginalIssuerType issuerType = SPOriginalIssuers.GetIssuerType(claim.OriginalIssuer);
                        string issuerIdentifier = SPOriginalIssuers.GetIssuerIdentifier(claim.OriginalIssuer);
                        string idType;

                        if (issuerType == SPOriginalIssuerType.Windows)
                        {
                            idType = "i:0#.w|";
                            sourceUser = idType + userName;
                        }
                        else if (issuerType == SPOriginalIssuerType.Forms)
                        {
                            idType = "i:0#.f|";
                            sourceUser = idType + issuerIdentifier + "|" + userName;
                        }
                        else if (issuerType == SPOriginalIssuerType.TrustedProvider)
                        {
                            idType = "i:05.t|"; //For users
                            sourceUser = idType + issuerIdentifier + "|" + userName;
                        }
                        else
                        {
                            sourceUser = userName;
                        }
                        // EnsureUser adds the user to the site when needed; a name it cannot
                        // resolve throws, and the catch logs it and returns the users collected
                        // before that name.
                        SPUser objUser = web.EnsureUser(sourceUser);
                        if (objUser != null)
                        {
                            userColl.Add(new SPFieldUserValue(web, objUser.ID, objUser.Name));
                        }
                    }
                }
                // Saves the web after the users have been ensured.
                web.Update();
            }
            catch (Exception e)
            {
                //..Logging
                Logging.LoggingService.LogError("SPIOServiceError", e.Message);
            }
            return userColl;
        }

        /// <summary>
        /// Serialized as SecondaryBdcDetails in the SharePoint SOAP namespace; each instance can
        /// hold further instances, written as BdcValue elements inside a SecondaryBdcValues
        /// element.
        /// </summary>
        [Serializable, XmlType(TypeName = "SecondaryBdcDetails", Namespace = "http://schemas.microsoft.com/sharepoint/soap/")]
        public class SecfldValues
        {
            [XmlElement]
            public string SecfldValue;
            [XmlArray("SecondaryBdcValues"), XmlArrayItem("BdcValue")]
            public List<SecfldValues> SecfieldValues = new List<SecfldValues>();
            internal SecfldValues(string fieldValue)
            {
                this.SecfldValue = fieldValue;
            }
            /// <summary>
            /// XmlSerializer needs a public parameterless constructor; the internal constructor
            /// above sets the value for code in this assembly.
            /// </summary>
            public SecfldValues()
            {
            }
        }
        /// <summary>
        /// Classes to store secondary LOB System Details
        /// </summary>
        [Serializable, XmlType(TypeName = "LobSystemDetails", Namespace = "http://schemas.microsoft.com/sharepoint/soap/")]
        public class LobSystemDetails
        {
            [XmlElement]
            public string PropertyFieldName;
            [XmlElement]
            public string PropertyFieldKey;
            [XmlElement]
            public string EncodedPropertyFieldKey;
            /// <summary>
            /// Serialized as a SecondaryBdcValues element with one BdcValue child for each
            /// name-and-value pair.
            /// </summary>
            [XmlArray("SecondaryBdcValues"), XmlArrayItem("BdcValue")]
            public List<SecondaryBdcDetails> SecondaryBdcValues = new List<SecondaryBdcDetails>();
        }
        [Serializable, XmlType(TypeName = "SecondaryBdcDetails", Namespace = "http://schemas.microsoft.com/sharepoint/soap/")]
        public class SecondaryBdcDetails
        {
            [XmlElement]
            public string SecondaryBdcFieldName;

            [XmlElement]
            public string SecondaryBdcFieldValue;

            /// <summary>
            /// Sets both the name and the value of one secondary BusinessData field in a single
            /// step.
            /// </summary>
            internal SecondaryBdcDetails(string fieldName, string fieldValue)
            {
                this.SecondaryBdcFieldName = fieldName;
                this.SecondaryBdcFieldValue = fieldValue;
            }
            /// <summary>
            /// Public parameterless constructor, needed by XmlSerializer to create instances while
            /// reading XML.
            /// </summary>
            public SecondaryBdcDetails()
            {
            }
        }

        /// <summary>
        /// Returns whatever proKey holds after GetPropertyID runs with the site URL, list ID, field
        /// title, FilterValue and FieldValue, so the result depends entirely on that call's effect
        /// on proKey.
        /// </summary>
        public string propertyKey(SPListItem updateitem)
        {
            GetPropertyID(site.Url, list.ID, FieldDispalyName, FilterValue, FieldValue, updateitem);
            string _propKey = proKey;
            return _propKey;
        }

        /// <summary>
        /// Sets a single-value taxonomy field to the first term in the field's term set that
        /// matches the cell text, then saves and audits. The target depends on the row: each list
        /// item in list mode, each child and the folder in folder mode, or the single item
        /// otherwise.
        /// </summary>
        public void GetTaxonomyFieldValueSingle(SPListItem updateitem)
        {
            DORNEMEXServiceApplicationProxy proxy = DORNEMEXServiceClient.GetProxy();
            try
            {
                // A null result means list mode, where updateitem is each item of the list;
                // otherwise ccitem is the row's folder or item.
                SPListItem ccitem = web.GetListItem(ListTitle);
                web.AllowUnsafeUpdates = true;
                TaxonomyField field = (TaxonomyField)list.Fields[FieldDispalyName];
                TaxonomySession session = new TaxonomySession(site);
                // The term store is chosen by the field's SspId and the term set by its TermSetId,
                // so the cell is matched only within the term set bound to this field.
                TermStore termstore = session.TermStores[field.SspId];
                TermSet termset = termstore.GetTermSet(field.TermSetId);
                
                    // The terms are fetched outside the inner try blocks; if no term matches,
                    // tcoll[0] throws in the inner try below and the failure is audited as Error.
                    TermCollection tcoll = termset.GetTerms(FieldValue, true);
                    if (ccitem == null)
                    {
                        remarks = "Field " + FieldDispalyName + " in the list " + list.Title + " is updated to " + FieldValue;
                        exception = "Field " + FieldDispalyName + " in the list " + list.Title + " is not updated to " + FieldValue;
                        url = site.Url + "/" + updateitem.Url;
                        StringWriter stringWriter = new StringWriter();
                        DataTable dataTable = new DataTable("MetadataUpdate");
                        dataTable.Columns.Add("Site");
                        dataTable.Columns.Add("List");
                        dataTable.Columns.Add("Column");
                        dataTable.Columns.Add("Value");
                        DataRow row = dataTable.NewRow();
                        row["Site"] = site.RootWeb.Title;
                        row["List"] = list.Title;
                        row["Column"] = FieldDispalyName;
                        row["Value"] = FieldValue;
                        dataTable.Rows.Add(row);
                        dataTable.WriteXml(stringWriter);
                        Definition = stringWriter.ToString();
                        proxy = DORNEMEXServiceClient.GetProxy();
                        try
                        {
                            SPModerationInformation modInfo = updateitem.ModerationInformation;
                            if (modInfo != null)
                            {
                                if (modInfo.Status == SPModerationStatusType.Approved)
                                {
                                    modInfo.Status = SPModerationStatusType.Pending;
                                    updateitem.UpdateOverwriteVersion();
                                }
                            }
                            // The first matching term is used, even when several terms in the set
                            // share the label.
                            field.SetFieldValue(updateitem, tcoll[0]);
                            updateitem.UpdateOverwriteVersion();
                            proxy.AddActionEntry("ImportMetadata", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                            proxy.AddAuditObjectEntry(updateitem.DisplayName, list.Title, "SharePointListItem", url);
                            proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, "Done", "Success");
                        }
                        catch (SPQueryThrottledException exp)
                        {
                            SPUtility.TransferToErrorPage(exp.Message);
                        }
                        catch (TimeoutException exp)
                        {
                            //Logging Exception
                            Logging.LoggingService.LogError("SPIOService", exp.Message);
                        }
                        catch (ThreadAbortException exp)
                        {
                            //Logging Exception
                            Logging.LoggingService.LogError("SPIOService", exp.Message);
                        }
                        catch (Exception e)
                        {
                            exception = exception + " due to " + e.Message;
                            //..Logging
                            Logging.LoggingService.LogError("SPIOService", exception);
                            proxy.AddActionEntry("ImportMetadata", Definition, currentUser, DateTime.UtcNow, e.Message, "Error");
                            proxy.AddAuditObjectEntry(updateitem.DisplayName, list.Title, "SharePointList", url);
                            proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, e.Message, "Error");
                        }
                    }//SPListitem
                    else
                    {
                        // Folder mode: the folder's status is reset, but the passed child is
                        // written; after the inner try, the folder is written as well on each
                        // call, so with 50 children it is written once per child and again when
                        // the folder's own conversion runs.
                        if (ccitem.Folder != null)
                        {
                            proxy = DORNEMEXServiceClient.GetProxy();
                            remarks = "Field " + FieldDispalyName + " in the list " + list.Title + " is updated to " + FieldValue;
                            exception = "Field " + FieldDispalyName + " in the list " + list.Title + " is not updated to " + FieldValue;
                            url = site.Url + "/" + updateitem.Url;
                            StringWriter stringWriter = new StringWriter();
                            DataTable dataTable = new DataTable("MetadataUpdate");
                            dataTable.Columns.Add("Site");
                            dataTable.Columns.Add("List");
                            dataTable.Columns.Add("Column");
                            dataTable.Columns.Add("Value");
                            DataRow row = dataTable.NewRow();
                            row["Site"] = site.RootWeb.Title;
                            row["List"] = list.Title;
                            row["Column"] = FieldDispalyName;
                            row["Value"] = FieldValue;
                            dataTable.Rows.Add(row);
                            dataTable.WriteXml(stringWriter);
                            Definition = stringWriter.ToString();
                            try
                            {
                                SPModerationInformation modInfo = ccitem.ModerationInformation;
                                if (modInfo != null)
                                {
                                    if (modInfo.Status == SPModerationStatusType.Approved)
                                    {
                                        modInfo.Status = SPModerationStatusType.Pending;
                                        ccitem.UpdateOverwriteVersion();
                                    }
                                }
                                field.SetFieldValue(updateitem, tcoll[0]);
                                updateitem.UpdateOverwriteVersion();
                                proxy.AddActionEntry("ImportMetadata", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                                proxy.AddAuditObjectEntry(updateitem.DisplayName, list.Title, "SharePointListItem", url);
                                proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, "Done", "Success");
                            }
                            catch (SPQueryThrottledException exp)
                            {
                                SPUtility.TransferToErrorPage(exp.Message);
                            }
                            catch (TimeoutException exp)
                            {
                                //Logging Exception
                                Logging.LoggingService.LogError("SPIOService", exp.Message);
                            }
                            catch (ThreadAbortException exp)
                            {
                                //Logging Exception
                                Logging.LoggingService.LogError("SPIOService", exp.Message);
                            }
                            catch (Exception e)
                            {
                                exception = exception + " due to " + e.Message;
                                //..Logging
                                Logging.LoggingService.LogError("SPIOService", exception);
                                proxy.AddActionEntry("ImportMetadata", Definition, currentUser, DateTime.UtcNow, e.Message, "Error");
                                proxy.AddAuditObjectEntry(updateitem.DisplayName, list.Title, "SharePointList", url);
                                proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, e.Message, "Error");
                            }
                            // Outside the inner try, so a failure here goes to the outer catch and
                            // is audited there a second time.
                            field.SetFieldValue(ccitem, tcoll[0]);
                            ccitem.UpdateOverwriteVersion();
                        }
                        else
                        {

                            // Single item: ccitem is written and updateitem is ignored, since both
                            // refer to the same item.
                            remarks = "Field " + FieldDispalyName + " in the list " + list.Title + " is updated to " + FieldValue;
                            exception = "Field " + FieldDispalyName + " in the list " + list.Title + " is not updated to " + FieldValue;
                            url = site.Url + "/" + ccitem.Url;
                            StringWriter stringWriter = new StringWriter();
                            DataTable dataTable = new DataTable("MetadataUpdate");
                            dataTable.Columns.Add("Site");
                            dataTable.Columns.Add("List");
                            dataTable.Columns.Add("Column");
                            dataTable.Columns.Add("Value");
                            DataRow row = dataTable.NewRow();
                            row["Site"] = site.RootWeb.Title;
                            row["List"] = list.Title;
                            row["Column"] = FieldDispalyName;
                            row["Value"] = FieldValue;
                            dataTable.Rows.Add(row);
                            dataTable.WriteXml(stringWriter);
                            Definition = stringWriter.ToString();
                            proxy = DORNEMEXServiceClient.GetProxy();
                            try
                            {
                                SPModerationInformation modInfo = ccitem.ModerationInformation;
                                if (modInfo != null)
                                {
                                    if (modInfo.Status == SPModerationStatusType.Approved)
                                    {
                                        modInfo.Status = SPModerationStatusType.Pending;
                                        ccitem.UpdateOverwriteVersion();
                                    }
                                }
                                field.SetFieldValue(ccitem, tcoll[0]);
                                ccitem.UpdateOverwriteVersion();
                                // The action entries on this branch are named UpdateMetadata,
                                // while the other branches use ImportMetadata.
                                proxy.AddActionEntry("UpdateMetadata", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                                proxy.AddAuditObjectEntry(ccitem.DisplayName, list.Title, "SharePointListItem", url);
                                proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, "Done", "Success");
                            }
                            catch (SPQueryThrottledException exp)
                            {
                                SPUtility.TransferToErrorPage(exp.Message);
                            }
                            catch (TimeoutException exp)
                            {
                                //Logging Exception
                                Logging.LoggingService.LogError("SPIOService", exp.Message);
                            }
                            catch (ThreadAbortException exp)
                            {
                                //Logging Exception
                                Logging.LoggingService.LogError("SPIOService", exp.Message);
                            }

                            catch (Exception e)
                            {
                                exception = exception + " due to " + e.Message;
                                //..Logging
                                Logging.LoggingService.LogError("SPIOService", exception);
                                proxy.AddActionEntry("UpdateMetadata", Definition, currentUser, DateTime.UtcNow, e.Message, "Error");
                                proxy.AddAuditObjectEntry(ccitem.DisplayName, list.Title, "SharePointList", url);
                                proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, e.Message, "Error");
                            }
                        }
                    }//Else
            }//try
            catch (SPQueryThrottledException exp)
            {
                // The outer catch covers failures in the term lookup and in folder-mode writes; it
                // records the itemDisplayName field as the object name.
                SPUtility.TransferToErrorPage(exp.Message);
            }
            catch (TimeoutException exp)
            {
                //Logging Exception
                Logging.LoggingService.LogError("SPIOService", exp.Message);
            }
            catch (ThreadAbortException exp)
            {
                //Logging Exception
                Logging.LoggingService.LogError("SPIOService", exp.Message);
            }

            catch (Exception e)
            {
                exception = exception + " due to " + e.Message;
                //..Logging
                Logging.LoggingService.LogError("SPIOService", exception);
                proxy.AddActionEntry("ImportMetadata", Definition, currentUser, DateTime.UtcNow, e.Message, "Error");
                proxy.AddAuditObjectEntry(itemDisplayName, list.Title, "SharePointList", url);
                proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, e.Message, "Error");
            }
        }
        /// <summary>
        /// Multi-value form of the taxonomy update: every semicolon-separated label in the cell
        /// must match a term, and all matches are written together, following the same three row
        /// shapes as the single-value version.
        /// </summary>
        public void GetTaxonomyFieldValueMulti(SPListItem updateitem)
        {
            try
            {
                DORNEMEXServiceApplicationProxy proxy;
                SPListItem ccitem = web.GetListItem(ListTitle);
                web.AllowUnsafeUpdates = true;
                TaxonomyField field = (TaxonomyField)list.Fields[FieldDispalyName];
                TaxonomySession session = new TaxonomySession(site);
                TermStore termstore = session.TermStores[field.SspId];
                TermSet termset = termstore.GetTermSet(field.TermSetId);
                List<Term> myTaxonomyTerms = new List<Term>();
                // Split on semicolons without trimming, so "A; B" looks up "A" and " B".
                string[] value = FieldValue.Split(';');

                foreach (string delValue in value)
                {
                    // A label with no term throws on tcoll[0] before any item is touched; the
                    // outer catch then redirects to the error page and logs it, with no audit
                    // entries.
                    TermCollection tcoll = termset.GetTerms(delValue, true);
                    myTaxonomyTerms.Add(tcoll[0]);
                }
                if (ccitem == null)
                {
                    proxy = DORNEMEXServiceClient.GetProxy();
                    remarks = "Field " + FieldDispalyName + " in the list " + list.Title + " is updated to " + FieldValue;
                    exception = "Field " + FieldDispalyName + " in the list " + list.Title + " is not updated to " + FieldValue;
                    url = site.Url + "/" + updateitem.Url;
                    StringWriter stringWriter = new StringWriter();
                    DataTable dataTable = new DataTable("MetadataUpdate");
                    dataTable.Columns.Add("Site");
                    dataTable.Columns.Add("List");
                    dataTable.Columns.Add("Column");
                    dataTable.Columns.Add("Value");
                    DataRow row = dataTable.NewRow();
                    row["Site"] = site.RootWeb.Title;
                    row["List"] = list.Title;
                    row["Column"] = FieldDispalyName;
                    row["Value"] = FieldValue;
                    dataTable.Rows.Add(row);
                    dataTable.WriteXml(stringWriter);
                    Definition = stringWriter.ToString();
                    try
                    {
                        //..Update Moderation information
                        SPModerationInformation modInfo = updateitem.ModerationInformation;
                        if (modInfo != null)
                        {
                            if (modInfo.Status == SPModerationStatusType.Approved)
                            {
                                modInfo.Status = SPModerationStatusType.Pending;
                                updateitem.UpdateOverwriteVersion();
                            }
                        }
                        // The whole list of terms is written in one SetFieldValue call, and the
                        // item is saved without a new version.
                        field.SetFieldValue(updateitem, myTaxonomyTerms);
                        updateitem.UpdateOverwriteVersion();
                        proxy.AddActionEntry("ImportMetadata", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                        proxy.AddAuditObjectEntry(updateitem.DisplayName, list.Title, "SharePointListItem", url);
                        proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, "Done", "Success");
                    }
                    catch (SPQueryThrottledException exp)
                    {
                        SPUtility.TransferToErrorPage(exp.Message);
                    }
                    catch (TimeoutException exp)
                    {
                        //Logging Exception
                        Logging.LoggingService.LogError("SPIOService", exp.Message);
                    }
                    catch (ThreadAbortException exp)
                    {
                        //Logging Exception
                        Logging.LoggingService.LogError("SPIOService", exp.Message);
                    }

                    catch (Exception e)
                    {
                        exception = exception + " due to " + e.Message;
                        //..Logging
                        Logging.LoggingService.LogError("SPIOService", exception);
                        proxy.AddActionEntry("ImportMetadata", Definition, currentUser, DateTime.UtcNow, e.Message, "Error");
                        proxy.AddAuditObjectEntry(itemDisplayName, list.Title, "SharePointList", url);
                        proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, e.Message, "Error");
                    }
                }
                else
                {
                    if (ccitem.Folder != null)
                    {
                        proxy = DORNEMEXServiceClient.GetProxy();
                        remarks = "Field " + FieldDispalyName + " in the list " + list.Title + " is updated to " + FieldValue;
                        exception = "Field " + FieldDispalyName + " in the list " + list.Title + " is not updated to " + FieldValue;
                        url = site.Url + "/" + ccitem.Url;
                        StringWriter stringWriter = new StringWriter();
                        DataTable dataTable = new DataTable("MetadataUpdate");
                        dataTable.Columns.Add("Site");
                        dataTable.Columns.Add("List");
                        dataTable.Columns.Add("Column");
                        dataTable.Columns.Add("Value");
                        DataRow row = dataTable.NewRow();
                        row["Site"] = site.RootWeb.Title;
                        row["List"] = list.Title;
                        row["Column"] = FieldDispalyName;
                        row["Value"] = FieldValue;
                        dataTable.Rows.Add(row);
                        dataTable.WriteXml(stringWriter);
                        Definition = stringWriter.ToString();
                        try
                        {
                            //..Update Moderation information
                            SPModerationInformation modInfo = ccitem.ModerationInformation;
                            if (modInfo != null)
                            {
                                if (modInfo.Status == SPModerationStatusType.Approved)
                                {
                                    modInfo.Status = SPModerationStatusType.Pending;
                                    ccitem.UpdateOverwriteVersion();
                                }
                            }
                            field.SetFieldValue(updateitem, myTaxonomyTerms);
                            updateitem.UpdateOverwriteVersion();
                            proxy.AddActionEntry("ImportMetadata", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                            proxy.AddAuditObjectEntry(updateitem.DisplayName, list.Title, "SharePointListItem", url);
                            proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, "Done", "Success");
                        }
                        catch (SPQueryThrottledException exp)
                        {
                            SPUtility.TransferToErrorPage(exp.Message);
                        }
                        catch (TimeoutException exp)
                        {
                            //Logging Exception
                            Logging.LoggingService.LogError("SPIOService", exp.Message);
                        }
                        catch (ThreadAbortException exp)
                        {
                            //Logging Exception
                            Logging.LoggingService.LogError("SPIOService", exp.Message);
                        }

                        catch (Exception e)
                        {
                            exception = exception + " due to " + e.Message;
                            //..Logging
                            Logging.LoggingService.LogError("SPIOService", exception);
                            proxy.AddActionEntry("ImportMetadata", Definition, currentUser, DateTime.UtcNow, e.Message, "Error");
                            proxy.AddAuditObjectEntry(updateitem.DisplayName, list.Title, "SharePointList", url);
                            proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, e.Message, "Error");
                        }
                        // As in the single-value version, the folder is written again on each call
                        // after the passed child.
                        field.SetFieldValue(ccitem, myTaxonomyTerms);
                        ccitem.UpdateOverwriteVersion();
                    }
                    else
                    {
                        // Single item: no moderation reset happens on this branch before the terms
                        // are written to ccitem.
                        proxy = DORNEMEXServiceClient.GetProxy();
                        try
                        {

                            remarks = "Field " + FieldDispalyName + " in the list " + list.Title + " is updated to " + FieldValue;
                            exception = "Field " + FieldDispalyName + " in the list " + list.Title + " is not updated to " + FieldValue;
                            url = site.Url + "/" + ccitem.Url;
                            StringWriter stringWriter = new StringWriter();
                            DataTable dataTable = new DataTable("MetadataUpdate");
                            dataTable.Columns.Add("Site");
                            dataTable.Columns.Add("List");
                            dataTable.Columns.Add("Column");
                            dataTable.Columns.Add("Value");
                            DataRow row = dataTable.NewRow();
                            row["Site"] = site.RootWeb.Title;
                            row["List"] = list.Title;
                            row["Column"] = FieldDispalyName;
                            row["Value"] = FieldValue;
                            dataTable.Rows.Add(row);
                            dataTable.WriteXml(stringWriter);
                            Definition = stringWriter.ToString();
                            field.SetFieldValue(ccitem, myTaxonomyTerms);
                            ccitem.UpdateOverwriteVersion();
                            proxy.AddActionEntry("ImportMetadata", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                            proxy.AddAuditObjectEntry(ccitem.DisplayName, list.Title, "SharePointListItem", url);
                            proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, "Done", "Success");
                        }
                        catch (SPQueryThrottledException exp)
                        {
                            SPUtility.TransferToErrorPage(exp.Message);
                        }
                        catch (TimeoutException exp)
                        {
                            //Logging Exception
                            Logging.LoggingService.LogError("SPIOService", exp.Message);
                        }
                        catch (ThreadAbortException exp)
                        {
                            //Logging Exception
                            Logging.LoggingService.LogError("SPIOService", exp.Message);
                        }

                        catch (Exception e)
                        {
                            exception = exception + " due to " + e.Message;
                            //..Logging
                            Logging.LoggingService.LogError("SPIOService", exception);
                            proxy.AddActionEntry("ImportMetadata", Definition, currentUser, DateTime.UtcNow, e.Message, "Error");
                            proxy.AddAuditObjectEntry(ccitem.DisplayName, list.Title, "SharePointList", url);
                            proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, e.Message, "Error");
                        }
                    }
                }//else
            }
            catch (SPQueryThrottledException exp)
            {
                // Unlike the single-value version, the outer catch redirects to the error page for
                // any exception, not only for throttled queries.
                SPUtility.TransferToErrorPage(exp.Message);
                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOService", exp.Message);
            }
            catch (Exception e)
            {
                SPUtility.TransferToErrorPage(e.Message);
                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOService", e.Message);
            }
        }

        /// <summary>
        /// This method will update the choice field
        /// </summary>
        public string GetChoiceValue()
        {
            // Returns the cell text only when it is one of the field's defined choices, and null
            // otherwise; the caller assigns the result, so a null clears the item's choice.
            string result = null;
            try
            {
                // The cast throws for a field that is not a choice field; the catch logs it and
                // returns null.
                SPFieldChoice field = (SPFieldChoice)list.Fields[FieldDispalyName];
                List<string> choiceFields = new List<string>();
                foreach (string choiceField in field.Choices)
                {
                    choiceFields.Add(choiceField);
                }
                // The match is exact and case-sensitive: with choices "High" and "Low", "High"
                // returns "High", while "high" or " High" returns null.
                if (choiceFields.Contains(FieldValue))
                    result = FieldValue;
                else
                    result = null;
                field.RelatedField = result;
            }
            catch (Exception e)
            {
                //..Logging
                Logging.LoggingService.LogError("SPIOServiceError", e.Message);
            }
            return result;
        }

        /// <summary>
        /// This method will update the multichoice field
        /// </summary>
        public SPFieldMultiChoiceValue GetMultiChoiceValue()
        {
            // Builds a multi-choice value from the cell, keeping only parts that exactly match a
            // defined choice; nothing matching gives an empty value.
            SPFieldMultiChoiceValue multiChoiceVals = new SPFieldMultiChoiceValue();
            try
            {
                SPFieldMultiChoice field = (SPFieldMultiChoice)list.Fields[FieldDispalyName];
                string[] tmpchoiceVal = null;
                // A semicolon takes precedence over a comma: "A;B,C" splits into "A" and "B,C",
                // and text with neither character is matched whole.
                if (FieldValue.Contains(';'))
                    tmpchoiceVal = FieldValue.Split(';');
                else if (FieldValue.Contains(','))
                    tmpchoiceVal = FieldValue.Split(',');
                List<string> choiceFields = new List<string>();
                foreach (string choiceField in field.Choices)
                {
                    choiceFields.Add(choiceField);
                }
                if (tmpchoiceVal != null)
                {
                    foreach (string choiceVal in tmpchoiceVal)
                    {
                        // Parts that are not choices are dropped without logging, and parts are
                        // not trimmed, so "A; B" keeps "A" and drops " B".
                        if (choiceFields.Contains(choiceVal))
                            multiChoiceVals.Add(choiceVal);
                    }
                }
                else
                {
                    if (choiceFields.Contains(FieldValue))
                        multiChoiceVals.Add(FieldValue);
                }
            }
            catch (Exception e)
            {
                //..Logging
                Logging.LoggingService.LogError("SPIOServiceError", e.Message);
            }
            return multiChoiceVals;
        }

        /// <summary>
        /// Checks the cell against the number field's minimum and maximum and returns it as text,
        /// or null when it is out of range.
        /// </summary>
        public string GetNumberValue(SPField field)
        {
            string result = null;
            SPFieldNumber myField = field as SPFieldNumber;
            double min = myField.MinimumValue;
            double max = myField.MaximumValue;
            // double.Parse uses the current culture and throws on non-numeric text; that exception
            // reaches ConvertValueToFieldType's catch.
            double val = double.Parse(FieldValue);//..string to double
            // With a minimum of 0 and a maximum of 100, "150" logs an error and returns null, so
            // the caller keeps the item's current value, while "42.5" returns "42.5".
            if (val < min || val > max)
            {
                result = null;
                Logging.LoggingService.LogError("SPIOServiceError", "Specified value is out of range");
            }
            else
            {
                result = val.ToString();
            }
            return result;
        }
        /// <summary>
        /// Same range check as GetNumberValue, against the currency field's limits; the caller
        /// parses the result back to a double.
        /// </summary>
        public string GetCurrencyValue(SPField field)
        {
            string result = null;
            SPFieldCurrency myField = field as SPFieldCurrency;
            double min = myField.MinimumValue;
            double max = myField.MaximumValue;
            double val = double.Parse(FieldValue);//..string to double
            if (val < min || val > max)
            {
                result = null;
                Logging.LoggingService.LogError("SPIOServiceError", "Specified value is out of range");
            }
            else
            {
                result = val.ToString();
            }
            return result;
        }

        /// <summary>
        /// Changes an item's content type to the list content type named in the cell, only when the
        /// current and target IDs share one of three prefixes, and audits each change. It handles
        /// list mode, folder mode and single-item mode separately, mirroring the taxonomy helpers.
        /// </summary>
        public void ContentTypeUpdate(SPListItem updateitem)
        {
            DORNEMEXServiceApplicationProxy proxy = DORNEMEXServiceClient.GetProxy();

            // A null result means list mode, where updateitem is each item of the list; otherwise
            // ccitem is the row's folder or item.
            SPListItem ccitem = web.GetListItem(ListTitle);
            web.AllowUnsafeUpdates = true;
            if (ccitem == null)
            {
                web.AllowUnsafeUpdates = true;
                SPField field = list.Fields[FieldDispalyName];
                string contentTypeId1 = string.Empty;
                try
                {
                    // The content type is looked up by name among the list's content types. An
                    // unknown name is logged and leaves the ID empty, so no prefix check matches
                    // and nothing is changed or audited on this branch.
                    SPContentType type = list.ContentTypes[FieldValue];
                    contentTypeId1 = type.Id.ToString();
                }
                catch
                {
                    //..Logging
                    Logging.LoggingService.LogError("SPIOServiceError", "The specified content type " + FieldValue + " is not associated with the list " + list.Title);
                }
                List<int> ItemID = new List<int>();
                SPContentType type1 = updateitem.ContentType;
                string contentTypeIdx = type1.Id.ToString();
                // Both IDs must start with the same prefix, and the first check does not apply in
                // document libraries. Because the prefixes overlap, target "0x0101AB" and current
                // "0x0101CD" in a list that is not a document library pass both the first and
                // second checks, so the ID is added twice and the item is processed twice.
                if (contentTypeId1.StartsWith("0x01", StringComparison.InvariantCultureIgnoreCase) && contentTypeIdx.StartsWith("0x01", StringComparison.InvariantCultureIgnoreCase) && list.BaseTemplate != SPListTemplateType.DocumentLibrary)
                {
                    ItemID.Add(updateitem.ID);
                }
                if (contentTypeId1.StartsWith("0x0101", StringComparison.InvariantCultureIgnoreCase) && contentTypeIdx.StartsWith("0x0101", StringComparison.InvariantCultureIgnoreCase))
                {
                    ItemID.Add(updateitem.ID);
                }
                if (contentTypeId1.StartsWith("0x0120", StringComparison.InvariantCultureIgnoreCase) && contentTypeIdx.StartsWith("0x0120", StringComparison.InvariantCultureIgnoreCase))
                {
                    ItemID.Add(updateitem.ID);
                }

                foreach (int itemId in ItemID)
                {
                    int _itemId = itemId;
                    try
                    {
                        // GetItemById loads a fresh copy of the item, so the change is made on
                        // current data rather than on the object passed in.
                        SPListItem updatedItem = list.GetItemById(_itemId);
                        remarks = "Field " + FieldDispalyName + " in the list " + list.Title + " is updated to " + FieldValue;
                        exception = "Field " + FieldDispalyName + " in the list " + list.Title + " is not updated to " + FieldValue;
                        url = site.RootWeb.Url + "/" + updatedItem.Url;
                        StringWriter stringWriter = new StringWriter();
                        DataTable dataTable = new DataTable("MetadataUpdate");
                        dataTable.Columns.Add("Site");
                        dataTable.Columns.Add("List");
                        dataTable.Columns.Add("Column");
                        dataTable.Columns.Add("Value");
                        DataRow row = dataTable.NewRow();
                        row["Site"] = site.RootWeb.Title;
                        row["List"] = list.Title;
                        row["Column"] = field.Title;
                        row["Value"] = FieldValue;
                        dataTable.Rows.Add(row);
                        dataTable.WriteXml(stringWriter);
                        Definition = stringWriter.ToString();
                        SPModerationInformation modInfo = updatedItem.ModerationInformation;
                        if (modInfo != null)
                        {
                            if (modInfo.Status == SPModerationStatusType.Approved)
                            {
                                modInfo.Status = SPModerationStatusType.Pending;
                                updatedItem.UpdateOverwriteVersion();
                            }
                        }
                        // The content type is changed by writing the ID string into ContentTypeId,
                        // and the item is saved without a new version.
                        updatedItem["ContentTypeId"] = contentTypeId1;
                        updatedItem.UpdateOverwriteVersion();
                        proxy.AddActionEntry("ImportMetadata", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                        // The object entry uses the passed item's name and the type
                        // SharePointList, even on success.
                        proxy.AddAuditObjectEntry(updateitem.DisplayName, list.Title, "SharePointList", url);
                        proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, "Done", "Success");
                    }
                    catch (Exception e)
                    {
                        exception = exception + " due to " + e.Message;
                        //..Logging
                        Logging.LoggingService.LogError("SPIOService", exception);
                        proxy.AddActionEntry("ImportMetadata", Definition, currentUser, DateTime.UtcNow, e.Message, "Error");
                        proxy.AddAuditObjectEntry(updateitem.DisplayName, list.Title, "SharePointList", url);
                        proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, e.Message, "Error");
                    }
                }
            }//SPListitem
            else
            {
                // Folder mode: the same checks run against updateitem, which is each child in turn
                // and finally the folder itself.
                if (ccitem.Folder != null)
                {
                    web.AllowUnsafeUpdates = true;
                    SPField field = list.Fields[FieldDispalyName];
                    string contentTypeId = string.Empty;
                    try
                    {
                        SPContentType type = list.ContentTypes[FieldValue];
                        contentTypeId = type.Id.ToString();
                    }
                    catch
                    {
                        //..Logging
                        Logging.LoggingService.LogError("SPIOServiceError", "The specified content type " + FieldValue + " is not associated with the list " + list.Title);
                    }
                    List<int> ItemID = new List<int>();
                    SPContentType type2 = updateitem.ContentType;
                    string contentTypeIdx = type2.Id.ToString();
                    if (contentTypeId.StartsWith("0x01", StringComparison.InvariantCultureIgnoreCase) && contentTypeIdx.StartsWith("0x01", StringComparison.InvariantCultureIgnoreCase) && list.BaseTemplate != SPListTemplateType.DocumentLibrary)
                    {
                        ItemID.Add(updateitem.ID);
                    }
                    if (contentTypeId.StartsWith("0x0101", StringComparison.InvariantCultureIgnoreCase) && contentTypeIdx.StartsWith("0x0101", StringComparison.InvariantCultureIgnoreCase))
                    {
                        ItemID.Add(updateitem.ID);
                    }
                    if (contentTypeId.StartsWith("0x0120", StringComparison.InvariantCultureIgnoreCase) && contentTypeIdx.StartsWith("0x0120", StringComparison.InvariantCultureIgnoreCase))
                    {
                        ItemID.Add(updateitem.ID);
                    }

                    foreach (int itemId in ItemID)
                    {
                        int _itemId = itemId;
                        try
                        {
                            SPListItem updatedItem = list.GetItemById(_itemId);
                            remarks = "Field " + FieldDispalyName + " in the list " + list.Title + " is updated to " + FieldValue;
                            exception = "Field " + FieldDispalyName + " in the list " + list.Title + " is not updated to " + FieldValue;
                            url = site.RootWeb.Url + "/" + updatedItem.Url;
                            StringWriter stringWriter = new StringWriter();
                            DataTable dataTable = new DataTable("MetadataUpdate");
                            dataTable.Columns.Add("Site");
                            dataTable.Columns.Add("List");
                            dataTable.Columns.Add("Column");
                            dataTable.Columns.Add("Value");
                            DataRow row = dataTable.NewRow();
                            row["Site"] = site.RootWeb.Title;
                            row["List"] = list.Title;
                            row["Column"] = field.Title;
                            row["Value"] = FieldValue;
                            dataTable.Rows.Add(row);
                            dataTable.WriteXml(stringWriter);
                            Definition = stringWriter.ToString();
                            SPModerationInformation modInfo = updatedItem.ModerationInformation;
                            if (modInfo != null)
                            {
                                if (modInfo.Status == SPModerationStatusType.Approved)
                                {
                                    modInfo.Status = SPModerationStatusType.Pending;
                                    updatedItem.UpdateOverwriteVersion();
                                }
                            }
                            updatedItem["ContentTypeId"] = contentTypeId;
                            updatedItem.UpdateOverwriteVersion();
                            proxy.AddActionEntry("ImportMetadata", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                            // The object entry names the folder from the row URL, while the URL is
                            // the child's.
                            proxy.AddAuditObjectEntry(ccitem.DisplayName, list.Title, "SharePointList", url);
                            proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, "Done", "Success");
                        }
                        catch (Exception e)
                        {
                            exception = exception + " due to " + e.Message;
                            //..Logging
                            Logging.LoggingService.LogError("SPIOService", exception);
                            // This failure entry records the web's current user login rather than
                            // the currentUser field.
                            proxy.AddActionEntry("UpdateMetadata", Definition, web.CurrentUser.LoginName.ToString(), DateTime.UtcNow, e.Message, "Error");
                            proxy.AddAuditObjectEntry(ccitem.DisplayName, list.Title, "SharePointList", url);
                            proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, e.Message, "Error");
                        }
                    }
                }
                else
                {
                    // Single item: the checks compare against ccitem's own content type, and
                    // ccitem is written in place.
                    web.AllowUnsafeUpdates = true;
                    SPField field = list.Fields[FieldDispalyName];
                    string contentTypeId2 = string.Empty;
                    try
                    {
                        SPContentType type = list.ContentTypes[FieldValue];
                        contentTypeId2 = type.Id.ToString();
                    }
                    catch
                    {
                        //..Logging
                        Logging.LoggingService.LogError("SPIOServiceError", "The specified content type " + FieldValue + " is not associated with the list " + list.Title);
                    }
                    List<int> ItemID = new List<int>();
                    SPContentType type3 = ccitem.ContentType;
                    string contentTypeIdx = type3.Id.ToString();
                    //..Update Moderation information
                    SPModerationInformation modInfo = ccitem.ModerationInformation;
                    if (modInfo != null)
                    {
                        if (modInfo.Status == SPModerationStatusType.Approved)
                        {
                            modInfo.Status = SPModerationStatusType.Pending;
                            ccitem.UpdateOverwriteVersion();
                        }
                    }
                    try
                    {

                        exception = "Field " + FieldDispalyName + " in the list " + list.Title + " is not updated to " + FieldValue;
                        url = site.RootWeb.Url + "/" + ccitem.Url;
                        StringWriter stringWriter = new StringWriter();
                        DataTable dataTable = new DataTable("MetadataUpdate");
                        dataTable.Columns.Add("Site");
                        dataTable.Columns.Add("List");
                        dataTable.Columns.Add("Column");
                        dataTable.Columns.Add("Value");
                        DataRow row = dataTable.NewRow();
                        row["Site"] = site.RootWeb.Title;
                        row["List"] = list.Title;
                        row["Column"] = field.Title;
                        row["Value"] = FieldValue;
                        dataTable.Rows.Add(row);
                        dataTable.WriteXml(stringWriter);
                        Definition = stringWriter.ToString();
                        // Each check that matches writes and saves, so overlapping prefixes can
                        // save the item two or three times with the same ID.
                        if (contentTypeId2.StartsWith("0x01", StringComparison.InvariantCultureIgnoreCase) && contentTypeIdx.StartsWith("0x01", StringComparison.InvariantCultureIgnoreCase) && list.BaseTemplate != SPListTemplateType.DocumentLibrary)
                        {
                            ccitem["ContentTypeId"] = contentTypeId2;
                            ccitem.UpdateOverwriteVersion();
                        }
                        if (contentTypeId2.StartsWith("0x0101", StringComparison.InvariantCultureIgnoreCase) && contentTypeIdx.StartsWith("0x0101", StringComparison.InvariantCultureIgnoreCase))
                        {
                            ccitem["ContentTypeId"] = contentTypeId2;
                            ccitem.UpdateOverwriteVersion();
                        }
                        if (contentTypeId2.StartsWith("0x0120", StringComparison.InvariantCultureIgnoreCase) && contentTypeIdx.StartsWith("0x0120", StringComparison.InvariantCultureIgnoreCase))
                        {
                            ccitem["ContentTypeId"] = contentTypeId2;
                            ccitem.UpdateOverwriteVersion();
                        }
                        // The success entries are written whether or not any check matched.
                        proxy.AddActionEntry("ImportMetadata", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                        proxy.AddAuditObjectEntry(ccitem.DisplayName, list.Title, "SharePointList", url);
                        proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, "Done", "Success");
                    }
                    catch (Exception e)
                    {
                        exception = exception + " due to " + e.Message;
                        //..Logging
                        Logging.LoggingService.LogError("SPIOService", exception);
                        proxy.AddActionEntry("ImportMetadata", Definition, currentUser, DateTime.UtcNow, e.Message, "Error");
                        proxy.AddAuditObjectEntry(ccitem.DisplayName, list.Title, "SharePointList", url);
                        proxy.AddAuditDetailsEntry(FieldDispalyName, old, FieldValue, DateTime.UtcNow, e.Message, "Error");
                    }
                }
            }//Else
        }
        #endregion
    }
}
