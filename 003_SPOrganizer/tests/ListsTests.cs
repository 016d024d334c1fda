// Tests of the list and metadata pages: create lists, import lists and metadata from Excel, bulk edit, list query, metadata search, merge lists; and their rules.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml.Serialization;
using DocumentFormat.OpenXml.Packaging;
using X = DocumentFormat.OpenXml.Spreadsheet;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.WebControls;
using SPOrganizer.CONTROLTEMPLATES.Pelvera.DORNEMEX;
using SPOrganizer.CONTROLTEMPLATES.sporganizer;
using SPOrganizer.Common.Model;
using SPOrganizer.Layouts.sporganizer;
using Xunit;

namespace SPOrganizer.Tests
{
    /// <summary>A template column holding one control of the kind its id names, as the pages' views declare them.</summary>
    sealed class Tpl : ITemplate
    {
        /// <summary>
        /// The control id this template creates in each cell; its prefix decides the control's
        /// kind, and the page's handlers find the control again by this id.
        /// </summary>
        readonly string id;
        public Tpl(string id) { this.id = id; }
        public void InstantiateIn(Control container)
        {
            // Prefixes are checked in this order: "chk" or "Check" gives a CheckBox, "drp" a
            // DropDownList, "Radio" a RadioButtonList with the items Yes and No, and any other id
            // a TextBox. For example, "CheckBox_SPGridView1" gives a CheckBox and "TextBox2" gives
            // a TextBox. The Yes and No items are there so that a "Yes" or "No" value can be
            // selected on the list later.
            container.Controls.Add(id.StartsWith("chk") || id.StartsWith("Check") ? new CheckBox { ID = id } : id.StartsWith("drp") ? new DropDownList { ID = id }
                : id.StartsWith("Radio") ? new RadioButtonList { ID = id, Items = { "Yes", "No" } } : (Control)new TextBox { ID = id });
        }
        /// <summary>
        /// Builds a grid with one template column per id, in the order given. With
        /// AutoGenerateColumns off, the grid has only these columns. The keys become DataKeyNames,
        /// so after DataBind each row's DataKeys entry holds those properties of its bound object.
        /// </summary>
        public static SPGridView Grid(string[] keys, params string[] ids)
        {
            var grid = new SPGridView { AutoGenerateColumns = false, DataKeyNames = keys };
            foreach (string id in ids) grid.Columns.Add(new TemplateField { ItemTemplate = new Tpl(id) });
            return grid;
        }
        /// <summary>
        /// Looks up the control by id in one row and casts it. A control of another kind throws on
        /// the cast; an id not found gives null.
        /// </summary>
        public static T In<T>(GridViewRow row, string id) where T : Control { return (T)row.FindControl(id); }
    }

    /// <summary>An uploaded sheet: the rows as an .xlsx, posted in the request under the upload control's name.</summary>
    static class Sheet
    {
        /// <summary>
        /// Each string array becomes one row, with one string cell per value. Rows are numbered
        /// from 1 and columns get the letter 'A' plus their index, so the first value of the second
        /// row goes to B... no: it goes to A2, and the third value of the first row goes to C1. The
        /// letters hold only for the first 26 columns.
        /// </summary>
        public static byte[] Xlsx(params string[][] rows)
        {
            var stream = new MemoryStream();
            // The package is written into the stream when it is disposed, so the bytes are read
            // only after this using block ends.
            using (var doc = SpreadsheetDocument.Create(stream, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook))
            {
                WorkbookPart book = doc.AddWorkbookPart();
                var part = book.AddNewPart<WorksheetPart>();
                part.Worksheet = new X.Worksheet(new X.SheetData(rows.Select((r, i) => new X.Row(r.Select((v, c) => new X.Cell
                    { CellReference = (char)('A' + c) + (i + 1).ToString(), DataType = X.CellValues.String, CellValue = new X.CellValue(v) })) { RowIndex = (uint)(i + 1) })));
                // The workbook has a single sheet named Sheet1, tied to the worksheet part through
                // the relationship id of that part.
                book.Workbook = new X.Workbook(new X.Sheets(new X.Sheet { Id = book.GetIdOfPart(part), SheetId = 1, Name = "Sheet1" }));
            }
            return stream.ToArray();
        }

