/*
 * Turns the first worksheet of a workbook stored in a SharePoint document library into a DataTable
 * of strings. ReadExcelfile walks rows and cells in sheet order and converts date-formatted
 * numbers, shared strings and booleans to text. It fills gaps so each value lands at the row and
 * column of its cell reference. processList records each finished row and tracks the widest one.
 * ConvertListListStringToDataTable then builds one column per position and pads short rows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System.Data;
using System.IO;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Taxonomy;
using DocumentFormat.OpenXml.Office2013.ExcelAc;
using DocumentFormat.OpenXml.Office2010.Excel;

namespace DORNEMEX.Service.Metadata
{
    public class MetadataImport
    {
        /// <summary>
        /// Counts the cells read in the current row; it is reset at the start of each row.
        /// </summary>
        public int columnIndex = 0;
        // Largest row number a worksheet can hold.
        private const uint MaxRowIndex = 1048576;
        /// <summary>
        /// Reads the first sheet of DORNEMEXImport.xlsx from DORNEMEXLibrary into a table of strings. Missing
        /// rows and cells become "", and every row is padded to the widest row.
        /// </summary>
        public DataTable ReadExcelfile(Guid webid, Guid siteId)
        {
            DataTable dt = new DataTable();
            using (SPSite site = new SPSite(siteId))
            using (SPWeb web = site.OpenWeb(webid))
            {
            SPList librarylist = web.Lists["DORNEMEXLibrary"];
            SPQuery queryexcel = new SPQuery();
            queryexcel.ViewFields = "<FieldRef Name='FileLeafRef' />";
            // The query matches the file by exact name and returns at most one item. If none
            // matches, reading item 0 below throws, and nothing in this method catches it.
            queryexcel.Query = "<Where><Eq><FieldRef Name='FileLeafRef' /><Value Type='Text'>DORNEMEXImport.xlsx</Value></Eq></Where>";
            queryexcel.RowLimit = 1;
            var listItemsexcel = librarylist.GetItems(queryexcel);

            Stream StreamMemory = listItemsexcel[0].File.OpenBinaryStream();
           
            SpreadsheetDocument myDoc = SpreadsheetDocument.Open(StreamMemory, false);
            WorkbookPart workbookPart = myDoc.WorkbookPart;
            // Takes the first sheet in workbook order; a workbook with no sheet makes First throw.
            Sheet theSheet = workbookPart.Workbook.Descendants<Sheet>().First();
            WorksheetPart wsPart = (WorksheetPart)(workbookPart.GetPartById(theSheet.Id));
            SheetData data = wsPart.Worksheet.Elements<SheetData>().First();
            List<List<string>> totalRows = new List<List<string>>();
            int MaxCol = 0;
            foreach (Row r in data.Elements<Row>())
            {
                string text = null;
                columnIndex = 0;
                // Checking the bound first caps the padding loop below at about a million rows.
                if (r.RowIndex != null && r.RowIndex.Value > MaxRowIndex)
                {
                    throw new InvalidDataException("Row index exceeds the worksheet row limit.");
                }
                // Adds empty rows for row numbers missing from the sheet. With rows 1 and 4
                // present, row 4 arrives when the list holds one row. Two rows of MaxCol empty
                // strings then stand in for rows 2 and 3, and row 4 is added at index 3.
                while (totalRows.Count < r.RowIndex - 1)
                {
                    var tempCollist = new List<string>();
                    for (int i = 0; i < MaxCol; i++)
                    {
                        tempCollist.Add("");
                    }
                    totalRows.Add(tempCollist);
                }
                List<string> tempRows = new List<string>();
                foreach (Cell c in r.Elements<Cell>())
                {
                    columnIndex++;
                    if (c != null)
                    {
                        text = c.InnerText;

                        // A cell with no data type holds a number, and its style decides whether
                        // the number is shown as a date.
                        if (c.DataType == null)
                        {
                            if (c.StyleIndex != null)
                            {
                                try
                                {
                                    WorkbookStylesPart styleSheet = workbookPart.WorkbookStylesPart;

                                    Stylesheet stylesheet = styleSheet.Stylesheet;
                                    CellFormats cellFormats = stylesheet.Descendants<CellFormats>().FirstOrDefault();
                                    // StyleIndex is a zero-based position in the stylesheet's
                                    // CellFormats list.
                                    CellFormat cellFormat = cellFormats.Descendants<CellFormat>().ToList()[(int)c.StyleIndex.Value];
                                    // Built-in number format 14 is the spreadsheet short date. The
                                    // value is read as an OLE Automation day count and rendered
                                    // with the current culture.
                                    if (cellFormat.NumberFormatId == 14)
                                    {
                                        text = DateTime.FromOADate(double.Parse(c.InnerText)).ToString();
                                    }
                                    else
                                    {
                                        text = c.InnerText;
                                    }
                                }
                                catch (Exception ext)
                                {
                                    // A missing stylesheet, an out-of-range style or an unparsable
                                    // number is logged, and the cell keeps the raw text read
                                    // above.
                                    Logging.LoggingService.LogError("SPIOServiceError",ext.Message);
                                }
                            }
                            else
                            {
                                text = c.InnerText;
                            }
                        }
                        else
                        {
                            // Types not listed here, such as inline or formula strings, keep their
                            // raw inner text.
                            switch (c.DataType.Value)
                            {
                                case CellValues.SharedString:
                                    // For shared strings, look up the value in the shared strings table.
                                    var stringTable = workbookPart.GetPartsOfType<SharedStringTablePart>().FirstOrDefault();
                                    // If the shared string table is missing, something is wrong.
                                    // Just return the index that is in the cell.
                                    // Otherwise, look up the correct text in the table.
                                    if (stringTable != null)
                                    {
                                        // The cell text is a zero-based index into the table, so
                                        // "3" gives the fourth entry's text.
                                        text = stringTable.SharedStringTable.ElementAt(int.Parse(text)).InnerText;
                                    }
                                    break;
                                case CellValues.Boolean:
                                    // Only "0" maps to FALSE; any other stored value becomes TRUE.
                                    text = string.Equals(text, "0") ? "FALSE" : "TRUE";
                                    break;
                            }
                        }
                    }
                    // The letters of the reference give the column, so "B3" gives column 1 and
                    // "AA3" gives column 26.
                    int cellRef = c.CellReference.ToString().TakeWhile(char.IsLetter).Aggregate(0, (acc, ch) => acc * 26 + (char.ToUpperInvariant(ch) - 'A' + 1)) - 1;
                    // Pads skipped columns. With cells A1 and C1, C arrives when the row holds one
                    // value, so one empty string fills column B.
                    while (tempRows.Count < cellRef)
                    {
                        tempRows.Add("");
                    }
                    tempRows.Add(text);
                }
                // Rows are appended in the order the sheet lists them.
                MaxCol = processList(tempRows, totalRows, MaxCol);
            }
            dt = ConvertListListStringToDataTable(totalRows, MaxCol);
            myDoc.Close();

            return dt;
            }
        }
        /// <summary>
        /// Appends the row and returns the larger of its length and the width so far.
        /// </summary>
        public int processList(List<string> tempRows, List<List<string>> totalRows, int MaxCol)
        {
            if (tempRows.Count > MaxCol)
            {
                MaxCol = tempRows.Count;
            }
            totalRows.Add(tempRows);
            return MaxCol;
        }

        /// <summary>
        /// Creates maxCol columns with default names and pads each row in place to that width
        /// before adding it, so the caller's lists are changed. An empty row list gives a table
        /// with columns only.
        /// </summary>
        public DataTable ConvertListListStringToDataTable(List<List<string>> totalRows, int maxCol)
        {
            var tempDatatable = new DataTable();
            for (int dtI = 0; dtI < maxCol; dtI++)
            {
                tempDatatable.Columns.Add();
            }
            foreach (var TempRow in totalRows)
            {
                while (TempRow.Count < maxCol)
                {
                    TempRow.Add("");
                }
                tempDatatable.Rows.Add(TempRow.ToArray());
            }
            return tempDatatable;
        }
    }
}
