/*
 * Builds an Excel workbook about SharePoint lists and writes it to a file. One worksheet gets a
 * row per list item, holding the fields named by a header dictionary. The other gets a row per
 * list field, holding its type, required flag, default value, choices and lookup or business-data
 * reference. Each Generate method reads headers from ExportExcelContents, then calls
 * StartExcelWriting, WriteHeaders, WriteRows and EndExcelWriting in that order. On the first pass
 * EndExcelWriting sets StartIndex to 1 and calls a Generate method again, so the field rows stream
 * into the next worksheet part of the same open document. StartIndex chooses the branch each
 * writer takes, while columnReferenceIndex and rowReferenceIndex form a shared cell cursor that
 * ColumnNameFromIndex advances on every call.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Web.UI;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Utilities;

namespace SPOrganizer.Common.Model
{
    /// <summary>
    /// This class "ExportExcel" will perform DORNEMEX ListSettings and ContentProperties Export Process,
    /// the generation of Excel workbook by using Open xml format
    /// </summary>
    public class ExportExcel
    {
        #region Private Variables

        private const Int32 _excelsheetmaxrowlimit = 1048576;  // Excel 2007 , 2010 , 2013 Version with names. 
        #endregion

        #region Public Variable
        public string ExportOption { get; set; }

        /// <summary>
        /// Gives the location of the generated workbook, so a caller can pick up the file once a
        /// Generate method has returned and EndExcelWriting has closed the document.
        /// </summary>
        public string FilePath
        {
            get
            {
                return path;
            }
        }
        /// <summary>
        /// remarks and exception are reset for each list in WriteRows to a constant prefix plus the
        /// list title; exception gets the error message appended before it is logged.
        /// </summary>
        public string remarks;
        public string exception;
        /// <summary>
        /// listName and url describe the list being exported when a failure happens, because the
        /// catch blocks pass them to the audit proxy; url is only set in the field-settings pass.
        /// </summary>
        public string listName;
        public string url;
        public string FieldValue { get; set; }
        public string FieldName { get; set; }
        /// <summary>
        /// fieldChoices and referenceField hold the Settings and Reference cells for one field in
        /// the field-settings pass; both are set to null after each row so one field's values do
        /// not carry into the next.
        /// </summary>
        public string fieldChoices;
        public string referenceField;
        public string listSettingsColumnValue;

        // Auditentry Definition String 
        public string Definition;

        public exporExcelOption option { get; set; }

        /// <summary>
        /// Chooses which Generate method EndExcelWriting calls for the second pass: 2 for Specific,
        /// 0 for All and any other value for Common. Set it to match the Generate method called
        /// first, since the default of 0 sends the second pass through GenerateAllExcel.
        /// </summary>
        public int expExcel { get; set; }

        /// <summary>
        /// Export Excel Enum 
        /// </summary>
        public enum exporExcelOption
        {
            /// <summary>
            /// These numbers match the expContentsValue literals the Generate methods pass and the
            /// expExcel values tested in EndExcelWriting.
            /// </summary>
            All = 0,
            Common = 1,
            Specific = 2
        }
        #endregion Public Variables

        #region Private Variable
        // Create OpenXmlWriter Object to maintain Low memory on server side during export operation
        private OpenXmlWriter excelwriter;
        /// <summary>
        /// proxy and web are read from SPContext.Current when the object is built, so an instance
        /// must be created inside a SharePoint request; proxy receives the audit entries written in
        /// WriteRows.
        /// </summary>
        DORNEMEX.Service.DORNEMEXServiceApplicationProxy proxy = DORNEMEX.Service.DORNEMEXServiceClient.GetProxy();
        SPWeb web = SPContext.Current.Web;
        /// <summary>
        /// Stays open from the first StartExcelWriting until EndExcelWriting closes it, so both
        /// passes write into one package.
        /// </summary>
        SpreadsheetDocument mynewdoc;
        WorkbookPart wrkbkpart;
        /// <summary>
        /// Rebuilt on each pass; wrkshtpart is the entry at position StartIndex, so the first pass
        /// writes into the first listed part and the second pass into the next one.
        /// </summary>
        List<WorksheetPart> wrkshtparts;
        WorksheetPart wrkshtpart;
        /// <summary>
        /// Guards mynewdoc.Close. The nested EndExcelWriting of the second pass closes the document
        /// and sets this to 1, so the outer call that returns afterwards does not close it again.
        /// </summary>
        public int close = 0;
        readonly List<String> headers = new List<string>();
        /// <summary>
        /// 0 on the first pass and 1 on the second. It selects the worksheet part and the branch
        /// taken by WriteHeaders, WriteRows and WriteRowColumnsValue, and only the value 0 creates
        /// the file.
        /// </summary>
        long StartIndex = 0;
        /// <summary>
        /// A new GUID file name per instance, under the common application data folder, so separate
        /// exports write separate files.
        /// </summary>
        string path = $@"{Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)}\{Guid.NewGuid().ToString()}.xlsx";
        /// <summary>
        /// Shared cell cursor: ColumnNameFromIndex turns columnReferenceIndex into letters and then
        /// increments it, so each Cell built moves one column right; writers reset it to 1 at the
        /// start of every row.
        /// </summary>
        public uint columnReferenceIndex = 1;
        public uint rowReferenceIndex = 1;
        private List<Guid> _listids = new List<Guid>();
        public List<string> _fld = new List<string>();
        public string _fldValue = null;
        public string _fldName = null;
        /// <summary>
        /// Header map from ExportExcelContents. Keys are looked up as field names on each list and
        /// values become header labels; Keys and Values enumerate in the same order, so each label
        /// lines up with its values.
        /// </summary>
        private Dictionary<string, string> columns = null;
        /// <summary>
        /// Row counter for the item pass; WriteRows sets it to 1 for the header row and ProcessItem
        /// increments it before writing, so the first item lands on row 2.
        /// </summary>
        private int rowindex = 0;
        #endregion Private Variables

        #region Constructors

        /// <summary>
        /// Constructor for Common Export Process
        /// </summary>
        public ExportExcel(List<Guid> ids, string fldName, string fldValue)
        {
            // _fld keeps its empty initial list here; only the Specific constructor sets it.
            _listids = ids;
            _fldName = fldName;
            _fldValue = fldValue;
        }

        /// <summary>
        /// Constructor for Specific Export Process
        /// </summary>
        public ExportExcel(List<Guid> ids, List<string> fld, string fldName, string fldValue)
        {
            _listids = ids;
            _fld = fld;
            _fldName = fldName;
            _fldValue = fldValue;
        }
        #endregion Constructors

        #region Public Methods

        /// <summary>
        /// Triggered for Common Export Process
        /// </summary>
        public void GenerateCommonExcel()
        {
            //Passing exporExcelOption Enum value for changing the export functionality
            ExportExcelContents content = new ExportExcelContents(_listids, _fldName, _fldValue) { expContentsValue = 1 };
            // Headers is read before any writing starts and is used both for the header row and
            // for the per-item column loop in WriteRowColumnsValue.
            columns = content.Headers;
            // Order matters: StartExcelWriting opens the writer and the Worksheet and SheetData
            // elements, the next two calls fill rows, and EndExcelWriting closes the elements and,
            // on the first pass, calls back into a Generate method for the second sheet.
            StartExcelWriting();
            WriteHeaders(columns);
            WriteRows();
            EndExcelWriting();
        }

        /// <summary>
        /// Triggered for All Export Process
        /// </summary>
        public void GenerateAllExcel()
        {
            //Passing exporExcelOption Enum value for changing the export functionality
            ExportExcelContents content = new ExportExcelContents(_listids, _fldName, _fldValue) { expContentsValue = 0 };
            // Same sequence as GenerateCommonExcel; only the contents mode passed to
            // ExportExcelContents differs.
            columns = content.Headers;
            StartExcelWriting();
            WriteHeaders(columns);
            WriteRows();
            EndExcelWriting();
        }

        /// <summary>
        /// Triggered for Specific Export Process
        /// </summary>
        public void GenerateSpecificExcel()
        {
            //Passing exporExcelOption Enum value for changing the export functionality
            ExportExcelContents content = new ExportExcelContents(_listids, _fld, _fldName, _fldValue) { expContentsValue = 2 };
            // Uses the ExportExcelContents overload that also takes the field list _fld.
            columns = content.Headers;
            StartExcelWriting();
            WriteHeaders(columns);
            WriteRows();
            EndExcelWriting();
        }
        #endregion Public Methods

        #region Private Methods
        /// <summary>
        /// Creates empty workbook and worksheets
        /// </summary>
        private void CreateSpreadsheetWorkbook()
        {
            // Builds the skeleton file at path: a workbook part, one worksheet part with an empty
            // SheetData, and a sheet entry pointing to that part by relationship id.
            SpreadsheetDocument excelDoc = SpreadsheetDocument.Create(path, SpreadsheetDocumentType.Workbook);
            WorkbookPart workbookPart1 = excelDoc.AddWorkbookPart();
            workbookPart1.Workbook = new Workbook();
            WorksheetPart worksheetPart1 = workbookPart1.AddNewPart<WorksheetPart>();
            worksheetPart1.Worksheet = new Worksheet(new SheetData());
            Sheets sheets = excelDoc.WorkbookPart.Workbook.AppendChild(new Sheets());
            // The two sheet names must differ, because a workbook rejects duplicate sheet names.
            // Here they are "DORNEMEX Export" and "DORNEMEXExport".
            Sheet sheet = new Sheet() { Id = excelDoc.WorkbookPart.GetIdOfPart(worksheetPart1), SheetId = 1, Name = "DORNEMEX Export" };
            sheets.Append(sheet);
            workbookPart1.Workbook.Save();
            WorkbookStylesPart stylePart = workbookPart1.AddNewPart<WorkbookStylesPart>();
            stylePart.Stylesheet = GenerateStyleSheet();
            stylePart.Stylesheet.Save();
            // InsertWorksheet opens the same file for editing by its path, so this handle is
            // closed first.
            excelDoc.Close();
            InsertWorksheet(path);
        }

        /// <summary>
        /// Used to create a new worksheet and append it in your workbook
        /// </summary>
        /// <param name="docName"></param>
        public static void InsertWorksheet(string docName)
        {
            // Open the document for editing.
            using (SpreadsheetDocument spreadSheet = SpreadsheetDocument.Open(docName, true))
            {
                // Adds a second worksheet part with an empty SheetData and saves it before the
                // sheet entry that refers to it is added.
                WorksheetPart newWorksheetPart = spreadSheet.WorkbookPart.AddNewPart<WorksheetPart>();
                newWorksheetPart.Worksheet = new Worksheet(new SheetData());
                newWorksheetPart.Worksheet.Save();

                Sheets sheets = spreadSheet.WorkbookPart.Workbook.GetFirstChild<Sheets>();
                string relationshipId = spreadSheet.WorkbookPart.GetIdOfPart(newWorksheetPart);

                // Get a unique ID for the new sheet.
                uint sheetId = 1;
                // Takes the highest existing SheetId plus one; after CreateSpreadsheetWorkbook
                // this gives 1 + 1 = 2. With no sheets the value stays 1.
                if (sheets.Elements<Sheet>().Count() > 0)
                {
                    sheetId = sheets.Elements<Sheet>().Select(s => s.SheetId.Value).Max() + 1;
                }

                string sheetName = "DORNEMEXExport";

                // Append the new worksheet and associate it with the workbook.
                Sheet sheet = new Sheet() { Id = relationshipId, SheetId = sheetId, Name = sheetName };
                sheets.Append(sheet);
                // Saving the workbook keeps the new Sheet entry; the using block then disposes the
                // document.
                spreadSheet.WorkbookPart.Workbook.Save();
            }
        }

        /// <summary>
        /// Start Document Processing
        /// </summary>
        void StartExcelWriting()
        {
            // Only the first pass creates and opens the file. The second pass reuses mynewdoc,
            // which is still open because EndExcelWriting calls back into this method before its
            // close check.
            if (StartIndex == 0)
            {
                CreateSpreadsheetWorkbook();
                mynewdoc = SpreadsheetDocument.Open(path, true);
            }
            wrkbkpart = mynewdoc.WorkbookPart;
            // With the two parts made by CreateSpreadsheetWorkbook and InsertWorksheet, both 0 and
            // 1 are valid positions for StartIndex.
            wrkshtparts = wrkbkpart.WorksheetParts.ToList();
            if (wrkshtparts.Count > 0) wrkshtpart = wrkshtparts[(int)StartIndex];
            // OpenXmlWriter.Create streams new content into the part, replacing the empty
            // worksheet saved there; each start element written here needs its matching
            // WriteEndElement in EndExcelWriting.
            excelwriter = OpenXmlWriter.Create(wrkshtpart);
            excelwriter.WriteStartElement(new Worksheet());
            excelwriter.WriteStartElement(new SheetData());
        }

        /// <summary>
        /// End Document processing
        /// </summary>
        public void EndExcelWriting()
        {
            // Closes SheetData and then Worksheet, the reverse of the order StartExcelWriting
            // opened them; Close flushes the writer.
            excelwriter.WriteEndElement();
            excelwriter.WriteEndElement();
            excelwriter.Close();
            // On the first pass StartIndex becomes 1 and a Generate method runs again, which
            // reaches this method a second time; that nested call skips this block because
            // StartIndex is already 1.
            if (StartIndex == 0)
            {
                StartIndex++;
                if (expExcel == 2)
                    GenerateSpecificExcel();
                else if (expExcel == 0)
                    GenerateAllExcel();
                else
                    GenerateCommonExcel();
            }
            // The nested call of the second pass reaches this check first and closes the document;
            // when control returns to the outer call, close is 1, so Close is not called twice.
            if (close == 0)
            {
                close++;
                mynewdoc.Close();
            }
        }

        /// <summary>
        /// Generate Exceltable Effort stylesheet documentformat.openxml stylesheet
        /// </summary>
        /// <returns></returns>
        private DocumentFormat.OpenXml.Spreadsheet.Stylesheet GenerateStyleSheet()
        {
            // Each collection lists its entries in index order, and the FontId, FillId and
            // BorderId of a CellFormat point to those positions, so inserting an entry shifts
            // every index after it. Spreadsheet files reserve the first two fills for the None and
            // Gray125 patterns, which is why the solid fill sits at index 2.
            DocumentFormat.OpenXml.Spreadsheet.Stylesheet excellTablestylesheet = new DocumentFormat.OpenXml.Spreadsheet.Stylesheet(
                new DocumentFormat.OpenXml.Spreadsheet.Fonts(
                    new DocumentFormat.OpenXml.Spreadsheet.Font(                                                 // Index 0 - default
                        new DocumentFormat.OpenXml.Spreadsheet.FontSize() { Val = 11 },
                        new DocumentFormat.OpenXml.Spreadsheet.Color() { Rgb = DORNEMEXConstants.colorRgb },
                        new DocumentFormat.OpenXml.Spreadsheet.FontName() { Val = DORNEMEXConstants.fontName }
                        ),
                    new DocumentFormat.OpenXml.Spreadsheet.Font(                                                // Index 1 
                        new DocumentFormat.OpenXml.Spreadsheet.Bold(),
                        new DocumentFormat.OpenXml.Spreadsheet.FontSize() { Val = 11 },
                         new DocumentFormat.OpenXml.Spreadsheet.Color() { Rgb = DORNEMEXConstants.whitecolorRgb },
                        new DocumentFormat.OpenXml.Spreadsheet.FontName() { Val = DORNEMEXConstants.fontName }
                        ),
                    new DocumentFormat.OpenXml.Spreadsheet.Font(                                                // Index 2 
                        new DocumentFormat.OpenXml.Spreadsheet.Italic(),
                        new DocumentFormat.OpenXml.Spreadsheet.FontSize() { Val = 11 },
                        new DocumentFormat.OpenXml.Spreadsheet.Color() { Rgb = DORNEMEXConstants.colorRgb },
                        new DocumentFormat.OpenXml.Spreadsheet.FontName() { Val = DORNEMEXConstants.fontName }
                        ),
                    new DocumentFormat.OpenXml.Spreadsheet.Font(                                                // Index 3
                        new DocumentFormat.OpenXml.Spreadsheet.FontSize() { Val = 16 },
                        new DocumentFormat.OpenXml.Spreadsheet.Color() { Rgb = DORNEMEXConstants.colorRgb },
                        new DocumentFormat.OpenXml.Spreadsheet.FontName() { Val = DORNEMEXConstants.excelsheetName }
                        )
                ),
                new DocumentFormat.OpenXml.Spreadsheet.Fills(
                    new DocumentFormat.OpenXml.Spreadsheet.Fill(                                                // Index 0 - default
                        new DocumentFormat.OpenXml.Spreadsheet.PatternFill() { PatternType = PatternValues.None }
                        ),

                     new DocumentFormat.OpenXml.Spreadsheet.Fill(                                               // Index 1 
                        new DocumentFormat.OpenXml.Spreadsheet.PatternFill() { PatternType = PatternValues.Gray125 }
                        ),

                    new DocumentFormat.OpenXml.Spreadsheet.Fill(                                                // Index 2 
                        new DocumentFormat.OpenXml.Spreadsheet.PatternFill(
                            new DocumentFormat.OpenXml.Spreadsheet.ForegroundColor() { Rgb = DORNEMEXConstants.bgrColor }
                        ) { PatternType = PatternValues.Solid })
                ),
                new DocumentFormat.OpenXml.Spreadsheet.Borders(
                    new DocumentFormat.OpenXml.Spreadsheet.Border(                                              // Index 0 - default
                        new DocumentFormat.OpenXml.Spreadsheet.LeftBorder(),
                        new DocumentFormat.OpenXml.Spreadsheet.RightBorder(),
                        new DocumentFormat.OpenXml.Spreadsheet.TopBorder(),
                        new DocumentFormat.OpenXml.Spreadsheet.BottomBorder(),
                        new DocumentFormat.OpenXml.Spreadsheet.DiagonalBorder()
                        ),
                    new DocumentFormat.OpenXml.Spreadsheet.Border(                                              // Index 1
                        new DocumentFormat.OpenXml.Spreadsheet.LeftBorder(
                            new DocumentFormat.OpenXml.Spreadsheet.Color() { Auto = true }
                        ) { Style = BorderStyleValues.Thin },
                        new DocumentFormat.OpenXml.Spreadsheet.RightBorder(
                            new DocumentFormat.OpenXml.Spreadsheet.Color() { Auto = true }
                        ) { Style = BorderStyleValues.Thin },
                        new DocumentFormat.OpenXml.Spreadsheet.TopBorder(
                            new DocumentFormat.OpenXml.Spreadsheet.Color() { Auto = true }
                        ) { Style = BorderStyleValues.Thin },
                        new DocumentFormat.OpenXml.Spreadsheet.BottomBorder(
                            new DocumentFormat.OpenXml.Spreadsheet.Color() { Auto = true }
                        ) { Style = BorderStyleValues.Thin },
                        new DocumentFormat.OpenXml.Spreadsheet.DiagonalBorder()
                        )
                ),
                new DocumentFormat.OpenXml.Spreadsheet.CellFormats(
                    new DocumentFormat.OpenXml.Spreadsheet.CellFormat() { FontId = 0, FillId = 0, BorderId = 0 },   // Index 0 - default
                    new DocumentFormat.OpenXml.Spreadsheet.CellFormat() { FontId = 1, FillId = 0, BorderId = 0, ApplyFont = true },       // Index 1
                    new DocumentFormat.OpenXml.Spreadsheet.CellFormat() { FontId = 2, FillId = 0, BorderId = 0, ApplyFont = true },       // Index 2
                    new DocumentFormat.OpenXml.Spreadsheet.CellFormat() { FontId = 3, FillId = 0, BorderId = 0, ApplyFont = true },       // Index 3
                    new DocumentFormat.OpenXml.Spreadsheet.CellFormat() { FontId = 0, FillId = 2, BorderId = 0, ApplyFill = true },       // Index 4
                    new DocumentFormat.OpenXml.Spreadsheet.CellFormat(new DocumentFormat.OpenXml.Spreadsheet.Alignment() { Horizontal = HorizontalAlignmentValues.Center, Vertical = VerticalAlignmentValues.Center }) { FontId = 0, FillId = 0, BorderId = 0, ApplyAlignment = true },  // Index 5 - centered
                    new DocumentFormat.OpenXml.Spreadsheet.CellFormat() { FontId = 0, FillId = 0, BorderId = 1, ApplyBorder = true }     // Index 6 - border
                    )
            );
            return excellTablestylesheet;
        }

        /// <summary>
        /// Headers for both listsettings and contentproperties
        /// </summary>
        /// <param name="columns"></param>
        private void WriteHeaders(Dictionary<String, String> columns)
        {
            // Item sheet header: A1 gets a fixed title and each columns value follows from B
            // onward. This matches WriteRowColumnsValue, which puts the item URL in column A and
            // then one cell per columns key; with three headers, row 1 fills A1 to D1.
            if (StartIndex == 0)
            {
                columnReferenceIndex = 1;
                Row topExcelHeaderTable = new Row { RowIndex = 1 };
                rowReferenceIndex = (uint)topExcelHeaderTable.RowIndex;
                excelwriter.WriteStartElement(topExcelHeaderTable);
                excelwriter.WriteElement(new Cell
                {
                    CellValue = new CellValue("List Settings And Content Properties"),
                    DataType = CellValues.String,
                    CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex)
                });
                foreach (var value in columns.Values)
                {
                    excelwriter.WriteElement(new Cell
                    {
                        CellValue = new CellValue(value),
                        DataType = CellValues.String,
                        CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex)
                    });
                }
                excelwriter.WriteEndElement();
            }
            //List settings headers
            if (StartIndex == 1)
            {
                // Field sheet header: seven fixed labels in A1 to G1, in the same order as the
                // seven cells WriteRows writes for each field.
                columnReferenceIndex = 1;
                Row topExcelHeaderTable = new Row { RowIndex = 1 };
                rowReferenceIndex = (uint)topExcelHeaderTable.RowIndex;
                excelwriter.WriteStartElement(topExcelHeaderTable);
                excelwriter.WriteElement(new Cell
                {
                    CellValue = new CellValue("List Title"),
                    DataType = CellValues.String,
                    CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex)
                });
                excelwriter.WriteElement(new Cell
                {
                    CellValue = new CellValue("Field Name"),
                    DataType = CellValues.String,
                    CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex)
                });
                excelwriter.WriteElement(new Cell
                {
                    CellValue = new CellValue("Field Type"),
                    DataType = CellValues.String,
                    CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex)
                });
                excelwriter.WriteElement(new Cell
                {
                    CellValue = new CellValue("Validation-Required"),
                    DataType = CellValues.String,
                    CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex)
                });
                excelwriter.WriteElement(new Cell
                {
                    CellValue = new CellValue("Default Value"),
                    DataType = CellValues.String,
                    CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex)
                });
                excelwriter.WriteElement(new Cell
                {
                    CellValue = new CellValue("Settings"),
                    DataType = CellValues.String,
                    CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex)
                });
                excelwriter.WriteElement(new Cell
                {
                    CellValue = new CellValue("Reference"),
                    DataType = CellValues.String,
                    CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex)
                });
                excelwriter.WriteEndElement();
            }
        }
        // Function to get Excel Equivalent Column Name
        public string ColumnNameFromIndex(uint columnIndex)
        {
            // Converts a 1-based column number to letters in base 26 with no zero digit:
            // subtracting 1 before the modulo maps 1 to 26 onto A to Z. For 28, remainder 27 % 26
            // = 1 gives B and the index becomes 27 / 26 = 1; then remainder 0 gives A, so the
            // result is AB. An input of 0 returns an empty string.
            uint remainder;
            string columnName = "";
            while (columnIndex != 0)
            {
                remainder = (columnIndex - 1) % 26;
                columnName = Convert.ToChar(65 + remainder) + columnName;
                columnIndex = (columnIndex - remainder) / 26;
            }
            // Side effect: advances the shared column cursor whatever value was passed, so the
            // next Cell in the row gets the next letter; any call made for another purpose would
            // skip a column.
            columnReferenceIndex++;
            return columnName;
        }

        /// <summary>
        /// Write Rows for the given lists Id's from the array.
        /// </summary>
        private void WriteRows()
        {
            // Item pass: for every list id, queries the list, filtered to one field value when a
            // field name is given, and writes one row per returned item through ProcessItem.
            if (StartIndex == 0)
            {
                rowindex = 1;
                IEnumerable<SPList> SPList;
                // Deferred LINQ: each id is matched by scanning the current web's lists only as
                // the foreach below enumerates, so the lookup also runs inside the try.
                SPList = _listids.Select(lstid => SPContext.Current.Web.Lists.OfType<SPList>().FirstOrDefault(lst => lst.ID.Equals(lstid)));
                // One try surrounds the whole loop, so an exception on one list ends the pass and
                // the lists after it are not exported.
                try
                {
                    foreach (SPList slist in SPList)
                    {
                        var list = slist;
                        var collabQuery = new SPQuery();
                        listName = list.Title;
                        var query = string.Empty;
                        // A non-empty _fldName filters items to that field's value; an empty one
                        // exports every item.
                        if (_fldName != "")
                        {
                            var fields = list.Fields;
                            // Matches the field title without regard to case and stores the list's
                            // exact spelling in _fldName for the indexer below. If titles repeat,
                            // the last match wins, and the rewritten name carries over to the next
                            // list.
                            foreach (var fldTitle in fields.Cast<SPField>().Where(fld => string.Equals(fld.Title, _fldName, StringComparison.InvariantCultureIgnoreCase))
                               .Select(fld => fld.Title))
                            {
                                _fldName = fldTitle;
                            }
                            var spfield = list.Fields[_fldName];
                            //Neutrally "_fldValue" is converted for not localized for string, boolean and number.
                            // Specified for "datetime" column alone as SPQuery only supports ISO8601 format for "datetime" column
                            if (spfield.Type == SPFieldType.DateTime)
                            {
                                // TryParse overwrites this initial value: on a parse failure, date
                                // is DateTime.MinValue.
                                DateTime date = DateTime.Now;
                                DateTime.TryParse(_fldValue, out date);
                                string dateString = SPUtility.CreateISO8601DateTimeFromSystemDateTime(date);
                                query = string.Format(DORNEMEXConstants.Web_DateBoundary, spfield.InternalName, dateString);
                            }
                            if (spfield.Type != SPFieldType.DateTime)
                            {
                                // SecurityElement.Escape replaces XML special characters, for
                                // example & becomes &amp;, so the value can sit inside the CAML
                                // query text.
                                query = string.Format(DORNEMEXConstants.Web_AgreementBoundary, spfield.InternalName, System.Security.SecurityElement.Escape(_fldValue));
                            }
                        }
                        else
                        {
                            query = DORNEMEXConstants.Web_GetAllItemBoundary;
                        }

                        collabQuery.Query = query;
                        collabQuery.ViewAttributes = DORNEMEXConstants.ViewAttributes;
                        // Strict throttling makes SharePoint raise SPQueryThrottledException
                        // instead of running a query over the limit; that exception is caught
                        // below.
                        collabQuery.QueryThrottleMode = SPQueryThrottleOption.Strict;
                        // Items come back 1000 per page and the loop follows
                        // ListItemCollectionPosition, so a list with 2500 matches takes three
                        // GetItems calls.
                        collabQuery.RowLimit = 1000;
                        remarks = DORNEMEXConstants.listremarks + list.Title;
                        exception = DORNEMEXConstants.listexception + list.Title;
                        do
                        {
                            SPListItemCollection items = list.GetItems(collabQuery);
                            foreach (SPListItem item in items)
                            {
                                ProcessItem(item);
                            }
                            // A null position after the last page ends the loop.
                            collabQuery.ListItemCollectionPosition = items.ListItemCollectionPosition;
                        } while (collabQuery.ListItemCollectionPosition != null);


                    }
                }
                catch (SPQueryThrottledException ex)
                {
                    SPUtility.TransferToErrorPage(ex.Message);
                    LoggingService.LogError(DORNEMEXConstants.serviceName, ex.Message);
                }
                catch (TimeoutException ex)
                {
                    LoggingService.LogError(DORNEMEXConstants.serviceName, ex.Message);
                }
                catch (System.Threading.ThreadAbortException ex)
                {
                    // A ThreadAbortException is raised again automatically when this catch ends,
                    // so logging is all this block does.
                    LoggingService.LogError(DORNEMEXConstants.serviceName, ex.Message);
                }
                catch (Exception ex)
                {
                    // Appends the message to this list's exception text, logs it and writes
                    // failure audit entries naming the list that was in progress.
                    exception += DORNEMEXConstants.Error + ex.Message;
                    LoggingService.LogError(DORNEMEXConstants.serviceName, exception);
                    //Adding Export startup parameters in the Audit entry.
                    proxy.AddActionEntry(DORNEMEXConstants.Export, Definition, web.CurrentUser.LoginName.ToString(), DateTime.UtcNow, ex.Message, DORNEMEXConstants.Fail);

                    //AddObject method including Web URL - Source.
                    proxy.AddAuditObjectEntry(listName, SPContext.Current.Site.RootWeb.Title, DORNEMEXConstants.Export, url);
                    proxy.AddAuditDetailsEntry(listName, null, null, DateTime.UtcNow, ex.Message, DORNEMEXConstants.Fail);

                }
            }
            //Content properties
            if (StartIndex == 1)
            {
                columnReferenceIndex = 1;
                rowReferenceIndex = 1;
                // Field-settings pass. count starts at 2 below the header row and is shared across
                // lists, so every list's field rows follow one another down the same sheet.
                int count = 2;
                IEnumerable<SPList> SPList;
                SPList = _listids.Select(lstid => SPContext.Current.Web.Lists.OfType<SPList>().FirstOrDefault(lst => lst.ID.Equals(lstid)));
                foreach (SPList spList in SPList)
                {
                    var splist = spList;
                    SPQuery qry;
                    // Each list has its own try, so unlike the item pass, a failure on one list
                    // does not stop the lists after it.
                    try
                    {
                        qry = new SPQuery();
                        listName = splist.Title;
                        remarks = DORNEMEXConstants.listremarks + splist.Title;
                        exception = DORNEMEXConstants.listexception + splist.Title;
                        qry.Query = DORNEMEXConstants.Web_GetAllItemBoundary;
                        qry.ViewAttributes = DORNEMEXConstants.ViewAttributes;
                        qry.QueryThrottleMode = SPQueryThrottleOption.Strict;
                        qry.RowLimit = 1000;
                        // Site URL, Delimiter and the list's root folder; used as the location of
                        // the audit object entries for this list.
                        url = SPContext.Current.Site.Url + DORNEMEXConstants.Delimiter + splist.RootFolder;
                        // Definition becomes the XML of a one-row table holding the root web title
                        // as source and the list title as destination, and it goes with every
                        // audit entry for this list.
                        StringWriter sw = new StringWriter();
                        DataTable table = new DataTable(DORNEMEXConstants.urls);
                        table.Columns.Add(DORNEMEXConstants.SourceColumn);
                        table.Columns.Add(DORNEMEXConstants.DestinationColumn);
                        DataRow dr = table.NewRow();
                        dr[DORNEMEXConstants.SourceColumn] = SPContext.Current.Site.RootWeb.Title;
                        dr[DORNEMEXConstants.DestinationColumn] = splist.Title;
                        table.Rows.Add(dr);
                        table.WriteXml(sw);
                        Definition = sw.ToString();
                        // Each field has its own try, so a failing field is logged and the loop
                        // moves on to the next one.
                        foreach (SPField colFld in splist.Fields)
                        {
                            try
                            {

                                // The column cursor returns to A for each field row.
                                columnReferenceIndex = 1;
                                if (splist.Fields.ContainsField(colFld.InternalName))
                                {
                                    var fieldRequired = string.Empty;
                                    // Required fields get the FieldRequired text and the rest get
                                    // Blank; the same constants render boolean item values in
                                    // GetOpenxmlCellwithDatatypevalue.
                                    if (colFld.Required)
                                    {
                                        fieldRequired = DORNEMEXConstants.FieldRequired;
                                    }
                                    else
                                    {
                                        fieldRequired = DORNEMEXConstants.Blank;
                                    }
                                    // Choice and MultiChoice fields list their choices in the
                                    // Settings cell, each followed by Delimiter. Starting from
                                    // null, choices Red and Blue give Red, Delimiter, Blue,
                                    // Delimiter.
                                    if (colFld.Type == SPFieldType.Choice)
                                    {
                                        var fldChoice = (SPFieldChoice)splist.Fields.GetFieldByInternalName(colFld.InternalName);
                                        fieldChoices = null;

                                        foreach (string choice in fldChoice.Choices)
                                        {
                                            fieldChoices = fieldChoices + choice + DORNEMEXConstants.Delimiter;
                                        }
                                    }
                                    if (colFld.Type == SPFieldType.MultiChoice)
                                    {
                                        var fldChoice = (SPFieldMultiChoice)splist.Fields.GetFieldByInternalName(colFld.InternalName);
                                        fieldChoices = null;
                                        foreach (string choice in fldChoice.Choices)
                                        {
                                            fieldChoices = fieldChoices + choice + DORNEMEXConstants.Delimiter;
                                        }
                                    }
                                    // Lookup fields put the target list title and lookup field in
                                    // Reference. LookupList holds the target list id as text,
                                    // which is parsed to a Guid to find the list in the current
                                    // web; the text is appended to referenceField, starting from
                                    // the null left by the previous row.
                                    if (colFld.Type == SPFieldType.Lookup)
                                    {
                                        var fldLookup = (SPFieldLookup)splist.Fields.GetFieldByInternalName(colFld.InternalName);
                                        if (fldLookup.LookupList != "")
                                        {
                                            SPList lookup = web.Lists[new Guid(fldLookup.LookupList)];

                                            referenceField += DORNEMEXConstants.Delimiter + DORNEMEXConstants.refList + lookup.Title + DORNEMEXConstants.refListfield + fldLookup.LookupField;
                                        }
                                        else
                                            referenceField = "";
                                    }
                                    // Business data fields are matched by type name and record
                                    // their system instance name and BDC field name.
                                    if (colFld.TypeAsString == "BusinessData")
                                    {
                                        SPBusinessDataField srcfield = (SPBusinessDataField)splist.Fields.GetFieldByInternalName(colFld.InternalName);
                                        referenceField = DORNEMEXConstants.refSearch + srcfield.SystemInstanceName + DORNEMEXConstants.refSearchField + srcfield.BdcFieldName;
                                    }
                                    // count++ gives this field the current row number and moves on
                                    // for the next field; numbering runs on across lists, so lists
                                    // with 5 and then 3 written fields fill rows 2 to 9.
                                    Row topExcelHeaderTable = new Row { RowIndex = (uint)count++ };
                                    rowReferenceIndex = (uint)topExcelHeaderTable.RowIndex;
                                    excelwriter.WriteStartElement(topExcelHeaderTable);
                                    // Seven cells in columns A to G, matching the headers
                                    // WriteHeaders writes for this pass.
                                    excelwriter.WriteElement(new Cell
                                    {
                                        CellValue = new CellValue(spList.Title),
                                        DataType = CellValues.String,
                                        CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex)
                                    });
                                    excelwriter.WriteElement(new Cell
                                    {
                                        CellValue = new CellValue(colFld.Title),
                                        DataType = CellValues.String,
                                        CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex)
                                    });
                                    excelwriter.WriteElement(new Cell
                                    {
                                        CellValue = new CellValue(colFld.TypeAsString),
                                        DataType = CellValues.String,
                                        CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex)
                                    });
                                    excelwriter.WriteElement(new Cell
                                    {
                                        CellValue = new CellValue(fieldRequired),
                                        DataType = CellValues.String,
                                        CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex)
                                    });
                                    excelwriter.WriteElement(new Cell
                                    {
                                        CellValue = new CellValue(colFld.DefaultValue),
                                        DataType = CellValues.String,
                                        CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex)
                                    });
                                    excelwriter.WriteElement(new Cell
                                    {
                                        CellValue = new CellValue(fieldChoices),
                                        DataType = CellValues.String,
                                        CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex)
                                    });
                                    excelwriter.WriteElement(new Cell
                                    {
                                        CellValue = new CellValue(referenceField),
                                        DataType = CellValues.String,
                                        CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex)
                                    });
                                    excelwriter.WriteEndElement();
                                    fieldChoices = null;
                                    referenceField = null;
                                }
                            }
                            catch (SPQueryThrottledException ex)
                            {
                                SPUtility.TransferToErrorPage(ex.Message);
                                LoggingService.LogError(DORNEMEXConstants.serviceName, ex.Message);
                            }
                            catch (TimeoutException ex)
                            {
                                LoggingService.LogError(DORNEMEXConstants.serviceName, ex.Message);
                            }
                            catch (System.Threading.ThreadAbortException ex)
                            {
                                LoggingService.LogError(DORNEMEXConstants.serviceName, ex.Message);
                            }
                            catch (Exception ex)
                            {
                                // Any other field error is logged under the critical source and
                                // the loop carries on.
                                LoggingService.LogError(DORNEMEXConstants.critical, ex.Message);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // A list-level failure is logged and audited as an ExportListSettings
                        // failure.
                        LoggingService.LogError(DORNEMEXConstants.critical, exception);

                        //Adding Export startup parameters in the Audit entry.
                        proxy.AddActionEntry(DORNEMEXConstants.ExportListSettings, Definition, web.CurrentUser.LoginName.ToString(), DateTime.UtcNow, ex.Message, DORNEMEXConstants.Fail);

                        //AddObject method including Web URL - Source.
                        proxy.AddAuditObjectEntry(listName, SPContext.Current.Site.RootWeb.Title, DORNEMEXConstants.Export, url);
                        proxy.AddAuditDetailsEntry(listName, null, null, DateTime.UtcNow, ex.Message, DORNEMEXConstants.Fail);

                    }
                    //Passing the Export Starup parameters along with the Audit entry for Export success.
                    proxy.AddActionEntry(DORNEMEXConstants.Export, Definition, web.CurrentUser.LoginName.ToString(), DateTime.UtcNow, DORNEMEXConstants.sucessMessage, DORNEMEXConstants.sucessStatus);
                    // AddObject method including Web URL - Source.
                    proxy.AddAuditObjectEntry(listName, SPContext.Current.Site.RootWeb.Title, DORNEMEXConstants.Export, url);
                    // These success entries run for each list after its try and catch, whether or
                    // not the catch above recorded a failure.
                    proxy.AddAuditDetailsEntry(listName, null, null, DateTime.UtcNow, DORNEMEXConstants.sucessMessage, DORNEMEXConstants.sucessStatus);

                }
            }
        }

        /// <summary>
        /// Writes the row of a single list item.
        /// </summary>
        private void ProcessItem(SPListItem item)
        {
            // rowindex is advanced before writing, so each item takes the row after the previous
            // one.
            rowindex++;
            WriteRowColumnsValue(item);

        }

        /// <summary>
        /// Write content properties for the static columns(cells) of the row
        /// </summary>
        private void WriteRowColumnsValue(SPListItem item)
        {
            //For Content properties
            if (StartIndex == 0)
            {
                // Writes only on the item pass; when StartIndex is 1 the method does nothing.
                SPList list = item.ParentList;
                // Column A holds the item's URL: the parent web URL and the item's Url joined by a
                // slash. This local variable hides the url field.
                string url = $@"{list.ParentWeb.Url}/{item.Url}";
                columnReferenceIndex = 1;

                Row topExcelHeaderTable = new Row { RowIndex = (uint)rowindex };
                rowReferenceIndex = (uint)topExcelHeaderTable.RowIndex;
                excelwriter.WriteStartElement(topExcelHeaderTable);
                excelwriter.WriteElement(new Cell
                {
                    CellValue = new CellValue(url),
                    DataType = CellValues.String,
                    CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex)
                });
                // One cell per columns key, in the same dictionary order as the header labels, so
                // each value sits under its label.
                foreach (string columnValue in columns.Keys)
                {
                    try
                    {
                        // A key that is not a field of this list gets an empty cell, so the values
                        // after it stay in their columns; this matters when lists with different
                        // fields share one sheet.
                        if ((list.Fields.ContainsField(columnValue)))
                        {
                            var field = list.Fields.GetFieldByInternalName(columnValue);
                            // Reads the raw item value by field id and lets
                            // GetOpenxmlCellwithDatatypevalue turn it into text according to the
                            // field type.
                            var value = item[field.Id];
                            excelwriter.WriteElement(GetOpenxmlCellwithDatatypevalue(field.TypeAsString, value, field, item));
                        }
                        else
                        {
                            excelwriter.WriteElement(new Cell
                            {
                                CellValue = new CellValue(string.Empty),
                                DataType = CellValues.String,
                                CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex)
                            });
                        }
                    }
                    catch (Exception ex)
                    {
                        // On any error the value becomes an empty cell, which again keeps one cell
                        // per column.
                        LoggingService.LogError(DORNEMEXConstants.serviceName, ex.Message);
                        excelwriter.WriteElement(new Cell
                        {
                            CellValue = new CellValue(string.Empty),
                            DataType = CellValues.String,
                            CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex)
                        });
                    }
                }
                excelwriter.WriteEndElement();
            }
        }

        /// <summary>
        /// Write non - String cell based on the datatype
        /// </summary>
        /// <param name="FieldTypeAsString">field type</param>
        /// <returns>Cell</returns>
        private Cell GetOpenxmlCellwithDatatypevalue(string FieldTypeAsString, object value, SPField field, SPListItem item)
        {
            string cellValue;
            // A null value gives an empty string cell; ColumnNameFromIndex is still called, so the
            // cursor moves past this column.
            if (value == null)
            {
                return new Cell() { CellValue = new CellValue(string.Empty), DataType = CellValues.String, CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex) };
            }
            else
            {
                cellValue = value.ToString();
                // The type name is compared in lower case, and every branch returns a String-typed
                // cell, so numbers and dates are stored as text.
                switch (FieldTypeAsString.ToLower())
                {
                    case "int":
                    case "counter":

                        // If the value holds a semicolon, only the text from two characters after
                        // it is kept: 12;#34 has its semicolon at index 2, so Substring(4) leaves
                        // 34.
                        if (cellValue.IndexOf(';') >= 0)
                            cellValue = cellValue.Substring(cellValue.IndexOf(';') + 2);
                        return new Cell() { CellValue = new CellValue(cellValue), DataType = CellValues.String, CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex) };
                    case "choice":
                        // Five choice values, compared in lower case, are replaced by display
                        // constants; any other choice text is written unchanged.
                        switch (cellValue.ToLower())
                        {
                            case "cancel":
                                cellValue = DORNEMEXConstants.Cancel;
                                break;
                            case "menu":
                                cellValue = DORNEMEXConstants.Menu;
                                break;
                            case "choose":
                                cellValue = DORNEMEXConstants.Confirm;
                                break;
                            case "noupdate":
                                cellValue = DORNEMEXConstants.NoUpdate;
                                break;
                            case "newcontenttype":
                                cellValue = DORNEMEXConstants.NewContentType;
                                break;
                        }
                        return new Cell() { CellValue = new CellValue(cellValue), DataType = CellValues.String, CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex) };
                    case "metadata":
                        // Managed metadata values are rendered by the field's GetFieldValueAsText,
                        // reading the item again by internal name, instead of by ToString.
                        cellValue = field.GetFieldValueAsText(item[field.InternalName]);
                        return new Cell() { CellValue = new CellValue(cellValue), DataType = CellValues.String, CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex) };
                    case "boolean":
                        // The True and False texts become the same FieldRequired and Blank texts
                        // used for the Required column; a value matching neither keeps its
                        // ToString text.
                        if (string.Equals(value.ToString(), DORNEMEXConstants.True))
                            cellValue = DORNEMEXConstants.FieldRequired;
                        else if (string.Equals(value.ToString(), DORNEMEXConstants.False))
                            cellValue = DORNEMEXConstants.Blank;

                        return new Cell() { CellValue = new CellValue(cellValue), DataType = CellValues.String, CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex) };
                    default:
                        // Every other field type is written as its ToString text.
                        return new Cell() { CellValue = new CellValue(cellValue), DataType = CellValues.String, CellReference = string.Concat(ColumnNameFromIndex(columnReferenceIndex), rowReferenceIndex) };
                }
            }
        }
        #endregion RowProcessing
    }
}
