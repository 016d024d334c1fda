/*
 * Exports SharePoint content type details to an .xlsx workbook that has one worksheet per name in
 * ctypes, each with a header row and then rows describing that content type and where it is used.
 * A run starts from CtypesList or GenerateExcel. The first pass creates the file with all its
 * sheets and a stylesheet, then opens it once into xlDoc. Each pass streams one sheet through an
 * OpenXmlWriter: InsertCellInWorksheet writes the headers and ExtractContentTypeInfo writes the
 * data rows. EndExcelWriting closes the sheet and, while content types remain, advances
 * xlReferenceIndex and calls GenerateExcel again, so the passes nest recursively, one per content
 * type, with ColumnNameFromIndex advancing the shared column counter as a side effect.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Data.SqlClient;
using System.Data;
using System.Xml.Serialization;
using System.IO;
using System.Text.RegularExpressions;
using System.ComponentModel;
using System.Collections;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Spreadsheet;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Taxonomy;

namespace SPOrganizer.Common.Model
{
    /// <summary>
    /// Excel Generated Related Operations.
    /// </summary>
    public class ViewerExport
    {
        /// <summary>
        /// Long Value To Assign.
        /// </summary>
        private Int64 xlReferenceIndex = 0;

        /// <summary>
        /// Counts how often the document has been closed.
        /// </summary>
        public int close = 0;

        /// <summary>
        /// Worksheet Count.
        /// </summary>
        public int worksheetCount = 0;

        /// <summary>
        /// OpenXmlWriter
        /// </summary>
        private OpenXmlWriter xlWriter;

        /// <summary>
        /// SpreadsheetDocument.
        /// </summary>
        private SpreadsheetDocument xlDoc;

        /// <summary>
        /// WorkbookPart
        /// </summary>
        private WorkbookPart xlWorkbookPart;

        /// <summary>
        /// List Contains WorkSheets.
        /// </summary>
        private List<WorksheetPart> xlWorksheets;

        /// <summary>
        /// Declares Worksheetpart
        /// </summary>
        private WorksheetPart xlWorksheetPart;

        /// <summary>
        /// Create File Path.
        /// </summary>
        private string filePath = string.Format(@"{0}\\SharePoint Organizer Files\\DornemexExcelReports\\{1}.xlsx", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), Guid.NewGuid().ToString());
        ///<summary>
        /// Returns the File Path.
        /// </summary>
        public string FilePath
        {
            get
            {
                // The path is built once, when the instance is created, from the common
                // application data folder, fixed subfolders and a new GUID. Each instance
                // therefore writes to its own file, and every read returns the same path.
                return filePath;
            }
        }

        /// <summary>
        /// Column Name Char.
        /// </summary>
        public uint columnReferenceIndex = 1;

        /// <summary>
        /// Row Index Value.
        /// </summary>
        public uint rowReferenceIndex = 1;

        /// <summary>
        /// Headers List For Excel Columns.
        /// </summary>
        private List<string> _headers;

        /// <summary>
        /// Headers For Excel Columns.
        /// </summary>
        public List<string> headers
        {
            // GenerateExcel replaces this list on every pass, so a value assigned from outside is
            // overwritten before it is written.
            get { return _headers; }
            set { _headers = value; }
        }

        /// <summary>
        /// Content Types Collection.
        /// </summary>
        private List<string> _ctypes;

        /// <summary>
        /// Content Types Collection.
        /// </summary>
        public List<string> ctypes
        {
            // A name's position in this list sets both its sheet's order and the xlReferenceIndex
            // value used to look it up. The list must hold at least one name before GenerateExcel
            // runs, because CreateExcelFile reads ctypes[0].
            get { return _ctypes; }
            set { _ctypes = value; }
        }

        /// <summary>
        /// Assigns Content Types List
        /// </summary>
        /// <param name="ctypeNames"></param>
        public void CtypesList(List<string> ctypeNames)
        {
            // The assignment must come first, because GenerateExcel and the methods it calls index
            // ctypes by xlReferenceIndex.
            ctypes = ctypeNames;
            // The whole export runs synchronously. When this call returns without an exception on
            // an instance's first run, the file at FilePath has been written and closed.
            GenerateExcel();
        }

        /// <summary>
        /// Excel Generation Function.
        /// </summary>
        public void GenerateExcel()
        {
            //The Headers To Be Present In Excel File.


            headers = new List<string>();

            //Contains the headers.
            headers.Add("ContentType Title");
            // Header order fixes what each column means. The data rows in ExtractContentTypeInfo
            // write their cells in the same order, A through I, so adding or moving a header means
            // moving the matching cell in every row branch there.
            headers.Add("Content Type Desc");
            headers.Add("ContentType Group");
            headers.Add("Source");
            headers.Add("Content Type Settings");
            headers.Add("Content Type Version");
            headers.Add("Hub Content Type Url");
            headers.Add("Export Type");
            headers.Add("Export Date & Time");



            // This call must run first. It creates the file on the first pass and opens the writer
            // that the next two calls write into.
            Initializecell();
            // The header row is row 1 and data rows start at row 2, so rows reach the writer in
            // ascending order, as the sheet format expects.
            InsertCellInWorksheet(headers);


            // Writes the data rows for the content type named at ctypes[xlReferenceIndex] into the
            // same open SheetData.
            ExtractContentTypeInfo();
            // Closes this sheet and may recurse into GenerateExcel for the next content type, so
            // this call returns only after all later sheets have been written.
            EndExcelWriting();
        }

        private void CreateExcelFile()
        {
            // Cutting the path at its last backslash leaves the folder part. CreateDirectory
            // creates any missing folders and does nothing when they already exist, so
            // SpreadsheetDocument.Create below has a place to write the file.
            Directory.CreateDirectory(this.FilePath.Remove(this.FilePath.LastIndexOf('\\')));
            // Create excel document 
            SpreadsheetDocument spreadsheetdocument =
                SpreadsheetDocument.Create(this.FilePath, SpreadsheetDocumentType.Workbook);

            //Add workbook.
            WorkbookPart workbookpart = spreadsheetdocument.AddWorkbookPart();
            workbookpart.Workbook = new Workbook();

            //Add worksheet
            WorksheetPart worksheetPart = workbookpart.AddNewPart<WorksheetPart>();
            // This part receives the first sheet, named after ctypes[0]. Its empty SheetData is
            // replaced when Initializecell later streams content into a part through
            // OpenXmlWriter.
            worksheetPart.Worksheet = new Worksheet(new SheetData());

            //Append worksheet in workbook.
            Sheets sheets = spreadsheetdocument.WorkbookPart.Workbook.
                            AppendChild<Sheets>(new Sheets());

            //Add new sheet 
            Sheet sheet = new Sheet()
            {
                Id = spreadsheetdocument.WorkbookPart.GetIdOfPart(worksheetPart),
                SheetId = 1,
                Name = ToSheetName(ctypes[0])
            };

            //Append Sheet In Sheets.         
            sheets.Append(sheet);
            // The workbook XML is saved before the styles part is added; that part is saved
            // separately below.
            spreadsheetdocument.WorkbookPart.Workbook.Save();

            //Add CellFormats.          
            WorkbookStylesPart stylesPart = workbookpart.AddNewPart<WorkbookStylesPart>();
            // The styles part is created only here, so every sheet added later by InsertWorksheet
            // shares this one stylesheet.
            stylesPart.Stylesheet = GenerateStylesheet();
            stylesPart.Stylesheet.Save();

            #region Additional Sheets
            // Closing the package writes it to disk and releases the file, so InsertWorksheet can
            // reopen it by path for each further sheet and Initializecell can open it afterwards.
            spreadsheetdocument.Close();
            // Adds one sheet for each remaining content type, in list order, so sheet n is named
            // after ctypes[n].
            for (int Count = 1; Count < ctypes.Count; Count++)
            {
                // Each call opens, extends, saves and disposes the package. For N content types,
                // the file is therefore reopened N-1 times before Initializecell opens it for
                // writing.
                InsertWorksheet(this.FilePath, Count);
            }
            #endregion
        }

        /// <summary>
        /// Insert the new worksheet to workbook.
        /// </summary>
        /// <param name="docName"></param>
        public void InsertWorksheet(string docName, int count)
        {
            // The using block disposes the document at its end, which saves the changes and
            // releases the file before the next InsertWorksheet call or the Open in
            // Initializecell.
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(docName, true))
            {
                // Add a blank WorksheetPart.
                WorksheetPart newWorksheetPart = document.WorkbookPart.AddNewPart<WorksheetPart>();
                newWorksheetPart.Worksheet = new Worksheet(new SheetData());
                newWorksheetPart.Worksheet.Save();

                // CreateExcelFile always appends a Sheets element, so GetFirstChild finds it when
                // this runs after CreateExcelFile.
                Sheets sheets = document.WorkbookPart.Workbook.GetFirstChild<Sheets>();
                string relationshipId = document.WorkbookPart.GetIdOfPart(newWorksheetPart);

                //Get maximum sheetld
                uint sheetId = 1;
                // Sheet ids must not repeat, so the new id is one above the largest existing one.
                // Example: sheets with ids 1 and 2 give the new sheet id 3. With no sheets, the id
                // stays 1.
                if (sheets.Elements<Sheet>().Count() > 0)
                {
                    sheetId =
                        sheets.Elements<Sheet>().Select(s => s.SheetId.Value).Max() + 1;
                }

                // Sheet names are built from the content type names, in the order of ctypes.
                string sheetName = ToSheetName(ctypes[count]);
                // The relationship id ties this sheet entry to the new worksheet part. ToSheetName
                // does not check for duplicates, so two content type names that become the same
                // text after it yield two sheets with equal names.
                Sheet sheet = new Sheet()
                {
                    Id = relationshipId,
                    SheetId = sheetId,
                    Name = sheetName
                };

                sheets.Append(sheet);
                document.WorkbookPart.Workbook.Save();
            }
        }

        /// <summary>
        /// Makes a content type name usable as a sheet name.
        /// </summary>
        private static string ToSheetName(string name)
        {
            // Every colon, backslash, slash, question mark, asterisk and square bracket becomes an
            // underscore, since Excel rejects these in sheet names. Example: "Doc/Report[1]"
            // becomes "Doc_Report_1_".
            string sheetName = Regex.Replace(name, @"[:\\/?*\[\]]", "_");
            // Excel limits sheet names to 31 characters, so longer names keep only their first 31.
            // Example: a 40-character name loses its last 9 characters.
            sheetName = sheetName.Length > 31 ? sheetName.Substring(0, 31) : sheetName;
            // Apostrophes are trimmed from both ends after the cut, because a sheet name may not
            // begin or end with one. This can leave fewer than 31 characters, and a name made only
            // of apostrophes becomes empty.
            return sheetName.Trim('\'');
        }

        /// <summary>
        /// Initializes the Cell.
        /// </summary>

        private void Initializecell()
        {
            //Create file path if it doesn't contains file.            
            if (xlReferenceIndex == 0)
            {
                // An xlReferenceIndex of 0 marks the first pass. Only that pass builds the file
                // with all its sheets and opens it; later passes reuse the open xlDoc.
                CreateExcelFile();
                // The document is opened for editing and stays open across all passes.
                // EndExcelWriting closes it once, after the last sheet.
                xlDoc = SpreadsheetDocument.Open(filePath, true); //Opens the existing file.
            }

            xlWorkbookPart = xlDoc.WorkbookPart; //Gets the WorkbookPart.
            // The list is rebuilt on every pass, and position xlReferenceIndex picks this pass's
            // part: pass 0 takes the first part in the enumeration, pass 1 the second, and so on.
            xlWorksheets = xlWorkbookPart.WorksheetParts.ToList(); //Add all WorkSheetParts to a List.

            // If the list is empty, xlWorksheetPart keeps its previous value, which is null on the
            // first pass.
            if (xlWorksheets.Count > 0)
                xlWorksheetPart = xlWorksheets[Convert.ToInt32(xlReferenceIndex)]; //Gets a worksheet using Index.

            // Create OpenXML object.
            xlWriter = OpenXmlWriter.Create(xlWorksheetPart);
            // Elements opened here stay open while the header and data rows are written. Only
            // EndExcelWriting writes their end elements, so every pass must reach it for the sheet
            // XML to be complete.
            xlWriter.WriteStartElement(new Worksheet());
            xlWriter.WriteStartElement(new SheetData());
        }

        /// <summary>
        /// Inserts Cell In Worksheet.
        /// </summary>
        /// <param name="columns">Take List As A Parameter Which Are To Insert In Excel.</param>
        private void InsertCellInWorksheet(List<string> columns)
        {
            //Initializes ColumnReferenceIndex, RowReferenceIndex To 1.
            columnReferenceIndex = 1;
            Row headerRow = new Row();
            headerRow.RowIndex = 1;
            // Copying the row number lets the cell references below end in 1: A1, B1 and so on.
            rowReferenceIndex = headerRow.RowIndex;  //Satisfies Excel File Format.            
            xlWriter.WriteStartElement(headerRow);

            //Insert Cell Value as List Item. 
            foreach (string item in columns)
            {
                // ColumnNameFromIndex both returns the letter and increments columnReferenceIndex.
                // The nine headers therefore land in A1 through I1 without a loop counter.
                xlWriter.WriteElement(new Cell()
                {
                    CellValue = new CellValue(item),
                    DataType = CellValues.String,
                    CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                });
            }
            // This closes only the header Row; SheetData stays open for the data rows.
            xlWriter.WriteEndElement();
        }

        /// <summary>
        /// Ends Excel Writing.
        /// </summary>
        public void EndExcelWriting()
        {
            //Write End Element For WorkSheetPart and SheetData.
            xlWriter.WriteEndElement();
            // These end elements match the two starts in Initializecell: the first closes
            // SheetData and this one closes Worksheet.
            xlWriter.WriteEndElement();

            // Closing the writer finishes this part's XML. It must happen before a recursive pass
            // opens a writer on the next part.
            xlWriter.Close();

            //Excel Generation For Next Content Type.
            if (Convert.ToInt64(xlReferenceIndex) < ctypes.Count - 1)
            {
                // Example with three content types: pass 0 writes sheet 1 and calls pass 1, which
                // calls pass 2. Pass 2 finds 2 equal to Count - 1 and does not recurse.
                ++xlReferenceIndex;
                // xlReferenceIndex is no longer 0 here, so Initializecell skips file creation and
                // uses the already open xlDoc.
                GenerateExcel();
            }

            // Because the passes nest, the innermost pass reaches this test first, after every
            // sheet is written, and closes xlDoc. The outer passes then find close at 1 and skip
            // it. Nothing in this class resets close.
            if (close == 0)
            {
                ++close;
                if (xlDoc != null)
                    xlDoc.Close();
            }
        }



        /// <summary>
        /// Returns the Cell Reference Name.
        /// </summary>
        /// <param name="columnIndex">Accepts the Column Index that points of excel file row's column location.</param>
        /// <returns>Returns the Excel's Cell Reference Name.</returns>
        public string ColumnNameFromIndex(UInt32 columnIndex)
        {
            // Columns are numbered in bijective base 26, where A is 1, Z is 26 and AA is 27, so
            // there is no zero digit.
            UInt32 remainder;
            string columnName = "";
            while (columnIndex != 0)
            {
                // Subtracting 1 maps the current digit to 0 through 25. Example for 28: (28-1)%26
                // is 1, giving 'B', and the next value is (28-1)/26 = 1. Then remainder 0 gives
                // 'A' and (1-0)/26 = 0 ends the loop, returning "AB". Example for 26: remainder 25
                // gives 'Z' and (26-25)/26 = 0, returning "Z".
                remainder = (columnIndex - 1) % 26;
                // 65 is the character code of 'A'. The letter is prepended because the least
                // significant letter is computed first.
                columnName = Convert.ToChar(65 + remainder).ToString() + columnName;
                columnIndex = (columnIndex - remainder) / 26;
            }
            // Every call advances the shared columnReferenceIndex by one, whatever index was
            // passed. Callers pass columnReferenceIndex itself, so consecutive calls walk A, B, C.
            // An input of 0 returns an empty string but still increments the counter.
            columnReferenceIndex++;
            return columnName;
        }

        /// <summary>
        /// Create Stylesheet For Excel.
        /// </summary>
        /// <returns>Excel Document Stylesheet.</returns>
        private Stylesheet GenerateStylesheet()
        {
            // Fonts, fills and borders are referred to by their position, since each CellFormat
            // names them through FontId, FillId and BorderId, so reordering an entry changes every
            // format that points at it. Excel expects the first two fills to be none and gray125,
            // which is why the solid fill sits at index 2.
            Stylesheet styleSheet = new Stylesheet(
                 new Fonts(
                     new DocumentFormat.OpenXml.Spreadsheet.Font( // Index 0 - The default font.
                        new FontSize() { Val = 11 },
                        new Color() { Rgb = new HexBinaryValue() { Value = "000000" } },
                        new FontName() { Val = "Calibri" }),
                     new Font(new Bold(), //Index 1
                        new FontSize() { Val = 11 },
                        new Color() { Rgb = new HexBinaryValue() { Value = "FFFFFF" } },
                        new FontName() { Val = "Calibri" }),
                     new Font(new Italic(), //Index 2
                        new FontSize() { Val = 11 },
                        new Color() { Rgb = new HexBinaryValue() { Value = "000000" } },
                        new FontName() { Val = "Calibri" }),
                     new Font(//Index 3
                        new FontSize() { Val = 16 },
                        new Color() { Rgb = new HexBinaryValue() { Value = "000000" } },
                        new FontName() { Val = "Tahoma" })
                ),
                 new Fills(
                    new Fill(
                        new PatternFill() { PatternType = PatternValues.None }), // Index 0 - The default fill.
                    new Fill(
                        new PatternFill() { PatternType = PatternValues.Gray125 }), // Index 1 - Gray125 fill.
                    new Fill(
                        new PatternFill(new ForegroundColor { Rgb = new HexBinaryValue() { Value = "A2B2C2" } }) // Index 2 - Solid fill.
                        { PatternType = PatternValues.Solid })
                ),
                 new Borders(
                    new Border(// Index 0 - The default border.
                        new LeftBorder(),
                        new RightBorder(),
                        new TopBorder(),
                        new BottomBorder(),
                        new DiagonalBorder()),
                    new Border(// Index 1 - Thin border.
                        new LeftBorder(new Color() { Auto = true }) { Style = BorderStyleValues.Thin },
                        new RightBorder(new Color() { Auto = true }) { Style = BorderStyleValues.Thin },
                        new TopBorder(new Color() { Auto = true }) { Style = BorderStyleValues.Thin },
                        new BottomBorder(new Color() { Auto = true }) { Style = BorderStyleValues.Thin },
                        new DiagonalBorder())
                ),
                 new CellFormats(
                    new CellFormat() { FontId = 0, FillId = 0, BorderId = 0 }, // Index 0 - The default cell style.
                    new CellFormat() { FontId = 1, FillId = 0, BorderId = 0, ApplyFont = true }, // Index 1 - Bold
                    new CellFormat() { FontId = 2, FillId = 0, BorderId = 0, ApplyFont = true }, // Index 2 - Italic
                    new CellFormat() { FontId = 3, FillId = 0, BorderId = 0, ApplyFont = true }, // Index 3 - Large font
                    new CellFormat() { FontId = 0, FillId = 2, BorderId = 0, ApplyFill = true } // Index 4 - Solid fill
                    ,
                    new CellFormat(new Alignment()
                    {
                        Horizontal = HorizontalAlignmentValues.Center,
                        Vertical = VerticalAlignmentValues.Center
                    })
                    {
                        // The centered format keeps the default font, fill and border.
                        // ApplyAlignment set to true is what makes the alignment take effect.
                        FontId = 0,
                        FillId = 0,
                        BorderId = 0,
                        ApplyAlignment = true
                    }, // Index 5 - Centered
                    new CellFormat() { FontId = 0, FillId = 0, BorderId = 1, ApplyBorder = true } // Index 6 - Border

                )
            );

            // CreateExcelFile attaches this stylesheet to the workbook's styles part and saves it
            // there.
            return styleSheet;
        }

        /// <summary>
        /// Extracts Content Type & Creates Cell.
        /// </summary>
        private void ExtractContentTypeInfo()
        {
            #region Declaration
            // The site and web come from the current SharePoint request context, so the export
            // describes the web the request belongs to.
            SPSite Site = SPContext.Current.Site;
            SPWeb Web = SPContext.Current.Web;
            // Row 1 holds the headers, so data starts at row 2. Each written row uses the current
            // value and then advances it.
            int rowIndex = 2;
            List<string> contentTypeUsageUrlLists = new List<string>();
            List<string> webContentTypeCollection = new List<string>();
            #endregion


            columnReferenceIndex = 1;
            rowReferenceIndex = 1;
            try
            {
                // The content type is looked up by name in the current web's collection, using the
                // name at position xlReferenceIndex in ctypes. The Int64 index reaches int through
                // a string parse.
                SPContentType currentContentType = Web.ContentTypes[ctypes[int.Parse(xlReferenceIndex.ToString())]];
                // The usages are the places where this content type is in use. Each one is either
                // a list, marked by IsUrlToList, or a web.
                IList<SPContentTypeUsage> SPCTUsage = SPContentTypeUsage.GetUsages(currentContentType);

                if (SPCTUsage.Count == 0)
                {
                    columnReferenceIndex = 1;
                    #region Insert To Cell
                    Row Cellrow = new Row();
                    // The row takes the current number and then rowIndex advances, so this single
                    // row is row 2.
                    Cellrow.RowIndex = (UInt32)rowIndex++;
                    rowReferenceIndex = Cellrow.RowIndex;
                    //Row Reference Created.
                    xlWriter.WriteStartElement(Cellrow);
                    //Generate the Required Cells.
                    xlWriter.WriteElement(new Cell()
                    {
                        CellValue = new CellValue(currentContentType.Name),
                        DataType = CellValues.String,
                        CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                    });

                    xlWriter.WriteElement(new Cell()
                    {
                        CellValue = new CellValue(currentContentType.Description),
                        DataType = CellValues.String,
                        CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                    });

                    xlWriter.WriteElement(new Cell()
                    {
                        CellValue = new CellValue(currentContentType.Group),
                        DataType = CellValues.String,
                        CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                    });

                    // Column D gets the title of the web that owns the content type, E the text of
                    // its ReadOnly flag, F its version number and G its DocumentTemplate value.
                    xlWriter.WriteElement(new Cell()
                    {
                        CellValue = new CellValue(currentContentType.ParentWeb.Title),
                        DataType = CellValues.String,
                        CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                    });

                    xlWriter.WriteElement(new Cell()
                    {
                        CellValue = new CellValue(currentContentType.ReadOnly.ToString()),
                        DataType = CellValues.String,
                        CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                    });

                    xlWriter.WriteElement(new Cell()
                    {
                        CellValue = new CellValue(currentContentType.Version.ToString()),
                        DataType = CellValues.String,
                        CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                    });

                    xlWriter.WriteElement(new Cell()
                    {
                        CellValue = new CellValue(currentContentType.DocumentTemplate),
                        DataType = CellValues.String,
                        CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                    });

                    xlWriter.WriteElement(new Cell()
                    {
                        CellValue = new CellValue(""),
                        DataType = CellValues.String,
                        CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                    });

                    xlWriter.WriteElement(new Cell()
                    {
                        CellValue = new CellValue(""),
                        DataType = CellValues.String,
                        CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                    });

                    // Closes this Row before the method returns; SheetData stays open for
                    // EndExcelWriting.
                    xlWriter.WriteEndElement();
                    #endregion
                }
                else
                {

                    #region Identify URL Types From Content Type Usage
                    // Usages are split by kind: list usages contribute their URL, and web usages
                    // contribute the name of the content type found in the matching web.
                    foreach (SPContentTypeUsage SPCT in SPCTUsage)
                    {
                        if (SPCT.IsUrlToList == true)
                        {
                            contentTypeUsageUrlLists.Add(SPCT.Url);
                        }
                        else
                        {
                            // For each web usage, every web in the site collection is opened and
                            // compared with it. Each SPWeb from AllWebs is disposed in the finally
                            // block even if the lookup throws. Example: 2 web usages in a site
                            // with 10 webs open 20 webs.
                            foreach (SPWeb web in Site.AllWebs)
                            {
                                try
                                {
                                    // Only a web whose server-relative URL equals the usage URL
                                    // exactly contributes a name, so a web usage with no matching
                                    // web adds nothing.
                                    if (web.ServerRelativeUrl == SPCT.Url)
                                    {
                                        // The content type is fetched from the matching web by the
                                        // usage's id, and its name is what column H later shows.
                                        SPContentType ct = web.ContentTypes[SPCT.Id];
                                        webContentTypeCollection.Add(ct.Name);
                                    }
                                }
                                finally
                                {
                                    web.Dispose();
                                }
                            }
                        }
                    }
                    #endregion

                    #region CreateCells With Content Type Usage
                    // The row count is the length of the longer list; when the lengths are equal,
                    // the else branch runs with the URL count. Example: 3 list URLs and 1 web name
                    // give 3 rows. Row 2 has the web name in H and the first URL in I, and rows 3
                    // and 4 have H empty with the second and third URLs in I. If both lists are
                    // empty, no data rows are written.
                    if (webContentTypeCollection.Count > contentTypeUsageUrlLists.Count)
                    {
                        //Cell Creation When Web Content Type Available Count Is Greater Than
                        //Site Content Type UsageUrlList Count.
                        for (int SPCT_Count = 0; SPCT_Count <= webContentTypeCollection.Count - 1; SPCT_Count++)
                        {
                            // The column counter is reset on each row so that every row starts at
                            // column A.
                            columnReferenceIndex = 1;
                            #region Insert To Cell
                            Row Cellrow = new Row();
                            // Row numbers continue from 2 upward, one per usage row, with no gaps.
                            Cellrow.RowIndex = (UInt32)rowIndex++;
                            rowReferenceIndex = Cellrow.RowIndex;
                            //Row Reference Created.
                            xlWriter.WriteStartElement(Cellrow);
                            //Generate the Required Cells.
                            xlWriter.WriteElement(new Cell()
                            {
                                CellValue = new CellValue(currentContentType.Name),
                                DataType = CellValues.String,
                                CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                            });

                            xlWriter.WriteElement(new Cell()
                            {
                                CellValue = new CellValue(currentContentType.Description),
                                DataType = CellValues.String,
                                CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                            });

                            xlWriter.WriteElement(new Cell()
                            {
                                CellValue = new CellValue(currentContentType.Group),
                                DataType = CellValues.String,
                                CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                            });

                            xlWriter.WriteElement(new Cell()
                            {
                                CellValue = new CellValue(currentContentType.ParentWeb.Title),
                                DataType = CellValues.String,
                                CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                            });

                            xlWriter.WriteElement(new Cell()
                            {
                                CellValue = new CellValue(currentContentType.ReadOnly.ToString()),
                                DataType = CellValues.String,
                                CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                            });

                            xlWriter.WriteElement(new Cell()
                            {
                                CellValue = new CellValue(currentContentType.Version.ToString()),
                                DataType = CellValues.String,
                                CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                            });

                            xlWriter.WriteElement(new Cell()
                            {
                                CellValue = new CellValue(currentContentType.DocumentTemplate),
                                DataType = CellValues.String,
                                CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                            });

                            if (webContentTypeCollection.Count - 1 >= SPCT_Count && webContentTypeCollection.Count != 0)
                            {
                                xlWriter.WriteElement(new Cell()
                                {
                                    CellValue = new CellValue(webContentTypeCollection[SPCT_Count]),
                                    DataType = CellValues.String,
                                    CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                                });
                            }
                            else
                            {
                                xlWriter.WriteElement(new Cell()
                                {
                                    CellValue = new CellValue(""),
                                    DataType = CellValues.String,
                                    CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                                });
                            }

                            if (contentTypeUsageUrlLists.Count - 1 >= SPCT_Count && contentTypeUsageUrlLists.Count != 0)
                            {
                                xlWriter.WriteElement(new Cell()
                                {
                                    CellValue = new CellValue(contentTypeUsageUrlLists[SPCT_Count]),
                                    DataType = CellValues.String,
                                    CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                                });
                            }
                            else
                            {
                                xlWriter.WriteElement(new Cell()
                                {
                                    CellValue = new CellValue(""),
                                    DataType = CellValues.String,
                                    CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                                });
                            }

                            // Closes the current Row so the next iteration can start a new one
                            // inside the still-open SheetData.
                            xlWriter.WriteEndElement();
                            #endregion
                        }
                    }
                    else
                    {
                        //Cell Creation When Site Content Type UsageUrlList Count Does Greater Than
                        //Web Content Type Available Count.
                        for (int SPCT_Count = 0; SPCT_Count <= contentTypeUsageUrlLists.Count - 1; SPCT_Count++)
                        {
                            // This branch also runs when both lists have the same length, giving
                            // one row per URL.
                            columnReferenceIndex = 1;
                            #region Insert To Cell
                            Row Cellrow = new Row();
                            Cellrow.RowIndex = (UInt32)rowIndex++;
                            rowReferenceIndex = Cellrow.RowIndex;
                            //Row Reference Created.
                            xlWriter.WriteStartElement(Cellrow);
                            //Generate the Required Cells.
                            xlWriter.WriteElement(new Cell()
                            {
                                CellValue = new CellValue(currentContentType.Name),
                                DataType = CellValues.String,
                                CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                            });

                            xlWriter.WriteElement(new Cell()
                            {
                                CellValue = new CellValue(currentContentType.Description),
                                DataType = CellValues.String,
                                CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                            });

                            xlWriter.WriteElement(new Cell()
                            {
                                CellValue = new CellValue(currentContentType.Group),
                                DataType = CellValues.String,
                                CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                            });

                            xlWriter.WriteElement(new Cell()
                            {
                                CellValue = new CellValue(currentContentType.ParentWeb.Title),
                                DataType = CellValues.String,
                                CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                            });

                            xlWriter.WriteElement(new Cell()
                            {
                                CellValue = new CellValue(currentContentType.ReadOnly.ToString()),
                                DataType = CellValues.String,
                                CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                            });

                            xlWriter.WriteElement(new Cell()
                            {
                                CellValue = new CellValue(currentContentType.Version.ToString()),
                                DataType = CellValues.String,
                                CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                            });

                            xlWriter.WriteElement(new Cell()
                            {
                                CellValue = new CellValue(currentContentType.DocumentTemplate),
                                DataType = CellValues.String,
                                CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                            });

                            // Here the web name list may be the shorter one, so rows past its
                            // length get an empty H cell.
                            if (webContentTypeCollection.Count - 1 >= SPCT_Count && webContentTypeCollection.Count != 0)
                            {
                                xlWriter.WriteElement(new Cell()
                                {
                                    CellValue = new CellValue(webContentTypeCollection[SPCT_Count]),
                                    DataType = CellValues.String,
                                    CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                                });
                            }
                            else
                            {
                                xlWriter.WriteElement(new Cell()
                                {
                                    CellValue = new CellValue(""),
                                    DataType = CellValues.String,
                                    CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                                });
                            }

                            if (contentTypeUsageUrlLists.Count - 1 >= SPCT_Count && contentTypeUsageUrlLists.Count != 0)
                            {
                                xlWriter.WriteElement(new Cell()
                                {
                                    CellValue = new CellValue(contentTypeUsageUrlLists[SPCT_Count]),
                                    DataType = CellValues.String,
                                    CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                                });
                            }
                            else
                            {
                                xlWriter.WriteElement(new Cell()
                                {
                                    CellValue = new CellValue(""),
                                    DataType = CellValues.String,
                                    CellReference = ColumnNameFromIndex(columnReferenceIndex) + rowReferenceIndex
                                });
                            }

                            // Closes this usage row before the next one starts.
                            xlWriter.WriteEndElement();
                            #endregion
                        }
                    }
                    #endregion
                }
            }
            catch (Exception ex)
            {
                // The bare throw passes the exception on with its original stack trace.
                // EndExcelWriting is then not reached, so the writer and xlDoc stay open.
                throw;
            }

        } // End Function
    }
}