        /// <summary>
        /// Gives the page a FileUpload with the id importsheet. It puts a posted file with these
        /// bytes into the request's file collection under that control's UniqueID, which is where a
        /// FileUpload looks up its posted file. The page is then marked as a postback.
        /// </summary>
        public static FileUpload Posted(Page page, byte[] content)
        {
            var upload = new FileUpload { ID = "importsheet" };
            // The control joins the page before its UniqueID is read, because the UniqueID depends
            // on the naming container the control sits in.
            page.Controls.Add(upload);
            var files = (HttpFileCollection)Activator.CreateInstance(typeof(HttpFileCollection), true);
            // HttpPostedFile and HttpFileCollection have no public constructors, so both are built
            // through their non-public ones, with the name, the content type and the bytes as the
            // file's stream.
            var file = (HttpPostedFile)Activator.CreateInstance(typeof(HttpPostedFile), BindingFlags.NonPublic | BindingFlags.Instance, null,
                new object[] { "sheet.xlsx", "application/octet-stream", new MemoryStream(content), 0L, (long)content.Length }, null);
            typeof(HttpFileCollection).GetMethod("AddFile", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(files, new object[] { upload.UniqueID, file });
            // The request's private file collection is replaced, so Request.Files returns the
            // collection built above.
            typeof(HttpRequest).GetField("files", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(page.Request, files);
            typeof(Page).GetField("isPostBack", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(page, true);  // a posted file comes with a postback
            return upload;
        }
    }

    // The pages with the controls their views declare, in the state the first load leaves them (the licence gate stops that load here).

    public sealed class CreateListsPage : CreateLists
    {
        /// <summary>Rows of name, template, description, quick launch (Yes/No), ticked ("x"); then Create.</summary>
        public void Create(params string[][] rows)
        {
            // Builds the grid the create handler reads, using the column ids the handler looks up:
            // tick box, name, template, description and quick launch.
            SPGridView1 = Tpl.Grid(null, "CheckBox_SPGridView1", "TextBox1", "drplisttemplate", "TextBox2", "RadioButtonList1");
            // The page's own row handler is attached before DataBind, so it runs for every row as
            // that row is bound.
            SPGridView1.RowDataBound += SPGridView1_OnRowDataBound;
            // Each string array becomes one grid row. Nothing is paged, so a row's RowIndex is
            // also its position in rows.
            SPGridView1.DataSource = rows;
            SPGridView1.DataBind();
            foreach (GridViewRow row in SPGridView1.Rows)
            {
                string[] r = rows[row.RowIndex];
                Tpl.In<TextBox>(row, "TextBox1").Text = r[0]; Tpl.In<DropDownList>(row, "drplisttemplate").SelectedValue = r[1]; Tpl.In<TextBox>(row, "TextBox2").Text = r[2];
                // A tick box is checked only when the fifth value is exactly "x". Any other value,
                // an empty one included, leaves the row unticked.
                Tpl.In<RadioButtonList>(row, "RadioButtonList1").SelectedValue = r[3]; Tpl.In<CheckBox>(row, "CheckBox_SPGridView1").Checked = r[4] == "x";
            }
            // Raises the Create button's click handler, as the postback of that button would, with
            // the page itself as the sender.
            btnCreateList_OnClick(this, EventArgs.Empty);
        }
    }

    public sealed class ImportListCreationPage : ImportListCreation
    {
        /// <summary>
        /// The posted upload is assigned to the page's importsheet field before the import handler
        /// runs, so the handler reads this sheet.
        /// </summary>
        public void Import(byte[] sheet) { importsheet = Sheet.Posted(this, sheet); btnImport_Click(this, EventArgs.Empty); }
    }

    public sealed class ImportMetadataPage : importmetadata
    {
        public void Import(byte[] sheet) { importsheet = Sheet.Posted(this, sheet); btnImport_Click(this, EventArgs.Empty); }
    }

    /// <summary>
    /// The constructor reads SPContext.Current.Web, so a web context must already be set up when
    /// this page is constructed.
    /// </summary>
    public sealed class BulkEditorPage : BulkMetadataEditor
    {
        public BulkEditorPage()
        {
            // The section fields get plain UserControl instances, so the handlers find objects in
            // them.
            fldsection = new UserControl(); btnSection = new UserControl(); btnUpdateSection = new UserControl();
            lstCheckBoxs = new InputFormCheckBoxList();
            // One tick box item is made per list of the current web. Its text is the list title
            // and its value is the list id as a string.
            foreach (SPList list in SPContext.Current.Web.Lists) lstCheckBoxs.Items.Add(new ListItem(list.Title, list.ID.ToString()));
            // The grid's keys are FieldName and ListName. Fields and Update match rows to fields
            // through the FieldName key.
            grdUpdateDetails = Tpl.Grid(new[] { "FieldName", "ListName" }, "chkSelect", "txtValue", "chkDefault");
        }
        /// <summary>
        /// Selects one list by its title, presses OK and returns the FieldName key of every row in
        /// the resulting grid. A title that matches no item throws, because FindByText then returns
        /// null.
        /// </summary>
        public List<string> Fields(string list)
        {
            lstCheckBoxs.Items.FindByText(list).Selected = true;
            btnOk_Click(btnOk, EventArgs.Empty);
            return grdUpdateDetails.DataKeys.Cast<DataKey>().Select(k => (string)k.Values["FieldName"]).ToList();
        }
        /// <summary>Each entry: field, value, and whether it also becomes the default.</summary>
        public void Update(params Tuple<string, string, bool>[] values)
        {
            // For each row, the first tuple whose field name equals the row's FieldName key is
            // applied. Rows without a matching tuple stay unticked, and for duplicate field names
            // only the first tuple counts.
            foreach (GridViewRow row in grdUpdateDetails.Rows)
            {
                var v = values.FirstOrDefault(x => x.Item1 == (string)grdUpdateDetails.DataKeys[row.RowIndex].Values["FieldName"]);
                if (v == null) continue;
                Tpl.In<CheckBox>(row, "chkSelect").Checked = true; Tpl.In<TextBox>(row, "txtValue").Text = v.Item2; Tpl.In<CheckBox>(row, "chkDefault").Checked = v.Item3;
            }
            // The update button is pressed only after every matching row has been ticked and
            // filled.
            btnUpdate_Click(btnUpdate, EventArgs.Empty);
        }
    }

    public sealed class ListQueryPage : ListQuery
    {
        /// <summary>
        /// drplist offers "None", "0" and "1", and baseType must be one of these. The test passes
        /// "1", which it expects to read back as SPBaseType.DocumentLibrary.
        /// </summary>
        public void Save(string baseType, bool applicationLists, bool allWebs)
        {
            drplist = new DropDownList { Items = { "None", "0", "1" } }; drplist.SelectedValue = baseType;
            // The two all-webs radio buttons are set to opposite values, so exactly one of them is
            // checked.
            rdbApplicationYes = new RadioButton { Checked = applicationLists }; rdbInclueAllWebYes = new RadioButton { Checked = allWebs }; rdbIncludeAllWebNo = new RadioButton { Checked = !allWebs };
            btnOK_Click(btnOK, EventArgs.Empty);
        }
    }

    public sealed class SearchRow : metadatasearchquery
    {
        public SearchRow(string field, string op, string value, bool and = true)
        {
            // Each dropdown holds a single item, so the given field and operator are what it
            // selects.
            drpFieldNames = new DropDownList { Items = { field } }; drpOperators = new DropDownList { Items = { op } };
            // With and set to false, this row joins the one before it with Or; the default joins
            // with And.
            txtValue = new TextBox { Text = value }; rdbAnd = new RadioButton { Checked = and }; IsShownAndOr = true;
        }
    }

    public sealed class MetadataSearchPage : MetadataSearch
    {
        /// <summary>
        /// Fills the search form with the words in allWords and up to five filter rows, runs the
        /// search and returns the results table the grid was bound to.
        /// </summary>
        public DataTable Search(string allWords, params SearchRow[] rows)
        {
            txtAllWords = new TextBox { Text = allWords }; txtAnyWords = new TextBox(); txtExact = new TextBox(); txtNoneWords = new TextBox();
            drpResultType = new DropDownList { Items = { "All Items" } };
            kwQuerySection = new UserControl(); frmsec1 = new UserControl(); btnSection = new UserControl(); btnExport = new SPLinkButton();
            grdSearchResults = new SPGridView(); pnl = new Panel();
            // The rows given are padded up to five with hidden rows for Title Eq and an empty
            // value. With two rows given, for example, three hidden rows follow. More than five
            // rows make Range get a negative count, which throws.
            var filters = rows.Concat(Enumerable.Range(0, 5 - rows.Length).Select(i => new SearchRow("Title", "Eq", "") { Visible = false })).ToList();
            filters.ForEach(pnl.Controls.Add);
            // Filter1 to Filter5 take the rows in order, so the rows given always come first.
            Filter1 = filters[0]; Filter2 = filters[1]; Filter3 = filters[2]; Filter4 = filters[3]; Filter5 = filters[4];
            Validate();  // as the postback of the search button does
            btnOk_Click(btnOk, EventArgs.Empty);
            // The grid's DataSource is read back and cast to the DataTable the handler bound.
            return (DataTable)grdSearchResults.DataSource;
        }
    }

    public sealed class MergeListsPage : MergeLists
    {
        public MergeListsPage()
        {
            // Every non-public instance field of MergeLists whose declared type is exactly one of
            // these kinds gets a new instance of that type. Fields of any other type keep their
            // value.
            var kinds = new[] { typeof(DropDownList), typeof(ListBox), typeof(RadioButtonList), typeof(RadioButton), typeof(CheckBox), typeof(EncodedLiteral), typeof(UserControl), typeof(Panel) };
            foreach (FieldInfo f in typeof(MergeLists).GetFields(BindingFlags.NonPublic | BindingFlags.Instance).Where(f => kinds.Contains(f.FieldType)))
                f.SetValue(this, Activator.CreateInstance(f.FieldType));
            // Several source lists can be selected at once, as Merge does.
            lstSrcList.SelectionMode = ListSelectionMode.Multiple;
            // The three items let the versioning index 0, 1 or 2 given to Merge select an item.
            RadioButtonList1.Items.AddRange(new[] { new ListItem("0"), new ListItem("1"), new ListItem("2") });
            // The grid's keys are the source site, list and column. Merge matches each mapping to
            // a row through the ListSrcColumn key.
            grdUpdateDetails = Tpl.Grid(new[] { "SrcSiteName", "SrcListName", "ListSrcColumn" }, "chkselect", "drpDestColumn");
            // The page's row handler is attached before the grid is bound.
            grdUpdateDetails.RowDataBound += grdUpdateDetails_OnRowDataBound;
        }

        /// <summary>Destination list in the destination web; sources (list titles) from the source web; each mapping "source column=destination column".</summary>
        public void Merge(string destWeb, string destList, string srcWeb, string[] sources, string[] mapping, int versioning, string key, params QueryBuildControl[] filters)
        {
            // The first site collection of the first web application is offered as both the
            // destination and the source.
            SPSite site = SPWebService.ContentService.WebApplications[0].Sites[0];
            drpwebapp.Items.Add(site.WebApplication.Name); drpsrcwebapp.Items.Add(site.WebApplication.Name);
            drpDestSite.Items.Add(site.Url); drpsrcsite.Items.Add(site.Url);
            // Each web's item shows its full URL as text and holds its server-relative URL as
            // value.
            foreach (SPWeb web in site.AllWebs) { drpDestinationWeb.Items.Add(new ListItem(web.Url, web.ServerRelativeUrl)); drpSrcWeb.Items.Add(new ListItem(web.Url, web.ServerRelativeUrl)); }
            // Picks the first web whose URL ends with destWeb. An empty destWeb matches the first
            // web listed, and a destWeb that matches none makes First throw.
            drpDestinationWeb.SelectedIndex = drpDestinationWeb.Items.IndexOf(drpDestinationWeb.Items.Cast<ListItem>().First(i => i.Text.EndsWith(destWeb)));
            // The handlers run in the order the page's dropdown postbacks raise them. The
            // destination list is chosen only after the destination web's handler has filled the
            // list dropdown.
            drpDestinationWeb_OnSelectedIndexChanged(drpDestinationWeb, EventArgs.Empty);
            // A title not found gives an index of -1, which leaves no destination list selected.
            drpDestList.SelectedIndex = drpDestList.Items.IndexOf(drpDestList.Items.FindByText(destList));
            drpDestList_OnSelectedIndexChanged(drpDestList, EventArgs.Empty);
            drpSrcWeb.SelectedIndex = drpSrcWeb.Items.IndexOf(drpSrcWeb.Items.Cast<ListItem>().First(i => i.Text.EndsWith(srcWeb)));
            drpSrcWeb_OnSelectedIndexChanged(drpSrcWeb, EventArgs.Empty);
            // A source list is selected exactly when its title is among sources.
            foreach (ListItem item in lstSrcList.Items) item.Selected = sources.Contains(item.Text);
            // Add fills the mapping grid with the columns of the selected sources, and the loop
            // below reads that grid.
            btnAdd_Click(btnAdd, EventArgs.Empty);
            foreach (GridViewRow row in grdUpdateDetails.Rows)
            {
                // A mapping such as "Cost=Amount" matches the row whose ListSrcColumn is "Cost".
                // That row is ticked and its destination dropdown gets "Amount". Rows that no
                // mapping names stay unticked.
                string map = mapping.FirstOrDefault(m => m.Split('=')[0] == (string)grdUpdateDetails.DataKeys[row.RowIndex].Values["ListSrcColumn"]);
                Tpl.In<CheckBox>(row, "chkselect").Checked = map != null;
                if (map != null) Tpl.In<DropDownList>(row, "drpDestColumn").SelectedValue = map.Split('=')[1];
            }
            RadioButtonList1.SelectedIndex = versioning;
            drpReferenceColumn.SelectedValue = key;
            // The filter query is ticked only when filters are given, and each filter row is
            // placed in pnl before Merge is pressed.
            chkFilterQuery.Checked = filters.Length > 0;
            filters.ToList().ForEach(pnl.Controls.Add);
            btnMerge_Click(btnMerge, EventArgs.Empty);
        }
    }

    public sealed class FilterRow : QueryBuildControl
    {
        public FilterRow(string field, string op, string value)
        {
            drpFieldNames = new DropDownList { Items = { field } }; drpOperators = new DropDownList { Items = { op } };
            // The custom-field tick box starts unticked, and each row joins the one before it with
            // And.
            txtValue = new TextBox { Text = value }; chkCustomField = new CheckBox(); rdbAnd = new RadioButton { Checked = true }; IsShownAndOr = true;
        }
    }

    /// <summary>
    /// The Farm fixture is shared by every test in this class, so lists made by one test stay
    /// present in the others.
    /// </summary>
    public class ListsTests : IClassFixture<Farm>
    {
        const string Layouts = "/_layouts/15/sporganizer/";
        /// <summary>
        /// Root and Team look up the web anew on each access, so every use sees the current lists.
        /// </summary>
        static SPWeb Root { get { return SPWebService.ContentService.WebApplications[0].Sites[0].RootWeb; } }
        static SPWeb Team { get { return Root.Webs["team"]; } }

        /// <summary>
        /// Makes a generic list titled as given, with versioning on and a Number column Amount that
        /// is also shown in the default view. Each item is a pair of title and amount text, where
        /// the amount is parsed as a double, for example {"rent", "100"}.
        /// </summary>
        static SPList NewList(SPWeb web, string title, params string[][] items)
        {
            SPList list = web.Lists[web.Lists.Add(title, "", SPListTemplateType.GenericList)];
            // Versioning is on so that the merge test can find an item's older version when a
            // newer one replaces it.
            list.EnableVersioning = true;
            list.Fields.Add("Amount", SPFieldType.Number, false);
            list.DefaultView.ViewFields.Add("Amount");
            list.DefaultView.Update();
            foreach (var i in items) { SPListItem item = list.AddItem(); item["Title"] = i[0]; item["Amount"] = double.Parse(i[1]); item.Update(); }
            return list;
        }

        [Fact]
        public void CreateListsMakesTheTickedNamedRowsFromBuiltInAndCustomTemplates()
        {
            // Saves Projects as a template titled "Project Tracker", without its content. The
            // second row then names that title as its template.
            Root.Lists["Projects"].SaveAsTemplate("tracker.stp", "Project Tracker", "", false);
            Farm.Open<CreateListsPage>(Layouts + "CreateLists.aspx").Create(
                new[] { "Minutes", "Document Library", "Meeting minutes", "Yes", "x" },
                new[] { "Tracker", "Project Tracker", "", "No", "x" },
                new[] { "", "Custom List", "nameless", "Yes", "x" },
                new[] { "Unticked", "Custom List", "", "Yes", "" });
            // "Yes" in the fourth value puts a list on the quick launch and "No" leaves it off.
            Assert.True(Root.Lists["Minutes"].BaseType == SPBaseType.DocumentLibrary && Root.Lists["Minutes"].OnQuickLaunch && !Root.Lists["Tracker"].OnQuickLaunch);
            Assert.True(Root.Lists["Tracker"].Fields.ContainsField("Budget"));  // the custom template's columns
            Assert.Null(Root.Lists.TryGetList("Unticked"));
            Assert.EndsWith("/sporganizer/listofreports.aspx", HttpContext.Current.Response.RedirectLocation);
        }

        [Fact]
        public void ImportListCreationCreatesTheSheetsListsAndRemovesTheUpload()
        {
            // The first sheet row is the header row. Each row after it names the web, the list
            // title, the template, the description and the quick-launch choice.
            Farm.Open<ImportListCreationPage>(Layouts + "ImportListCreation.aspx").Import(Sheet.Xlsx(
                new[] { "Site URL", "List Name", "Template", "Description", "Quick Launch" },
                new[] { Root.Url, "Contracts", "Custom List", "Contract register", "Yes" },
                new[] { Root.Url, "Specs", "Document Library", "Specifications", "No" }));
            Assert.True(Root.Lists["Contracts"].Description == "Contract register" && Root.Lists["Contracts"].OnQuickLaunch);
            Assert.True(Root.Lists["Specs"].BaseType == SPBaseType.DocumentLibrary && !Root.Lists["Specs"].OnQuickLaunch);
            // After the import, no list with this title may remain in the root web.
            Assert.Null(Root.Lists.TryGetList("DORNEMEXLibrary"));
        }

        [Fact]
        public void ImportMetadataWritesTheValuesAndReportsABadOneWithoutWritingIt()
        {
            SPList projects = Root.Lists["Projects"];
            SPListItem first = projects.Items.Cast<SPListItem>().First(), second = projects.Items.Cast<SPListItem>().Skip(1).First();
            SPListItem third = projects.Items.Cast<SPListItem>().Skip(2).First();
            // The second and third items' budgets are kept so the test can show those items are
            // left unchanged.
            object budget = second["Budget"], thirdBudget = third["Budget"];
            var range = (SPFieldNumber)projects.Fields["Budget"];
            // With the maximum at 1,000,000, the 999 of the first row is in range and the
            // 5,000,000 of the third row is not.
            range.MaximumValue = 1000000; range.Update();
            Farm.Open<ImportMetadataPage>(Layouts + "ImportMetadata.aspx").Import(Sheet.Xlsx(
                new[] { "URL", "Status", "Budget", "Start Date", "Notes" },
                new[] { "/" + first.Url, "Closed", "999", "2024-05-01", "Imported" },
                new[] { "/" + second.Url, "", "lots", "", "" },
                new[] { "/" + third.Url, "", "5000000", "", "" }));
            first = projects.GetItemById(first.ID);
            // The values are compared after conversion, the budget as a double and the start date
            // by its Date part only, so the time of day and the stored type do not matter.
            Assert.Equal(new object[] { "Closed", 999.0, new DateTime(2024, 5, 1), "Imported" },
                new object[] { first["Status"], Convert.ToDouble(first["Budget"]), Convert.ToDateTime(first["StartDate"]).Date, first["Notes"] });
            Assert.Equal(budget, projects.GetItemById(second.ID)["Budget"]);  // "lots" is no number: reported, not written
            Assert.Equal(thirdBudget, projects.GetItemById(third.ID)["Budget"]);  // out of the column's range: left as it was
            // The page must record the bad value as an Error entry whose remarks mention the
            // format.
            Assert.Contains(Farm.Proxy.GetActivityLogEntries("All Actions", null), a => a.Status == "Error" && a.Remarks.Contains("format"));
            Assert.Null(Root.Lists.TryGetList("DORNEMEXLibrary"));
            // The import ends by redirecting to the activity log page.
            Assert.EndsWith("/ActivityLog.aspx", HttpContext.Current.Response.RedirectLocation);
        }

        [Fact]
        public void ImportConvertsUserLookupAndDateValuesAndLeavesUnmatchedOnesOut()
        {
            SPList tasks = Team.Lists["Tasks"];
            SPListItem task = tasks.Items.Cast<SPListItem>().First();
            // The page hands the caller's login (a claims login) to the service, which names the users with its issuer.
            // dave is in the directory but no user of the site yet: he is added to it.
            // "Reviewer" is no column of Tasks: its cell is left out, not written into the column before it.
            Farm.Open<ImportMetadataPage>("/team" + Layouts + "ImportMetadata.aspx").Import(Sheet.Xlsx(new[] { "URL", "Assigned To", "Reviewer", "Department", "Due Date" },
                new[] { "/team/" + task.Url, "STANDIN\\dave", "STANDIN\\bob", "Sales", "2025-03-04" }, new[] { "/team/Lists/Tasks", "", "", "Nowhere", "" }));
            task = tasks.GetItemById(task.ID);
            // The stored login has the Windows claims prefix "i:0#.w|" in front of the domain
            // login that the sheet gave.
            Assert.Equal("i:0#.w|STANDIN\\dave", new SPFieldUserValueCollection(Team, Convert.ToString(task["AssignedTo"]))[0].User.LoginName);
            Assert.Equal(new DateTime(2025, 3, 4), Convert.ToDateTime(task["DueDate"]).Date);
            // "Nowhere" matches no department: every item's lookup is emptied, none points elsewhere.
            Assert.All(tasks.Items.Cast<SPListItem>(), i => Assert.Empty(new SPFieldLookupValueCollection(Convert.ToString(i["Department"]))));
        }

        [Fact]
        public void BulkMetadataEditorWritesTheValuesOnEveryItemAndTheTickedDefault()
        {
            // The list gets two items with values, and the next line adds a third item without
            // values, so the bulk edit must also fill an empty item.
            SPList list = NewList(Team, "Orders", new[] { "a", "1" }, new[] { "b", "2" });
            list.AddItem().Update();  // an item without values
            var page = Farm.Open<BulkEditorPage>("/team" + Layouts + "BulkMetadataEditor.aspx");
            Assert.Contains("Amount", page.Fields("Orders"));
            // Sets Amount to 42 and ticks it as the column's default as well.
            page.Update(Tuple.Create("Amount", "42", true));
            Assert.All(list.Items.Cast<SPListItem>(), i => Assert.Equal(42.0, Convert.ToDouble(i["Amount"])));
            // The default is kept as the text "42" on the field, not as a number.
            Assert.Equal("42", list.Fields["Amount"].DefaultValue);
            Assert.Contains(Farm.Proxy.GetActivityLogEntries("All Actions", null), a => a.ActionName == "UpdateMetadata");
        }

        [Fact]
        public void ListQueryKeepsTheOptionsInTheWebsPropertyBag()
        {
            // Chooses base type "1" with application lists included and with the root web only,
            // since all webs is false.
            Farm.Open<ListQueryPage>(Layouts + "ListQuery.aspx").Save("1", true, false);
            string location = HttpContext.Current.Response.RedirectLocation;
            // The key is everything after "TaskId=", whose seven characters are skipped by the +7.
            // This assumes the id is the last part of the redirect URL.
            string key = location.Substring(location.IndexOf("TaskId=") + 7);
            // The options are stored in the root web's property bag under that key, as the XML of
            // a serialized ListQueryInfo.
            var info = (ListQueryInfo)new XmlSerializer(typeof(ListQueryInfo)).Deserialize(new StringReader(new SPWebProperties(Root).GetValue(key)));
            Assert.Equal(SPBaseType.DocumentLibrary, info.ListBaseType);
            // Passing false for all webs shows up as IsRootLevel being true.
            Assert.True(info.IsIncludeApplicationList && info.IsRootLevel && info.HasListFilterBasedOnBaseType);
        }

        [Fact]
        public void MetadataSearchFindsByWordsAndFieldFilters()
        {
            // Titles are sorted so the assertions do not depend on the order of the results.
            Func<DataTable, string[]> titles = t => t.Rows.Cast<DataRow>().Select(r => Convert.ToString(r["Title"])).OrderBy(s => s).ToArray();
            // Each search opens a new page, so nothing set by an earlier search carries over.
            var page = Farm.Open<MetadataSearchPage>(Layouts + "MetadataSearch.aspx");
            Assert.Contains("Review budget", titles(page.Search("budget")));
            page = Farm.Open<MetadataSearchPage>(Layouts + "MetadataSearch.aspx");
            Assert.Equal(new[] { "Website relaunch" }, titles(page.Search("", new SearchRow("Title", "BeginsWith", "Website"))));
            page = Farm.Open<MetadataSearchPage>(Layouts + "MetadataSearch.aspx");
            // The second row's false joins it with Or, so both Finance and Sales are found.
            Assert.Equal(new[] { "Finance", "Sales" }, titles(page.Search("", new SearchRow("Title", "Eq", "Finance"), new SearchRow("Title", "Eq", "Sales", false))));
            page = Farm.Open<MetadataSearchPage>(Layouts + "MetadataSearch.aspx");
            // Joined with And, the two filters need a Title equal to both values, which no item
            // has.
            Assert.Empty(titles(page.Search("", new SearchRow("Title", "Eq", "Finance"), new SearchRow("Title", "Eq", "Sales", true))));
            // A filter left without a value drops out; the ones around it still apply.
            page = Farm.Open<MetadataSearchPage>(Layouts + "MetadataSearch.aspx");
            Assert.Equal(new[] { "Finance", "Sales" }, titles(page.Search("", new SearchRow("Title", "Eq", "Finance"), new SearchRow("Title", "Eq", "", false), new SearchRow("Title", "Eq", "Sales", false))));
            page = Farm.Open<MetadataSearchPage>(Layouts + "MetadataSearch.aspx");
            Assert.Equal(new[] { "Website relaunch" }, titles(page.Search("", new SearchRow("Title", "Contains", "relaunch"))));
            page = Farm.Open<MetadataSearchPage>(Layouts + "MetadataSearch.aspx");
            // Titles that begin with "S" are kept unless they contain "study".
            string[] notContaining = titles(page.Search("", new SearchRow("Title", "BeginsWith", "S"), new SearchRow("Title", "NotContains", "study")));
            Assert.True(notContaining.Contains("Sales") && !notContaining.Contains("Sensor study"));
        }

        [Theory]
        [InlineData(0)]
        [InlineData(1)]
        [InlineData(2)]
        public void MergeListsBringsTheMappedColumnsOfTheSourcesIntoTheDestination(int versioning)
        {
            // The suffix keeps the lists of the three cases apart, because the shared fixture
            // keeps lists between cases.
            string suffix = versioning.ToString();
            SPList dest = NewList(Root, "Ledger" + suffix, new[] { "rent", "100" });
            // Rent is in both the destination and the source with different amounts. The source's
            // tax of 5 falls below the filter used below.
            SPList costs = NewList(Team, "Costs" + suffix, new[] { "rent", "150" }, new[] { "power", "30" }, new[] { "tax", "5" });
            costs.Fields.Add("Cost", SPFieldType.Number, false); costs.DefaultView.ViewFields.Add("Cost"); costs.DefaultView.Update();
            // The source's Cost column copies each item's Amount. Mapping Cost to Amount then
            // brings those same numbers into the destination.
            foreach (SPListItem i in costs.Items) { i["Cost"] = i["Amount"]; i.Update(); }
            // Uses the root web as the destination and "/team" as the source, with Title as the
            // key column. The filter Amount Geq 30 keeps rent and power and drops tax.
            Farm.Open<MergeListsPage>(Layouts + "MergeLists.aspx").Merge("", "Ledger" + suffix, "/team", new[] { "Costs" + suffix },
                new[] { "Title=Title", "Cost=Amount" }, versioning, "Title", new FilterRow("Amount", "Geq", "30"));
            Assert.False(dest.Fields.ContainsField("Cost"));  // mapped to Amount, not made anew
            // Each destination item reads as "title=amount", for example "power=30", and the list
            // is sorted.
            var rows = dest.Items.Cast<SPListItem>().Select(i => i["Title"] + "=" + i["Amount"]).OrderBy(s => s).ToList();
            Assert.Contains("power=30", rows);
            Assert.DoesNotContain(rows, r => r.StartsWith("tax"));  // filtered out
            // A match on the key column: 0 recycles the old item, 1 adds the source as its newer version, 2 keeps both.
            Assert.Equal(versioning == 0, Root.Site.RecycleBin.Cast<SPRecycleBinItem>().Any(r => r.Title == "rent" && r.DirName.Contains("Ledger" + suffix)));
            // Case 2 keeps the old rent of 100 beside the new 150. Cases 0 and 1 leave a single
            // rent item with 150.
            Assert.Equal(versioning == 2 ? new[] { "rent=100", "rent=150" } : new[] { "rent=150" }, rows.Where(r => r.StartsWith("rent")));
            if (versioning == 1)
                Assert.Contains(dest.Items.Cast<SPListItem>().Single(i => (string)i["Title"] == "rent").Versions.Cast<SPListItemVersion>(), v => Convert.ToDouble(v["Amount"]) == 100);
        }

        [Fact]
        public void MergeListsBringsListsThatLookEachOtherUpOnce()
        {
            SPList parts = NewList(Team, "Parts", new[] { "bolt", "1" }), vendors = NewList(Team, "Vendors", new[] { "Acme", "2" });
            // Parts and Vendors look each other up, which makes a cycle between the two lists.
            parts.Fields.AddLookup("Vendor", vendors.ID, false); vendors.Fields.AddLookup("Main Part", parts.ID, false);
            // Empty lists with the same titles are the destinations in the root web.
            NewList(Root, "Parts"); NewList(Root, "Vendors");
            Farm.Open<MergeListsPage>(Layouts + "MergeLists.aspx").Merge("", "Parts", "/team", new[] { "Parts" }, new[] { "Title=Title" }, 2, "Title");
            // Only Parts is merged, yet each root list ends with exactly one item. Vendors is
            // brought along through the lookup, and the cycle brings no item twice.
            Assert.Equal(new[] { "bolt" }, Root.Lists["Parts"].Items.Cast<SPListItem>().Select(i => i.Title));
            Assert.Equal(new[] { "Acme" }, Root.Lists["Vendors"].Items.Cast<SPListItem>().Select(i => i.Title));
            Assert.True(Root.Lists["Parts"].Fields.ContainsField("Vendor"));
        }

        [Fact]
        public void FilterRowsBecomeTheCamlWhereOfEachSourceList()
        {
            var page = Farm.Open<MergeListsPage>(Layouts + "MergeLists.aspx");
            // Three filter rows are added: a number compare, a text compare and a date compare.
            // The first row leads the query.
            page.Controls.Add(new FilterRow("Amount", "Gt", "5")); page.Controls.Add(new FilterRow("Title", "Eq", "y")); page.Controls.Add(new FilterRow("Due", "Eq", "2024-05-01"));
            // Each filter row is turned into a QueryBuilder carrying its field, value, operator
            // and the And or Or that joins it.
            var rows = page.Controls.OfType<QueryBuildControl>().Select(f => new QueryBuilder { FieldInternalName = f.FieldName, FieldValue = f.FieldValue,
                OperatorName = f.OperatorValue, IsShownAndOr = f.IsShownAndOr, IsSelectedAndOr = f.IsAndChecked ? CAMLOperator.And : CAMLOperator.Or });
            SPList rates = NewList(Team, "Rates");
            // Due is created as a DateTime column, so its value is written as a date.
            rates.Fields.Add("Due", SPFieldType.DateTime, false);
            // Double quotes are swapped for single ones, so the expected text does not depend on
            // the quote character.
            string caml = new ListItemQueryGenerator(rates, rows.ToList()).GetCAMLQuery().Replace("\"", "'");
            // The rows are joined with And, and the first row's Gt on Amount opens the Where
            // clause.
            Assert.StartsWith("<Where><And><Gt><FieldRef Name='Amount'", caml);
            Assert.Contains("<Eq><FieldRef Name='Title'", caml);
            // The date from the filter row is written in the ISO form with a T, the time and a
            // trailing Z.
            Assert.Contains("<Value Type='DateTime'>2024-05-01T00:00:00Z</Value>", caml);  // a date as CAML compares it
        }
    }
}
