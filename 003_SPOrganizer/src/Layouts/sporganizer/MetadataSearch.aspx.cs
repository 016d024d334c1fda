/*
 * Runs a search page that turns free-text boxes, a result-type choice and up to five field filters
 * into one keyword query, limited to the current site collection, and shows the hits in a grid.
 * Page_Load reads the installed SharePoint product from the registry on every request, and
 * productVersion then picks the Foundation or the Office Server search API. A search saves the
 * finished query in view state, and the export button reruns it and streams the rows as an .xlsx
 * file built by ExportSheet. First loads also check the license state and may redirect away.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Microsoft.Win32;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.Search.Query;
using Microsoft.Office.Server.Search.Administration;
using System.IO;
using SPOrganizer.Common;
using SPOrganizer.Common.Model;
using SPOrganizer.CONTROLTEMPLATES.Pelvera.DORNEMEX;
using ZalvaVik;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;


namespace SPOrganizer.Layouts.sporganizer
{
    public partial class MetadataSearch : SPOLayoutPageBase
    {
        /// <summary>
        /// XML of the audit row that ExportFoundationClass writes and sends with its audit entries.
        /// It stays empty on the server path, which never fills it.
        /// </summary>
        public string Definition = string.Empty;
        /// <summary>
        /// Page_Load sets this on every request from the SPProduct map. The value "Windows
        /// SharePoint" sends searches and exports to the Foundation API, and any other value, empty
        /// included, sends them to the Office Server API.
        /// </summary>
        public string productVersion = string.Empty;
        /// <summary>
        /// Registry key under HKLM whose value data are installed product names, looked up in
        /// SPProduct.
        /// </summary>
        private const string SHAREPOINT_PRODUCTS_KEY = "SOFTWARE\\Microsoft\\Shared Tools\\Web Server Extensions\\14.0\\WSS\\InstalledProducts\\";
        /// <summary>
        /// Upper bound checked when adding filter rows. The page declares the rows Filter1 to
        /// Filter5.
        /// </summary>
        private const int MAX_FILTERS = 5;
        /// <summary>
        /// Holds the clause built for the current filter, so that a clause without a value can be
        /// cut off the end of advancedQuery by its length.
        /// </summary>
        public string singleQuery = string.Empty;
        /// <summary>
        /// multiple counts the filters kept so far in a search, so only the first kept one goes in
        /// without AND/OR. IsAndChecked holds the current filter's choice. ExportQuery is the
        /// complete query text, saved in view state for the export.
        /// </summary>
        public int multiple = 0; bool IsAndChecked = true; public string ExportQuery = string.Empty;
        /// <summary>
        /// Spreadsheet column number for the next cell. ColumnNameFromIndex raises it by one on
        /// each call, so the header and each data row walk across columns A, B, C. Data rows reset
        /// it to 1.
        /// </summary>
        public uint columnReferenceIndex = 1;
        /// <summary>
        /// Spreadsheet row number written into cell references: 1 for the header, then 2 onward for
        /// data rows.
        /// </summary>
        public uint rowReferenceIndex = 1;
        private string queryText;
        /// <summary>
        /// fldName, fldValue and Operator hold the filter being processed. ConvertQSToCAMLFormat
        /// reads fldValue from here, so it must be set before that call.
        /// </summary>
        public string fldName;
        public string fldValue;
        public string Operator;
        /// <summary>
        /// Holds "AND" or "OR" from the filter's checkbox, or is empty when only one filter row is
        /// shown.
        /// </summary>
        public string filterOption;
        /// <summary>
        /// Accumulates the filter clauses. It starts as null, which string concatenation treats as
        /// empty, so a search with no filters adds nothing.
        /// </summary>
        public string advancedQuery;
        /// <summary>
        /// Temporary workbook path: a new GUID file name under the common application data folder.
        /// It is made once per page instance, written by ExportSheet and deleted after it is sent.
        /// </summary>
        public string filePath = string.Format("{0}\\{1}.xlsx", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), Guid.NewGuid().ToString());
        /// <summary>
        /// File name the browser sees: the current web's title, an underscore, a yyyyMMddHHmmss
        /// time stamp, then .xlsx. As a field initializer it needs SPContext.Current at the moment
        /// the page object is built.
        /// </summary>
        public string fldname = string.Format("{0}_{1}{2}", SPContext.Current.Web.Title, DateTime.Now.ToString("yyyyMMddHHmmss"), ".xlsx");
        /// <summary>
        /// Receives the rows of the rerun query in btnExport_Click before they go to ExportSheet.
        /// </summary>
        public DataTable ExportTable = new DataTable();


        /// <summary>
        /// ExportFoundationClass sets this to the query it runs. ExportServerClass leaves it unset.
        /// </summary>
        public string QueryText
        {
            get
            {
                return queryText;
            }
            set
            {
                queryText = value;
            }
        }

        /// <summary>
        /// Page load event
        /// </summary>
        /// <param name="sender">sender</param>
        /// <param name="e">e</param>
        protected void Page_Load(object sender, EventArgs e)
        {
            // License checks and the starting layout run only on the first request. Postbacks keep
            // whatever layout the event handlers set.
            if (!IsPostBack)
            {
                btnExport.Visible = false;
                kwQuerySection.Visible = true;
                frmsec1.Visible = true;
                btnSection.Visible = true;
                lnkBtnHideColumn.Visible = false;
                FennodexLicenseEvaluator webEvaluator = new FennodexLicenseEvaluator();

                Fennodex_LicWebEvaluation objvsswebeval = new Fennodex_LicWebEvaluation();
                EvalChecker objEvalChecker = new EvalChecker();
                bool isEvalInfoMailSent = objEvalChecker.CheckEval(false, false);
                // An expired evaluation sends the user to the page named by lcFPageUrl in the
                // layouts folder.
                if (Product.EvalType == Product.EvalTypeEnum.Expired)
                {
                    SPUtility.Redirect(SPOUIConstants.lcFPageUrl, SPRedirectFlags.RelativeToLayoutsPage, Context);
                }
                // In evaluation mode the license link shows the current day and the total length
                // of the evaluation, and it points to the settings page. The fifth entry of the
                // service's license details is then compared with the current site collection URL.
                // A different site, or a value equal to lstrHTTP, redirects away.
                if (Product.EvalType == Product.EvalTypeEnum.Eval)
                {
                    licenseHyperLinkButton.Text = SPOUIConstants.lcLicenseLastDayMsg + objvsswebeval.GetNthDay() + SPOUIConstants.lcLicenseDaysRemaining + objvsswebeval.GetTotalPeriod() + SPOUIConstants.lcLicenseDaysOfTotalEvaluationDays;
                    licenseHyperLinkButton.NavigateUrl = SPContext.Current.Web.Url + SPOUIConstants.lstrFPsettings;
                    DORNEMEX.Service.DORNEMEXServiceApplicationProxy serviceProxy = DORNEMEX.Service.DORNEMEXServiceClient.GetProxy();
                    List<string> l_oDataList = serviceProxy.LicenseDetails();
                    string l_oStrSiteUrl = l_oDataList[4];
                    if (!string.Equals(SPContext.Current.Site.Url, l_oStrSiteUrl))
                    {
                        SPUtility.Redirect(SPOUIConstants.lcFPageUrl, SPRedirectFlags.RelativeToLayoutsPage, Context);
                    }
                    if (string.Equals(l_oStrSiteUrl, SPOUIConstants.lstrHTTP))
                    {
                        SPUtility.Redirect(SPOUIConstants.lstrEvalExpiredPage, SPRedirectFlags.RelativeToLayoutsPage, Context);
                    }
                }
                // NFR licenses show the same day count but skip the site checks.
                if (Product.EvalType == Product.EvalTypeEnum.NFRLicense)
                {
                    licenseHyperLinkButton.Text = SPOUIConstants.lcLicenseLastDayMsg + objvsswebeval.GetNthDay() + SPOUIConstants.lcLicenseDaysRemaining + objvsswebeval.GetTotalPeriod() + SPOUIConstants.lcLicenseDaysOfTotalEvaluationDays;
                }
                // These two license types hide the license bar and link, overriding what the
                // evaluation branches set above.
                if (Product.LicenseType == SPOUIConstants.lcBURS || Product.LicenseType == SPOUIConstants.lcLicTypeDEVLicense)
                {
                    lictbar.Visible = false;
                    licenseHyperLinkButton.Visible = false;
                }
                // Consulting licenses are redirected only once their evaluation period is over.
                if (Product.EvalType == Product.EvalTypeEnum.Consulting)
                {
                    if (Product.isEvalPeriodExpired)
                    {
                        SPUtility.Redirect(SPOUIConstants.lcFPageUrl, SPRedirectFlags.RelativeToLayoutsPage, Context);
                    }
                }
            }

            // This runs on every request, postbacks included, because productVersion is a plain
            // field that btnOk_Click and btnExport_Click both need. A missing key gives an empty
            // name list, which leaves productVersion empty.
            RegistryKey registryKey = Registry.LocalMachine.OpenSubKey(SHAREPOINT_PRODUCTS_KEY);
            try
            {
                var SPProductName = registryKey != null ? registryKey.GetValueNames() : new string[0];
                foreach (var valueName in SPProductName)
                {
                    try
                    {
                        // Each value's data is a product name. The dictionary indexer throws for a
                        // name not in SPProduct, or for null when the value is not a string, and
                        // the empty catch skips it. A known name overwrites productVersion, so the
                        // last known one in enumeration order wins.
                        string productName = registryKey.GetValue(valueName) as string;
                        if (SPProduct[productName] != null)
                        {
                            productVersion = SPProduct[productName];
                        }
                    }
                    catch (Exception ex) { }
                 }
            }
            finally
            {
                if (registryKey != null)
                    ((IDisposable)registryKey).Dispose();
            }
        }

        /// <summary>
        /// Add column event
        /// </summary>
        /// <param name="sender">sender</param>
        /// <param name="e">e</param>
        protected void lnkBtnAddMoreColumn_Click(object sender, EventArgs e)
        {
            lnkBtnHideColumn.Visible = true;
            // Filter rows are the metadatasearchquery controls in pnl. The number of visible ones
            // tells how many rows are in use.
            var qrycontrols = pnl.Controls.OfType<metadatasearchquery>().Where((qryCtl => qryCtl.Visible == true));

            int count = qrycontrols.Count();

            // More than five visible rows means there is nothing left to show.
            if (count > MAX_FILTERS)
            {
                // do not show more
                return;
            }
            // With four rows visible, this click shows the fifth, so the add link is hidden.
            if (count == 4)
                lnkBtnAddMoreColumn.Visible = false;
            // Shows the row at index count in panel order, the first one past the visible rows.
            // For example, two visible rows make index 2, the third row, visible. This relies on
            // the visible rows always being the leading ones, which the hide handler keeps by
            // always hiding the last.
            var controls = pnl.Controls.OfType<metadatasearchquery>().ToList<metadatasearchquery>();
            controls[count].Visible = true;
        }

        /// <summary>
        /// Hide column event
        /// </summary>
        /// <param name="sender">sender</param>
        /// <param name="e">e</param>
        protected void lnkBtnHideColumn_Click(object sender, EventArgs e)
        {
            var qrycontrols = pnl.Controls.OfType<metadatasearchquery>().Where((qryCtl => qryCtl.Visible == true));

            int count = qrycontrols.Count();

            // Hides the last visible row: a count of 2 hides Filter2, and so on up to 5, which
            // hides Filter5. With one row nothing is hidden, so at least one filter always stays.
            if (count <= MAX_FILTERS)
            {
                if (count == 1)
                {
                    lnkBtnHideColumn.Visible = false;
                }
                else if (count == 2)
                {
                    lnkBtnHideColumn.Visible = true;
                    Filter2.Visible = false;
                }
                else if (count == 3)
                {
                    lnkBtnHideColumn.Visible = true;
                    Filter3.Visible = false;
                }
                else if (count == 4)
                {
                    lnkBtnHideColumn.Visible = true;
                    Filter4.Visible = false;
                }
                else if (count == 5)
                {
                    lnkBtnHideColumn.Visible = true;
                    Filter5.Visible = false;
                }
            }

            // Recounts after hiding so both links match the new number: five rows hide the add
            // link, and one row hides the remove link.
            qrycontrols = pnl.Controls.OfType<metadatasearchquery>().Where((qryCtl => qryCtl.Visible == true));
            count = qrycontrols.Count();

            if (count == 5)
            {
                lnkBtnAddMoreColumn.Visible = false;
            }
            else
            {
                lnkBtnAddMoreColumn.Visible = true;
            }
            if (count == 1)
            {
                lnkBtnHideColumn.Visible = false;
            }
            else
            {
                lnkBtnHideColumn.Visible = true;
            }
        }
        protected void btnOk_Click(object sender, EventArgs e)
        {
            // Page.IsValid reflects the page's validators, and nothing is searched when any of
            // them fails.
            if (Page.IsValid)
            {
                // Compares against the label that SPProduct gives to Foundation-type products (see
                // productVersion).
                if (productVersion == "Windows SharePoint")
                {
                    ExportFoundationClass();
                }
                else
                {
                    ExportServerClass();
                }
            }
        }

        // Convert visualOperator to query string format
        /// <summary>
        /// Property field name
        /// </summary>
        /// <param name="Operator">Operator</param>
        /// <returns>QueryString</returns>
        private string ConvertQSToCAMLFormat(string Operator)
        {
            // Returns the part of a property restriction that follows the field name, built from
            // the lower-cased operator and fldValue. For field Title, value Report and the
            // equal-to operator, the caller gets "Title=Report". Begins-with gives
            // "Title:Report*".
            string _query = string.Empty;

            switch (Operator.ToLower())
            {
                case SPOConstants.OPERATOR_EQUAL_TO:
                    _query = "=" + fldValue;
                    break;
                case SPOConstants.OPERATOR_NOT_EQUAL_TO:
                    _query = "<>" + fldValue;
                    break;
                case SPOConstants.OPERATOR_GREATER_THAN:
                    _query = ">" + fldValue;
                    break;
                case SPOConstants.OPERATOR_GREATER_THAN_OR_EQUAL_TO:
                    _query = ">=" + fldValue;
                    break;
                case SPOConstants.OPERATOR_LESS_THAN:
                    _query = "<" + fldValue;
                    break;
                case SPOConstants.OPERATOR_LESS_THAN_OR_EQUAL_TO:
                    _query = "<=" + fldValue;
                    break;
                case SPOConstants.OPERATOR_BEGINS_WITH:
                    _query = ":" + fldValue + "*";
                    break;
                case SPOConstants.OPERATOR_CONTAINS:
                    _query = ":" + fldValue;
                    break;
                // Not-contains and not-exists produce the same text as contains and exists. The
                // caller adds the minus from NegationOf, giving for example "-Title:draft", or
                // "-Author*" for not-exists.
                case SPOConstants.OPERATOR_NOT_CONTAINS:
                    _query = ":" + fldValue;
                    break;
                case SPOConstants.OPERATOR_EXISTS:
                    _query = "*";
                    break;
                case SPOConstants.OPERATOR_NOT_EXISTS:
                    _query = "*";
                    break;
            }

            // An operator that matches no case returns an empty string, so the clause becomes the
            // bare field name.
            return _query;
        }

        /// <summary>
        /// Not-contains and not-exists exclude what the restriction finds, so their minus stands
        /// before the field name.
        /// </summary>
        private string NegationOf(string Operator)
        {
            // Lower-cases the operator just as ConvertQSToCAMLFormat does, so both methods agree
            // on the same operator. Every other operator gets no prefix.
            string op = Operator.ToLower();
            return op == SPOConstants.OPERATOR_NOT_CONTAINS || op == SPOConstants.OPERATOR_NOT_EXISTS ? "-" : "";
        }

        /// <summary>
        /// Export websummary
        /// </summary>
        /// <param name="sender">sender</param>
        /// <param name="e">e</param>
        protected void btnExport_Click(object sender, EventArgs e)
        {
            // Errors in either path, including while the workbook is written or sent, are caught
            // and logged with the exception's message only.
            try
            {
                // Reruns the query that the last search saved in view state, with the same site
                // scope and row limit, on the API that productVersion picks. Without an earlier
                // search on this page, the saved query is absent.
                if (productVersion == "Windows SharePoint")
                {
                    ExportQuery = (string)ViewState["ExportQuery"];
                    SPSite site = SPContext.Current.Site;
                    KeywordQuery keywordQuery = new KeywordQuery(site);
                    // Unlike the search, this query sets no SelectProperties.
                    keywordQuery.RowLimit = 1000;
                    string filterString = string.Empty;
                    keywordQuery.QueryText = ExportQuery;
                    // Change the result type to SRCH_TABLE_RESULT
                    keywordQuery.ResultTypes = ResultType.RelevantResults;
                    // Target the query to the current site collection
                    keywordQuery.HiddenConstraints = string.Format("Site:'{0}'", SPContext.Current.Site.Url);
                    // Set to false to return all results
                    keywordQuery.TrimDuplicates = true;
                    // Submit the query
                    ResultTableCollection searchResults = keywordQuery.Execute();
                    // Access the table object
                    ResultTable resultsTable = searchResults[ResultType.RelevantResults];
                    // The ResultTable is read as a data reader. Its columns become ExportTable's
                    // columns and so the sheet's header row.
                    ExportTable.Load(resultsTable, LoadOption.OverwriteChanges);
                    ExportSheet(ExportTable, filePath);
                }
                else
                {
                    ExportQuery = (string)ViewState["ExportQuery"];
                    Microsoft.Office.Server.Search.Administration.SearchServiceApplicationProxy KBSearchProxy = (Microsoft.Office.Server.Search.Administration.SearchServiceApplicationProxy)Microsoft.Office.Server.Search.Administration.SearchServiceApplicationProxy.GetProxy(Microsoft.SharePoint.SPServiceContext.GetContext(SPContext.Current.Site));
                    Microsoft.Office.Server.Search.Administration.SearchServiceApplication KBSearchApplication = (Microsoft.Office.Server.Search.Administration.SearchServiceApplication)Microsoft.SharePoint.Administration.SPIisWebServiceApplication.Current;
                    Microsoft.Office.Server.Search.Query.KeywordQuery keywordQuery = new Microsoft.Office.Server.Search.Query.KeywordQuery(KBSearchProxy);
                    keywordQuery.RowLimit = 1000;
                    string filterString = string.Empty;
                    keywordQuery.QueryText = ExportQuery;
                    // Change the result type to SRCH_TABLE_RESULT
                    keywordQuery.ResultTypes = Microsoft.Office.Server.Search.Query.ResultType.RelevantResults;
                    // Target the query to the current site collection
                    keywordQuery.HiddenConstraints = string.Format("Site:'{0}'", SPContext.Current.Site.Url);
                    // Set to false to return all results
                    keywordQuery.TrimDuplicates = true;
                    // Submit the query
                    Microsoft.Office.Server.Search.Query.ResultTableCollection searchResults = keywordQuery.Execute();
                    // Access the table object
                    Microsoft.Office.Server.Search.Query.ResultTable resultsTable = searchResults[Microsoft.Office.Server.Search.Query.ResultType.RelevantResults];
                    ExportTable.Load(resultsTable, LoadOption.OverwriteChanges);
                    ExportSheet(ExportTable, filePath);
                }
            }
            catch (Exception ex)
            {
                // Log error event
                LoggingService.LogMessage(SPOLogConstants.METADATA_SEARCH, ex.Message);
            }
        }

        /// <summary>
        /// Column reference names
        /// </summary>
        /// <param name="table">table</param>
        /// <param name="path">path</param>
        protected void ExportSheet(DataTable table, string path)
        {
            // Builds a one-sheet workbook in the file at path, then sends it as a download. A
            // header row holds the column names, and each DataRow becomes one row of string cells.
            using (SpreadsheetDocument document = SpreadsheetDocument.Create(path, SpreadsheetDocumentType.Workbook))
            {
                WorkbookPart workbookPart = document.AddWorkbookPart();
                document.WorkbookPart.Workbook = new Workbook();
                document.WorkbookPart.Workbook.Sheets = new Sheets();

                WorksheetPart worksheetPart = document.WorkbookPart.AddNewPart<WorksheetPart>();
                SheetData sheetData = new SheetData();
                worksheetPart.Worksheet = new Worksheet(sheetData);

                // Append a new worksheet and associate it with the workbook.
                Sheets sheets = document.WorkbookPart.Workbook.GetFirstChild<Sheets>();
                // The relationship id links the sheet entry in the workbook to the worksheet part.
                string relationshipId = document.WorkbookPart.GetIdOfPart(worksheetPart);

                // Get a unique ID for the new sheet.
                uint sheetId = 1;
                // The Sheets list was created empty just above, so this yields 1 here.
                if (sheets.Elements<Sheet>().Count() > 0)
                {
                    sheetId = sheets.Elements<Sheet>().Select(s => s.SheetId.Value).Max() + 1;
                }

                Sheet sheet = new Sheet() { Id = relationshipId, SheetId = sheetId, Name = SPOUIConstants.METADATA_SEARCH_SUMMARY_SPREADSHEET };
                sheets.Append(sheet);

                // Header row: one string cell per column, with references A1, B1 and so on taken
                // from columnReferenceIndex, which starts at 1.
                Row _rowReference = new Row();
                _rowReference.RowIndex = 1;
                rowReferenceIndex = _rowReference.RowIndex;
                var _cellReferences = new List<string>();
                foreach (DataColumn column in table.Columns)
                {
                    _cellReferences.Add(column.ColumnName);

                    Cell cell = new Cell();
                    cell.DataType = CellValues.String;
                    cell.CellValue = new CellValue(column.ColumnName);
                    // ColumnNameFromIndex also advances columnReferenceIndex, so the next cell
                    // lands one column to the right.
                    cell.CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex;
                    _rowReference.AppendChild<Cell>(cell);

                }
                sheetData.AppendChild<Row>(_rowReference);
                // Data starts on row 2, below the header.
                rowReferenceIndex = 2;

                // To get all rows.

                foreach (DataRow row in table.Rows)
                {
                    // Each data row restarts at column A.
                    columnReferenceIndex = 1;
                    Row dataRowReference = new Row();

                    // Cells follow the header's column order, so each value sits under its column
                    // name.
                    foreach (string reference in _cellReferences)
                    {
                        Cell cell = new Cell();
                        cell.DataType = CellValues.String;
                        // DBNull values become empty strings through ToString.
                        cell.CellValue = new CellValue(row[reference].ToString());
                        cell.CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex;
                        dataRowReference.AppendChild<Cell>(cell);
                    }
                    rowReferenceIndex++;
                    sheetData.AppendChild<Row>(dataRowReference);
                }

                // The package must be closed so that the file on disk is complete before its
                // length is read and it is sent.
                document.Close();

                // To get download spreadsheet.
                FileInfo fileInfo = new FileInfo(filePath);

                // Nothing is sent when the file is missing.
                if (fileInfo.Exists)
                {
                    // The attachment disposition with fldname makes the browser save the workbook
                    // rather than display it.
                    Response.AddHeader("content-disposition", "attachment;filename=" + fldname);
                    Response.AddHeader("content-length", fileInfo.Length.ToString());
                    Response.ContentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet";
                    Response.TransmitFile(filePath);
                    Response.Flush();
                    // The temp file is deleted only after the flush. Response.End then stops the
                    // rest of the page from writing into the download.
                    fileInfo.Delete();
                    Response.End();
                }
            }
        }

        /// <summary>
        /// Column name
        /// </summary>
        /// <param name="columnIndex">columnIndex</param>
        /// <returns>string</returns>
        public string ColumnNameFromIndex(uint columnIndex)
        {
            // Turns a 1-based column number into spreadsheet letters in bijective base 26. For 28,
            // (28-1)%26=1 gives B and the number becomes (28-1)/26=1. Then (1-1)%26=0 gives A and
            // the number becomes 0, so the result is "AB". Likewise 26 gives "Z" and 27 gives
            // "AA".
            uint dividend;
            string columnName = "";

            while (columnIndex != 0)
            {
                // Subtracting one first maps 1 to 26 onto A to Z, since 65 is the character code
                // of 'A'. Letters are prepended, so the least significant letter ends up last.
                dividend = (columnIndex - 1) % 26;
                // To get add alpha numeric Values.
                columnName = System.Convert.ToChar(65 + dividend).ToString() + columnName;
                columnIndex = (columnIndex - dividend) / 26;
            }
            // ExportSheet relies on this side effect: each call moves columnReferenceIndex to the
            // next column, whatever value was passed in.
            columnReferenceIndex++;
            return columnName;
        }

        /// <summary>
        /// Application name
        /// </summary>
        public void ExportFoundationClass()
        {
            try
            {

                DataTable exportTable = new DataTable();
                string filterStringForAllWords = string.Empty;
                // The four text boxes add, in this order, a quoted phrase, " or " plus a quoted
                // phrase, " AND " plus a parenthesised phrase, and a minus plus a quoted phrase.
                // For example, all-words budget and none-words draft give a leading space,
                // "budget", a space, then -"draft".
                if (txtAllWords.Text.Trim() != "")
                {
                    filterStringForAllWords += string.Format(" \"{0}\"", txtAllWords.Text.Trim());
                }
                //To check this search refinement
                if (txtAnyWords.Text.Trim() != "")
                {
                    filterStringForAllWords += string.Format(" or \"{0}\"", txtAnyWords.Text.Trim());
                }
                if (txtExact.Text.Trim() != "")
                {
                    filterStringForAllWords += string.Format(" AND (\"{0}\")", txtExact.Text.Trim());
                }
                if (txtNoneWords.Text.Trim() != "")
                {
                    filterStringForAllWords += string.Format(" -\"{0}\"", txtNoneWords.Text.Trim());
                }

                List<string> docIds = new List<string>();
                //To check search date and query
                var qrycontrols = pnl.Controls.OfType<metadatasearchquery>().Where((qryCtl => qryCtl.Visible == true));

                // Visible filter rows are taken in panel order.
                foreach (var ctlQuery in qrycontrols)
                {
                    multiple += 1;
                    fldName = ctlQuery.FieldName;
                    fldValue = ctlQuery.FieldValue;
                    Operator = ctlQuery.OperatorValue;
                    //for New UI
                    if (Filter2.Visible == true)
                    {
                        IsAndChecked = ctlQuery.IsAndChecked;
                        if (IsAndChecked == true)
                            filterOption = "AND";
                        else
                            filterOption = "OR";
                    }
                    else
                        filterOption = "";
                    // Only the first kept filter goes in without a connector, and later ones get "
                    // AND " or " OR " before their clause. Title equal Report followed by
                    // FileExtension equal docx, joined with AND, gives "Title=Report AND
                    // FileExtension=docx".
                    if (multiple > 1)
                        // to check search query
                        singleQuery = " " + filterOption + " " + NegationOf(Operator) + fldName + ConvertQSToCAMLFormat(Operator);
                    else
                        // to check search query
                        singleQuery = "" + NegationOf(Operator) + fldName + ConvertQSToCAMLFormat(Operator);
                    //This line of code is used to append single query                
                    advancedQuery += singleQuery;
                    // The clause is cut off the end of advancedQuery by the length of singleQuery,
                    // and lowering multiple lets the next kept filter count as first when none was
                    // kept before it. Exists and not-exists need no value, so they are kept even
                    // when empty.
                    if (fldValue == "" && Operator.ToLower() != SPOConstants.OPERATOR_EXISTS.ToLower() && Operator.ToLower() != SPOConstants.OPERATOR_NOT_EXISTS.ToLower())
                    {
                        // A filter without its value is left out, and the next one takes its place.
                        advancedQuery = advancedQuery.Remove(advancedQuery.Length - singleQuery.Length);
                        multiple -= 1;
                    }
                }
                //Check SPContext
                SPSite site = SPContext.Current.Site;
                KeywordQuery keywordQuery = new KeywordQuery(site);
                keywordQuery.RowLimit = 1000;
                string filterString = string.Empty;
                // Unless all items is chosen, the selected value and a colon go in front of
                // everything, so they bind to the text that follows.
                if (drpResultType.SelectedItem.Text != Literals.ALL_ITEMS)
                {
                    filterString = drpResultType.SelectedValue + ":";
                }
                else
                {
                    filterString = string.Empty;
                }

                // Final order: result-type prefix, then free text, then filters. The same text is
                // kept in ExportQuery for view state.
                ExportQuery = filterString + filterStringForAllWords + advancedQuery;
                QueryText = ExportQuery;

                keywordQuery.QueryText = filterString + filterStringForAllWords + advancedQuery;

                string[] properties = {SPOConstants.TITLE,
                                       SPOConstants.PATH,
                                       SPOConstants.FILE_EXTENSION
                                      };

                // The grid receives only title, path and file extension.
                keywordQuery.SelectProperties.AddRange(properties);

                keywordQuery.ResultTypes = ResultType.RelevantResults;
                // Limits results to the current site collection without putting that limit in the
                // visible query text.
                keywordQuery.HiddenConstraints = string.Format("Site:'{0}'", SPContext.Current.Site.Url);
                keywordQuery.TrimDuplicates = true;

                ResultTableCollection searchResults = keywordQuery.Execute();

                ResultTable resultsTable = searchResults[ResultType.RelevantResults];

                // Hides the input sections and shows the export button, so the page now shows
                // results only.
                exportTable.Load(resultsTable, LoadOption.OverwriteChanges);
                kwQuerySection.Visible = false;
                frmsec1.Visible = false;
                btnSection.Visible = false;
                btnExport.Visible = true;

                // Saved in view state so that btnExport_Click can rerun this exact query on a
                // later postback.
                ViewState["ExportQuery"] = ExportQuery;
                grdSearchResults.DataSource = exportTable;
                grdSearchResults.DataBind();

                StringWriter sw = new StringWriter();
                // A one-row table written as XML, holding the root web title as the area and only
                // the free-text part of the query, without the filters. Definition then holds that
                // XML.
                DataTable dtXmlTable = new DataTable("Audit2");
                dtXmlTable.Columns.Add("AreaSelected");
                dtXmlTable.Columns.Add("QueryText");
                DataRow drAreaSelected;
                drAreaSelected = dtXmlTable.NewRow();

                //Audit trail- Area Selcted Property from treeview
                drAreaSelected["AreaSelected"] = SPContext.Current.Site.RootWeb.Title;
                //Audit trail- Query Selcted Property
                drAreaSelected["QueryText"] = filterStringForAllWords;
                dtXmlTable.Rows.Add(drAreaSelected);
                dtXmlTable.WriteXml(sw);
                Definition = sw.ToString();

                // Three audit calls record the search action, the area searched and the details,
                // all under "Audit2".
                DORNEMEX.Service.DORNEMEXServiceApplicationProxy serviceProxy = DORNEMEX.Service.DORNEMEXServiceClient.GetProxy();

                serviceProxy.AddActionEntry("Audit2", Definition, SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, "Search", "Metadata Search");
                serviceProxy.AddAuditObjectEntry("", SPContext.Current.Site.RootWeb.Title, "AreaSelected", SPContext.Current.Site.Url);
                serviceProxy.AddAuditDetailsEntry("Audit2", "", "", DateTime.UtcNow, "Search", "Metadata Search");
            }
            catch (Exception ex)
            {
                // On any failure the message is logged, and the same three audit calls are made
                // with the exception message and "Failed" in place of the search labels.
                LoggingService.LogMessage(SPOLogConstants.METADATA_SEARCH, ex.Message);
                DORNEMEX.Service.DORNEMEXServiceApplicationProxy serviceProxy = DORNEMEX.Service.DORNEMEXServiceClient.GetProxy();
                serviceProxy.AddActionEntry("Audit2", Definition, SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, ex.Message, "Failed");
                serviceProxy.AddAuditObjectEntry("", SPContext.Current.Site.RootWeb.Title, "AreaSelected", SPContext.Current.Site.Url);
                serviceProxy.AddAuditDetailsEntry("Audit2", "", "", DateTime.UtcNow, ex.Message, "Failed");
            }
        }

        /// <summary>
        /// Application name
        /// </summary>
        public void ExportServerClass()
        {
            // Builds the query and handles filters the same way as ExportFoundationClass, but runs
            // it through the Office Server search proxy of the current site collection. It does
            // not set QueryText or build the XML audit row, so Definition is still empty when it
            // is sent.
            try
            {

                DataTable exportTable = new DataTable();
                string filterStringForAllWords = string.Empty;
                if (txtAllWords.Text.Trim() != "")
                {
                    filterStringForAllWords += string.Format(" \"{0}\"", txtAllWords.Text.Trim());
                }
                //To check this search refinement
                if (txtAnyWords.Text.Trim() != "")
                {
                    filterStringForAllWords += string.Format(" or \"{0}\"", txtAnyWords.Text.Trim());
                }
                if (txtExact.Text.Trim() != "")
                {
                    filterStringForAllWords += string.Format(" AND (\"{0}\")", txtExact.Text.Trim());
                }
                if (txtNoneWords.Text.Trim() != "")
                {
                    filterStringForAllWords += string.Format(" -\"{0}\"", txtNoneWords.Text.Trim());
                }

                List<string> docIds = new List<string>();
                //To check search date and query
                var qrycontrols = pnl.Controls.OfType<metadatasearchquery>().Where((qryCtl => qryCtl.Visible == true));

                foreach (var ctlQuery in qrycontrols)
                {
                    multiple += 1;
                    fldName = ctlQuery.FieldName;
                    fldValue = ctlQuery.FieldValue;
                    Operator = ctlQuery.OperatorValue;
                    //for New UI
                    if (Filter2.Visible == true)
                    {
                        IsAndChecked = ctlQuery.IsAndChecked;
                        if (IsAndChecked == true)
                            filterOption = "AND";
                        else
                            filterOption = "OR";
                    }
                    else
                        filterOption = "";
                    if (multiple > 1)
                        // to check search query
                        singleQuery = " " + filterOption + " " + NegationOf(Operator) + fldName + ConvertQSToCAMLFormat(Operator);
                    else
                        // to check search query
                        singleQuery = "" + NegationOf(Operator) + fldName + ConvertQSToCAMLFormat(Operator);
                    //This line of code is used to append single query                
                    advancedQuery += singleQuery;
                    if (fldValue == "" && Operator.ToLower() != SPOConstants.OPERATOR_EXISTS.ToLower() && Operator.ToLower() != SPOConstants.OPERATOR_NOT_EXISTS.ToLower())
                    {
                        // A filter without its value is left out, and the next one takes its place.
                        advancedQuery = advancedQuery.Remove(advancedQuery.Length - singleQuery.Length);
                        multiple -= 1;
                    }
                }
                // The proxy comes from the service context of the current site collection, and the
                // keyword query is bound to that proxy.
                Microsoft.Office.Server.Search.Administration.SearchServiceApplicationProxy KBSearchProxy = (Microsoft.Office.Server.Search.Administration.SearchServiceApplicationProxy)Microsoft.Office.Server.Search.Administration.SearchServiceApplicationProxy.GetProxy(Microsoft.SharePoint.SPServiceContext.GetContext(SPContext.Current.Site));
                Microsoft.Office.Server.Search.Administration.SearchServiceApplication KBSearchApplication = (Microsoft.Office.Server.Search.Administration.SearchServiceApplication)Microsoft.SharePoint.Administration.SPIisWebServiceApplication.Current;
                SPSite site = SPContext.Current.Site;
                Microsoft.Office.Server.Search.Query.KeywordQuery keywordQuery = new Microsoft.Office.Server.Search.Query.KeywordQuery(KBSearchProxy);
                keywordQuery.RowLimit = 1000;
                string filterString = string.Empty;
                if (drpResultType.SelectedItem.Text != Literals.ALL_ITEMS)
                {
                    filterString = drpResultType.SelectedValue + ":";
                }
                else
                {
                    filterString = string.Empty;
                }

                // The parts go in the same order as on the Foundation path.
                ExportQuery = filterString + filterStringForAllWords + advancedQuery;
                keywordQuery.QueryText = filterString + filterStringForAllWords + advancedQuery;

                string[] properties = {SPOConstants.TITLE,
                                       SPOConstants.PATH,
                                       SPOConstants.FILE_EXTENSION
                                      };

                keywordQuery.SelectProperties.AddRange(properties);

                keywordQuery.ResultTypes = Microsoft.Office.Server.Search.Query.ResultType.RelevantResults;
                keywordQuery.HiddenConstraints = string.Format("Site:'{0}'", SPContext.Current.Site.Url);
                keywordQuery.TrimDuplicates = true;
              
                Microsoft.Office.Server.Search.Query.ResultTableCollection searchResults = keywordQuery.Execute();

                Microsoft.Office.Server.Search.Query.ResultTable resultsTable = searchResults[Microsoft.Office.Server.Search.Query.ResultType.RelevantResults];

                exportTable.Load(resultsTable, LoadOption.OverwriteChanges);
                kwQuerySection.Visible = false;
                frmsec1.Visible = false;
                btnSection.Visible = false;
                btnExport.Visible = true;

                
                ViewState["ExportQuery"] = ExportQuery;
                grdSearchResults.DataSource = exportTable;
                grdSearchResults.DataBind();

                
                // The same three audit calls as the Foundation path, but Definition is sent as it
                // stands, since this method never fills it.
                DORNEMEX.Service.DORNEMEXServiceApplicationProxy serviceProxy = DORNEMEX.Service.DORNEMEXServiceClient.GetProxy();
                serviceProxy.AddActionEntry("Audit2", Definition, SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, "Search", "Metadata Search");
                serviceProxy.AddAuditObjectEntry("", SPContext.Current.Site.RootWeb.Title, "AreaSelected", SPContext.Current.Site.Url);
                serviceProxy.AddAuditDetailsEntry("Audit2", "", "", DateTime.UtcNow, "Search", "Metadata Search");
            }
            catch (Exception ex)
            {
                // Failures are logged and audited as "Failed" exactly as in ExportFoundationClass.
                LoggingService.LogMessage(SPOLogConstants.METADATA_SEARCH, ex.Message);
                DORNEMEX.Service.DORNEMEXServiceApplicationProxy serviceProxy = DORNEMEX.Service.DORNEMEXServiceClient.GetProxy();
                serviceProxy.AddActionEntry("Audit2", Definition, SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, ex.Message, "Failed");
                serviceProxy.AddAuditObjectEntry("", SPContext.Current.Site.RootWeb.Title, "AreaSelected", SPContext.Current.Site.Url);
                serviceProxy.AddAuditDetailsEntry("Audit2", "", "", DateTime.UtcNow, ex.Message, "Failed");
            }
        }
        /// <summary>
        /// Product reference table
        /// </summary>
        internal static Dictionary<string, string> spProducts;
        /// <summary>
        /// Being static, the map is built on first read and then shared by every request in the
        /// process. Keys are product names as found in the registry, and each value is one of two
        /// labels. Only "Windows SharePoint" makes the page use the Foundation API.
        /// </summary>
        public static Dictionary<string, string> SPProduct
        {
            get
            {
                if (spProducts == null)
                {
                    spProducts = new Dictionary<string, string>();
                    spProducts.Add("SharePoint 2007", "Windows SharePoint");
                    spProducts.Add("Microsoft SharePoint Products and Technologies", "Windows SharePoint");
                    spProducts.Add("Microsoft Office SharePoint Portal", "Windows SharePoint");
                    spProducts.Add("Windows SharePoint", "Windows SharePoint");
                    spProducts.Add("Office SharePoint Server", "Windows SharePoint");
                    spProducts.Add("SharePoint Server 2010", "Microsoft SharePoint Server 2010");
                    spProducts.Add("Microsoft SharePoint Portal Server 2003", "Microsoft SharePoint Server 2010");
                    spProducts.Add("Microsoft SharePoint Portal", "Microsoft SharePoint Server 2010");
                    spProducts.Add("Microsoft SharePoint Server 2010", "Microsoft SharePoint Server 2010");
                    // Foundation 2010 maps to the Foundation label, while the 2003 portal name
                    // maps to the server label.
                    spProducts.Add("Microsoft SharePoint Foundation 2010", "Windows SharePoint");                   
                }
                return spProducts;
            }
        }


        /// <summary>
        /// Image link button onclick
        /// </summary>
        /// <param name="sender">sender</param>
        /// <param name="e">e</param>
        protected void ImageButton1_OnClick(object sender, EventArgs e)
        {
            // Redirects to the page named by lctbPageURL in the layouts folder.
            SPUtility.Redirect(SPOUIConstants.lctbPageURL, SPRedirectFlags.RelativeToLayoutsPage, Context);
        }
    }
}
