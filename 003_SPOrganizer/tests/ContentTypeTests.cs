// Tests of the content type and column pages: creator, search, add columns, site column, new column in lists, viewer; and their rules.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Web;
using System.Web.Hosting;
using System.Web.UI;
using System.Web.UI.WebControls;
using DocumentFormat.OpenXml.Packaging;
using Sheets = DocumentFormat.OpenXml.Spreadsheet;
using DORNEMEX.Service;
using DORNEMEX.Service.Entities;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.StandIn;
using Microsoft.SharePoint.WebControls;
using SharePoint.Host;
using SPOrganizer.Layouts.sporganizer;
using Xunit;

namespace SPOrganizer.Tests
{
    /// <summary>A request whose response is kept: what a browser downloads.</summary>
    public sealed class Download : SimpleWorkerRequest
    {
        /// <summary>
        /// Collects every byte the response sends, from memory or from a file, so that Sheet can
        /// reopen it as a workbook after an export handler has run.
        /// </summary>
        public readonly MemoryStream Body = new MemoryStream();
        /// <summary>
        /// Response headers by name, where a header sent twice keeps its last value. Headers sent
        /// by index are stored under their standard names, so tests read Content-Disposition from
        /// here.
        /// </summary>
        public readonly Dictionary<string, string> Headers = new Dictionary<string, string>();
        readonly string path;
        /// <summary>
        /// The page, query and writer given to the base are not used for output: the overrides
        /// below report the path and send the response into Body instead of the writer.
        /// </summary>
        public Download(string path) : base("", "", new StringWriter()) { this.path = path; }
        /// <summary>
        /// The same path serves as URI, file path and raw URL, with no path info and no query, so
        /// the page sees a plain GET of that layouts address.
        /// </summary>
        public override string GetUriPath() { return path; }
        public override string GetFilePath() { return path; }
        public override string GetRawUrl() { return path; }
        public override string GetPathInfo() { return ""; }
        public override string GetQueryString() { return ""; }
        /// <summary>
        /// Host and port are the same ones Farm.Open puts in its request URLs, so addresses the
        /// page builds from this request point at the content web application.
        /// </summary>
        public override string GetServerName() { return "127.0.0.1"; }
        public override int GetLocalPort() { return Settings.WebPort; }
        public override void SendUnknownResponseHeader(string name, string value) { Headers[name] = value; }
        /// <summary>
        /// Known headers arrive as an index and are turned back into their names, so both kinds of
        /// header land in one dictionary.
        /// </summary>
        public override void SendKnownResponseHeader(int index, string value) { Headers[GetKnownResponseHeaderName(index)] = value; }
        public override void SendResponseFromMemory(byte[] data, int length) { Body.Write(data, 0, length); }
        /// <summary>
        /// The file is read whole, and only the slice given by offset and length is appended to
        /// Body.
        /// </summary>
        public override void SendResponseFromFile(string filename, long offset, long length) { Body.Write(File.ReadAllBytes(filename), (int)offset, (int)length); }
    }

    // The pages with every control their views declare made in code (grid rows from templates), driven as a postback drives them.
    static class Pages
    {
        /// <summary>
        /// Layouts folder of the pages. Open puts a web path in front of it, so "/bare" + Layouts +
        /// page opens the page on that subweb.
        /// </summary>
        public const string Layouts = "/_layouts/15/sporganizer/";

        /// <summary>The page of a request (a kept download, or Farm's), with each control field its view fills made empty.</summary>
        public static T Open<T>(string page, Download download = null, string web = "") where T : Page, new()
        {
            // With a download, the download's own context becomes current before the page is made,
            // so the response reaches Download. Otherwise Farm.Open makes the context and the page
            // together.
            if (download != null) HttpContext.Current = new HttpContext(download);
            T p = download == null ? Farm.Open<T>(web + Layouts + page) : new T();
            // SetContext is not public on Page. Invoking it binds the page to the current context,
            // so Request, Response and Server work without a real request pipeline.
            typeof(Page).GetMethod("SetContext", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(p, new object[] { HttpContext.Current });
            // GetFields with DeclaredOnly sees only each level's own fields, so the loop walks
            // from T up to, but not including, Page. A control field that is still null and not
            // abstract gets a fresh instance from its parameterless constructor. Fields a
            // constructor already set, such as the test subclasses' grids, are left as they are.
            for (Type t = typeof(T); t != typeof(Page); t = t.BaseType)
                foreach (FieldInfo f in t.GetFields(BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.DeclaredOnly))
                    if (typeof(Control).IsAssignableFrom(f.FieldType) && f.GetValue(p) == null && !f.FieldType.IsAbstract) f.SetValue(p, Activator.CreateInstance(f.FieldType));
            return p;
        }

        /// <summary>
        /// Calls an event handler by name, public or not, the way a postback would: the page is the
        /// sender and the arguments are empty. If no method has that name, GetMethod gives null and
        /// the Invoke call throws.
        /// </summary>
        public static void Raise(Page page, string handler)
        {
            page.GetType().GetMethod(handler, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance).Invoke(page, new object[] { page, EventArgs.Empty });
        }

        /// <summary>A grid with one template column per cell, each making the given controls, and its keys.</summary>
        public static SPGridView Grid(string keys, params Func<Control>[][] cells)
        {
            // Null keys give an empty DataKeyNames. Columns are not generated from the data, so
            // each row holds exactly the template cells given.
            var grid = new SPGridView { AutoGenerateColumns = false, DataKeyNames = keys == null ? new string[0] : new[] { keys } };
            // Each params entry becomes one column. Cell.InstantiateIn makes that entry's controls
            // fresh for every row, in order.
            foreach (var cell in cells) grid.Columns.Add(new TemplateField { ItemTemplate = new Cell { Make = cell } });
            return grid;
        }

        /// <summary>
        /// Looks up a control by ID inside one row. A missing ID gives null, and a control of
        /// another type makes the cast throw.
        /// </summary>
        public static T Find<T>(GridView grid, int row, string id) where T : Control { return (T)grid.Rows[row].FindControl(id); }

        /// <summary>
        /// Each call makes a new set of controls, so every row has its own instances with the same
        /// IDs, and Find tells them apart through the row.
        /// </summary>
        sealed class Cell : ITemplate
        {
            public Func<Control>[] Make;
            public void InstantiateIn(Control container) { foreach (var m in Make) container.Controls.Add(m()); }
        }
    }

    /// <summary>
    /// Creator page with its grid of seven template columns built as the view declares them. Row
    /// fills one row as a user would.
    /// </summary>
    public sealed class CreatorPage : ContentTypeCreator
    {
        public SPGridView Grid { get { return SPGridView1; } }
        public CreatorPage()
        {
            // The last column holds both the existing-group list and a new-group box. The radio
            // list starts on "Existing group", and the new-group box starts hidden.
            SPGridView1 = Pages.Grid(null, new Func<Control>[] { () => new CheckBox { ID = "chkCtypeName" } }, new Func<Control>[] { () => new TextBox { ID = "txtNewContentType" } },
                new Func<Control>[] { () => new TextBox { ID = "txtNewContentTypeDesc" } }, new Func<Control>[] { () => new DropDownList { ID = "drpParentGroup" } },
                new Func<Control>[] { () => new DropDownList { ID = "drpParentCtype" } },
                new Func<Control>[] { () => new RadioButtonList { ID = "RadioButtonList1", Items = { new ListItem("Existing group") { Selected = true }, new ListItem("New group") } } },
                new Func<Control>[] { () => new DropDownList { ID = "drpCtypeGroup" }, () => new TextBox { ID = "txtNewGroupName", Visible = false } });
            // The page's own handler runs for each bound row, as the view's event wiring would
            // make it run.
            SPGridView1.RowDataBound += SPGridView1_OnRowDataBound;
        }

        /// <summary>Ticks the row and types its inputs; a group name picks "New group".</summary>
        public void Row(int row, string name, string description, string parent, string newGroup)
        {
            // Row indexes refer to the bound grid, so Page_Load and any add-row clicks must come
            // first.
            Pages.Find<CheckBox>(Grid, row, "chkCtypeName").Checked = true;
            Pages.Find<TextBox>(Grid, row, "txtNewContentType").Text = name;
            Pages.Find<TextBox>(Grid, row, "txtNewContentTypeDesc").Text = description;
            Pages.Find<DropDownList>(Grid, row, "drpParentCtype").SelectedValue = parent;
            // With no new group, the row keeps the existing-group choice.
            if (newGroup == null) return;
            // Setting the index by itself raises nothing outside a postback. So the page's change
            // handler is called by hand, with this row's list as sender.
            Pages.Find<RadioButtonList>(Grid, row, "RadioButtonList1").SelectedIndex = 1;
            RadioButtonList1_OnSelectedIndexChanged(Pages.Find<RadioButtonList>(Grid, row, "RadioButtonList1"), EventArgs.Empty);
            Pages.Find<TextBox>(Grid, row, "txtNewGroupName").Text = newGroup;
        }
    }

    public sealed class SearchPage : ContentTypeSearch
    {
        public SPGridView Grid { get { return grdCtype; } }
        public DropDownList Choice { get { return drpCtype; } }
        /// <summary>
        /// A page size of three is what the search test counts on: three rows on each page, with
        /// page index 1 holding the fourth to sixth fields.
        /// </summary>
        public SearchPage() { grdCtype = new SPGridView { AllowPaging = true, PageSize = 3 }; }
        /// <summary>
        /// Changing pages goes through the page's own handler, as a pager click would.
        /// </summary>
        public void ShowPage(int index) { grdCtype_PageIndexChanging(grdCtype, new GridViewPageEventArgs(index)); }
    }

    public sealed class ViewerPage : Viewer
    {
        public SPGridView Types { get { return SPGridView1; } }
        public SPGridView Fields { get { return SPGridView2; } }
        public ViewerPage()
        {
            // Both grids are keyed by Name, which Tick and the tests read back through DataKeys.
            // The type grid's single column carries each row's check box and two lists, for the
            // page's RowDataBound handler.
            SPGridView1 = Pages.Grid("Name", new Func<Control>[] { () => new CheckBox { ID = "chkRow" }, () => new DropDownList { ID = "dlctype" }, () => new DropDownList { ID = "dllist" } });
            SPGridView1.RowDataBound += SPGridView1_OnRowDataBound;
            SPGridView2 = Pages.Grid("Name", new Func<Control>[] { () => new CheckBox { ID = "chkRow" } });
        }

        public void Select(string node)
        {
            // Searches the root nodes and their direct children only, so deeper nodes are never
            // matched. First throws if no node has that text. After selecting the node, the
            // selection handler runs with TreeView2 as sender.
            TreeView2.Nodes.Cast<TreeNode>().SelectMany(n => new[] { n }.Concat(n.ChildNodes.Cast<TreeNode>())).First(n => n.Text == node).Select();
            TreeView1_SelectedNodeChanged(TreeView2, EventArgs.Empty);
        }

        public void Tick(GridView grid, params string[] names)
        {
            // Every row's box is set: ticked when its Name key is among the names, cleared
            // otherwise. A later Tick therefore replaces an earlier one rather than adding to it.
            foreach (GridViewRow row in grid.Rows) ((CheckBox)row.FindControl("chkRow")).Checked = names.Contains((string)grid.DataKeys[row.RowIndex].Value);
        }
    }

    /// <summary>Farm's farm on ports of its own (so these tests run beside the other page tests), in a domain that counts as hosted,
    /// as the pages' is: the licence check's message boxes then raise instead of waiting for a user.</summary>
    public sealed class ContentTypeFarm : IDisposable
    {
        /// <summary>
        /// One temporary folder per process holds the farm's SQL data, hive and trace log, and
        /// Dispose deletes it.
        /// </summary>
        static readonly string Data = Path.Combine(Path.GetTempPath(), "spo-ctypes-farm-" + System.Diagnostics.Process.GetCurrentProcess().Id);
        /// <summary>
        /// Private static field behind the hosting flag. Setting it makes the test domain count as
        /// hosted.
        /// </summary>
        static readonly FieldInfo Hosted = typeof(HostingEnvironment).GetField("is_hosted", BindingFlags.NonPublic | BindingFlags.Static);

        public ContentTypeFarm()
        {
            // The farm reads its ports, its SQL address and its folders from these variables, so
            // they must be set before FarmBoot.Start runs. The SQL address names the same port the
            // SQL server listens on.
            foreach (var s in new Dictionary<string, string>
            {
                { "SQLSERVER_STANDIN_PORT", "14987" }, { "SQLSERVER_ADDRESS", "127.0.0.1,14987" }, { "SQLSERVER_STANDIN_DATA", Path.Combine(Data, "sql") },
                { "SP_SERVICE_PORT", "33987" }, { "SP_WEB_PORT", "33988" }, { "SP_ADMIN_PORT", "33989" },
                { "SP_HIVE", Path.Combine(Data, "hive") }, { "SP_TRACE_LOG", Path.Combine(Data, "trace.log") },
            }) Environment.SetEnvironmentVariable(s.Key, s.Value);
            // An application virtual path and physical folder let the test domain stand as an
            // ASP.NET application for the pages.
            AppDomain.CurrentDomain.SetData(".appVPath", "/");
            AppDomain.CurrentDomain.SetData(".appPath", Data);
            // Set before the farm starts and the pages run. Dispose resets it, so later fixtures
            // in the process see an unhosted domain.
            Hosted.SetValue(null, true);
            FarmBoot.Start(Path.Combine(FarmBoot.RepoRoot, "stubs/SharePoint.Host/farm.xml"));
            // The service is found by its full type name among the farm's services, and First
            // throws if the farm does not have it.
            var service = (IServiceAdministration)SPFarm.Local.Services.Cast<SPService>().First(s => s.GetType().FullName == "DORNEMEX.Service.DORNEMEXService");
            // The steps follow a fixed order, the same order Farm uses: the database is
            // provisioned, then the application, then a proxy that is saved, provisioned and added
            // to the default proxy group. The pages reach the service through that default proxy
            // group.
            var application = (DORNEMEXServiceApplication)service.CreateApplication("ContentTypes", typeof(DORNEMEXServiceApplication), new SPServiceProvisioningContext(null));
            application.Database.Provision();
            application.Provision();
            SPServiceApplicationProxy proxy = service.CreateProxy("ContentTypes", application, null);
            proxy.Update(true);
            proxy.Provision();
            SPFarm.Local.DefaultServiceApplicationProxyGroup.Add(proxy);
            SPFarm.Local.DefaultServiceApplicationProxyGroup.Update(true);
            // Endpoints open last, once the proxy group is saved.
            FarmBoot.OpenEndpoints();
        }

        /// <summary>
        /// The hosted flag goes back to false, and the farm stops before its folder is deleted. A
        /// folder still held open is left behind instead of failing the run.
        /// </summary>
        public void Dispose() { Hosted.SetValue(null, false); FarmBoot.Stop(); try { Directory.Delete(Data, true); } catch (IOException) { } }
    }

    /// <summary>
    /// All tests in this class share one ContentTypeFarm, so the types, columns, lists and log
    /// entries one test makes remain for the others. The tests use names of their own, and they
    /// filter log counts by those names.
    /// </summary>
    public class ContentTypeTests : IClassFixture<ContentTypeFarm>
    {
        /// <summary>
        /// Read again through the content service on every use rather than kept in a field.
        /// </summary>
        static SPWeb Root { get { return SPWebService.ContentService.WebApplications[0].Sites[0].RootWeb; } }
        /// <summary>
        /// Every entry of the "All Actions" listing, kept to those with the given action name.
        /// </summary>
        static List<ActivityLogs> Log(string action) { return Farm.Proxy.GetActivityLogEntries("All Actions", null).Where(e => e.ActionName == action).ToList(); }

        /// <summary>A site column as CreateSiteColumn makes it (no content types chosen).</summary>
        static void SiteColumn(string name, string type, string group, params string[] contentTypes)
        {
            // Drives CreateSiteColumn as a single postback: load the page, then set the name, the
            // type, a new group, each type's inputs from Fill, and inheritance to "Update List &
            // Content Types". The chosen content types go into the destination box, and then
            // Create is clicked.
            var page = Pages.Open<CreateSiteColumn>("CreateSiteColumn.aspx");
            Pages.Raise(page, "Page_Load");
            Get<TextBox>(page, "txtColumnName").Text = name;
            Set(page, "rdbDataTypes", type);
            Get<RadioButton>(page, "rdbNewGroup").Checked = true;
            Get<TextBox>(page, "txtNewGrupName").Text = group;
            Fill(page);
            Set(page, "rdbInheritance", "Update List & Content Types");
            // Each name becomes one destination item, and with no names the column is made in its
            // group only.
            foreach (string t in contentTypes) Get<ListBox>(page, "lstDstCtypes").Items.Add(t);
            Pages.Raise(page, "btnCreate_Click");
        }

        [Fact]
        public void CreatorMakesTheTickedRowsUnderTheirParentsInTheirGroups()
        {
            // After Page_Load the grid has one row, and each add-row click adds another, giving
            // three.
            var page = Pages.Open<CreatorPage>("ContentTypeCreator.aspx");
            Pages.Raise(page, "Page_Load");
            Pages.Raise(page, "btnAddNewRow_OnClick");
            Pages.Raise(page, "btnAddNewRow_OnClick");
            Assert.Equal(3, page.Grid.Rows.Count);
            page.Row(0, "Project Document", "Documents of projects", "Document", null);
            page.Row(1, "Contract", "", "Item", "Legal");
            page.Row(2, "", "", "Item", null);  // no name: refused, and audited as an error
            Pages.Raise(page, "btnCreateCtype_OnClick");

            SPContentType document = Root.ContentTypes["Project Document"], contract = Root.ContentTypes["Contract"];
            // Row 0 has no new group and lands in "List Content Types". Row 1's new group name,
            // "Legal", becomes its group.
            Assert.Equal(new[] { "Document", "List Content Types", "Documents of projects", "Item", "Legal" },
                new[] { document.Parent.Name, document.Group, document.Description, contract.Parent.Name, contract.Group });
            // The two named rows succeed, and the unnamed third row is logged as an error and
            // never made.
            Assert.Equal(2, Log("ContentTypeCreate").Count(e => e.Status == "Success"));
            Assert.Contains(Log("ContentTypeCreate"), e => e.Status == "Error" && e.Remarks == "The content type name cannot be empty.");
            Assert.DoesNotContain(Root.ContentTypes.Cast<SPContentType>(), t => t.Name == "");
        }

        [Fact]
        public void SiteColumnsOfEachTypeAreMadeAndADuplicateNameFailsValidation()
        {
            string[] types = { "Text", "Note", "Choice", "Number", "Boolean", "DateTime", "User", "Lookup", "Taxonomy" };
            foreach (string type in types) SiteColumn("Site " + type, type, "Typed Columns");
            // The taxonomy column reports its type as TaxonomyFieldType, and every other column
            // reports the name chosen on the page.
            Assert.Equal(types.Select(t => t == "Taxonomy" ? "TaxonomyFieldType" : t), types.Select(t => Root.Fields.Cast<SPField>().Single(f => f.Title == "Site " + t).TypeAsString));
            // Only the first seven types, those before Lookup and Taxonomy, are checked for their
            // group.
            Assert.All(types.Take(7), t => Assert.Equal("Typed Columns", Root.Fields.Cast<SPField>().Single(f => f.Title == "Site " + t).Group));
            // Left empty, the default (and the number's minimum) gives the column no default.
            Assert.All(new[] { "Site Number", "Site DateTime" }, t => Assert.True(string.IsNullOrEmpty(Root.Fields[t].DefaultValue)));
            Root.Webs.Add("bare");  // a web without lists: the page loads, with no lookup columns to offer
            var bare = Pages.Open<CreateSiteColumn>("CreateSiteColumn.aspx", web: "/bare");
            Pages.Raise(bare, "Page_Load");
            Assert.Empty(Get<DropDownList>(bare, "drplookupcolumn").Items);

            var page = Pages.Open<CreateSiteColumn>("CreateSiteColumn.aspx");
            Get<TextBox>(page, "txtColumnName").Text = "Site Text";
            var args = new ServerValidateEventArgs("Site Text", true);
            // The duplicate check is the custom validator's server handler, called directly with
            // the name as its value. A name already used by a site field turns IsValid false.
            page.GetType().GetMethod("cusValid_Validate", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(page, new object[] { page, args });
            Assert.False(args.IsValid);
            // Making the same title again through the page, with another type, still leaves a
            // single field of that title.
            SiteColumn("Site Text", "Note", "Typed Columns");
            Assert.Single(Root.Fields.Cast<SPField>(), f => f.Title == "Site Text");
        }

        [Fact]
        public void ANewSiteColumnIsAddedToTheChosenContentTypesAndPushedToLists()
        {
            // A site content type under Item is added to a list with content types enabled, so the
            // list holds its own copy, which a pushed column must reach.
            var parent = Root.ContentTypes.Add(new SPContentType(Root.AvailableContentTypes["Item"], Root.ContentTypes, "Invoice"));
            SPList invoices = Root.Lists[Root.Lists.Add("Invoices", "", SPListTemplateType.GenericList)];
            invoices.ContentTypesEnabled = true;
            invoices.ContentTypes.Add(parent);
            // Invoice is the only destination content type, and the inheritance option pushes the
            // new column down to lists.
            SiteColumn("Invoice Total", "Number", "Billing", "Invoice");
            Assert.NotNull(Root.ContentTypes["Invoice"].FieldLinks["Invoice Total"]);
            Assert.True(invoices.Fields.ContainsField("Invoice Total"));
            // The log records the addition against the content type, with the column name as its
            // new value.
            Assert.Contains(Log("AddNewColumn"), e => e.ObjectName == "Invoice" && e.NewValue == "Invoice Total" && e.Status == "Success");
        }

        [Fact]
        public void ExistingColumnsAreAddedWithOrWithoutPushingToInheritingTypes()
        {
            SiteColumn("Region", "Text", "Sales Columns");
            SiteColumn("Quarter", "Text", "Sales Columns");
            var report = Root.ContentTypes.Add(new SPContentType(Root.AvailableContentTypes["Item"], Root.ContentTypes, "Report"));
            SPList reports = Root.Lists[Root.Lists.Add("Reports", "", SPListTemplateType.GenericList)];
            // listReport is the list's copy of Report, checked apart from the site type.
            SPContentType listReport = reports.ContentTypes.Add(report);

            // The first pass adds Region without pushing and the second adds Quarter with pushing.
            // Each pass is a fresh page, as a separate postback would be.
            foreach (var push in new[] { "No", "Yes" })
            {
                var page = Pages.Open<AddColumnToContentType>("AddColumnToContentType.aspx");
                Pages.Raise(page, "Page_Load");
                // Each handler is called in the order a user would click: pick a column, move it
                // across, choose a group, pick Report, move it across, set inheritance, then add.
                Get<ListBox>(page, "lstSrcColumn").Items.FindByText(push == "No" ? "Region" : "Quarter").Selected = true;
                Pages.Raise(page, "btnAdd_Click");
                // A content type made without a group falls in "Custom Content Types".
                Get<DropDownList>(page, "drpCtypeGrup").SelectedValue = "Custom Content Types";
                Pages.Raise(page, "drpCtypeGrup_OnSelectedIndexChanged");
                Get<ListBox>(page, "lstSrcCtype").Items.FindByText("Report").Selected = true;
                Pages.Raise(page, "btnAddCtype_Click");
                Set(page, "rdbInheritance", push);
                Pages.Raise(page, "btnAddColumn_Click");
            }
            // The site type has both; only the pushed column reached the list's type and the list.
            Assert.True(report.FieldLinks["Region"] != null && report.FieldLinks["Quarter"] != null);
            Assert.True(listReport.FieldLinks["Region"] == null && listReport.FieldLinks["Quarter"] != null);
            Assert.True(reports.Fields.ContainsField("Quarter") && !reports.Fields.ContainsField("Region"));
            // Exactly one AddExistingColumns entry per pass for Report, pushed or not.
            Assert.Equal(2, Log("AddExistingColumns").Count(e => e.ObjectName == "Report"));
        }

        [Fact]
        public void SearchListsTheFieldsOfOneOrAllTypesPageByPageAndExportsThem()
        {
            foreach (string c in new[] { "Alpha", "Beta", "Gamma", "Delta" }) SiteColumn(c, "Text", "Search Columns");
            Root.ContentTypes.Add(new SPContentType(Root.AvailableContentTypes["Item"], Root.ContentTypes, "Kit"));
            // The four columns go into Kit straight through the service proxy, without pushing.
            // Kit's fields are therefore Item's plus Alpha to Delta.
            Farm.Proxy.AddExistingColumns(Root.Site.ID, Root.ID, "STANDIN\\administrator", new List<string> { "Alpha", "Beta", "Gamma", "Delta" }, new List<string> { "Kit" }, false);

            var first = Pages.Open<SearchPage>("ContentTypeSearch.aspx");
            Pages.Raise(first, "Page_Load");  // with no valid licence the first load redirects, and still lists
            // The choice list ends with "All Content Types".
            Assert.Equal("All Content Types", first.Choice.Items.Cast<ListItem>().Last().Text);
            foreach (string choice in new[] { "Kit", "All Content Types" })
            {
                var page = Pages.Open<SearchPage>("ContentTypeSearch.aspx");  // each choice is a postback: a new page with the list restored
                // The new page's list is refilled from the first page's items by text, as view
                // state would restore it.
                foreach (ListItem item in first.Choice.Items) page.Choice.Items.Add(item.Text);
                page.Choice.SelectedValue = choice;
                Pages.Raise(page, "drpCtype_SelectedIndexChanged");
                // Three rows: the page size set in SearchPage.
                Assert.Equal(3, page.Grid.Rows.Count);
                if (choice == "Kit")
                {
                    page.ShowPage(1);
                    Assert.Equal(new[] { "Beta", "Gamma", "Delta" }, page.Grid.Rows.Cast<GridViewRow>().Select(r => r.Cells[0].Text));  // after Item's Content Type, Title and Alpha
                }
                else Assert.Equal(5, page.Grid.Columns.Count);  // field, content type, type, required, default
            }

            var download = new Download(Pages.Layouts + "ContentTypeSearch.aspx");
            var export = Pages.Open<SearchPage>("ContentTypeSearch.aspx", download);
            export.Choice.Items.Add("Kit");
            // The export runs on a page whose context is the download request, so the workbook
            // lands in download.Body. fldname is set directly to the file name that the test later
            // finds in Content-Disposition, and the choice list holds only Kit.
            export.fldname = "Kit.xlsx";
            Pages.Raise(export, "btnExport_Click");
            // The first cell of each row: the header, then Kit's fields in order.
            Assert.Equal(new[] { "FieldName", "Content Type", "Title", "Alpha", "Beta", "Gamma", "Delta" }, Sheet(download).Select(r => r[0]));
            Assert.Contains("Kit.xlsx", download.Headers["Content-Disposition"]);
        }

        static List<string[]> Sheet(Download download)
        {
            // The body is copied into a new stream that starts at position zero. Body itself
            // stands at its end after the writes. A cell with no CellValue gives its inner text
            // instead.
            using (var doc = SpreadsheetDocument.Open(new MemoryStream(download.Body.ToArray()), false))
                return doc.WorkbookPart.WorksheetParts.First().Worksheet.Descendants<Sheets.Row>()
                    .Select(r => r.Elements<Sheets.Cell>().Select(c => c.CellValue == null ? c.InnerText : c.CellValue.Text).ToArray()).ToList();
        }

        [Fact]
        public void NewColumnOfEachTypeIsMadeInTheTickedListsExternalDataIncluded()
        {
            SPList target = Root.Lists[Root.Lists.Add("Purchases", "", SPListTemplateType.GenericList)];
            // The type chosen on the page maps to the type the made field reports, and only
            // Taxonomy differs.
            var made = new Dictionary<string, string>
            {
                { "Text", "Text" }, { "Note", "Note" }, { "Choice", "Choice" }, { "Number", "Number" }, { "Boolean", "Boolean" },
                { "DateTime", "DateTime" }, { "User", "User" }, { "Lookup", "Lookup" }, { "BusinessData", "BusinessData" },
                { "Taxonomy", "TaxonomyFieldType" },
            };
            foreach (var type in made)
            {
                // Each type gets a separate page and postback: the type, the name, every type's
                // inputs, the external data picker, the Purchases list ticked, and the default
                // view option.
                var page = Pages.Open<createnewfield>("createnewfield.aspx");
                Pages.Raise(page, "Page_Load");
                Set(page, "rdbDataTypes", type.Key);
                Get<TextBox>(page, "txtColumnName").Text = "New " + type.Key;
                Fill(page);
                Pages.Raise(page, "btnEntityPicker_OnClick");  // the external content types of the catalog
                // The box's values are list IDs. If Purchases is not offered, FindByValue gives
                // null and setting Selected throws.
                Get<InputFormCheckBoxList>(page, "lstCheckBoxs").Items.FindByValue(target.ID.ToString()).Selected = true;
                Get<CheckBox>(page, "chkAddToDefaultView").Checked = true;
                Pages.Raise(page, "btnCreate_Click");
            }
            Assert.All(made, t => Assert.Equal(t.Value, target.Fields.GetField("New " + t.Key).TypeAsString));
            Assert.All(new[] { "New Number", "New DateTime" }, t => Assert.True(string.IsNullOrEmpty(target.Fields.GetField(t).DefaultValue)));
            // The business data column carries the entity name Supplier.
            Assert.Equal("Supplier", ((SPBusinessDataField)target.Fields.GetField("New BusinessData")).EntityName);
            // Fill's RadioButtons choice becomes the choice column's edit format.
            Assert.Equal(SPChoiceFormatType.RadioButtons, ((SPFieldChoice)target.Fields.GetField("New Choice")).EditFormat);
            Assert.Contains(target.Fields.GetField("New Text").InternalName, target.DefaultView.ViewFields.Cast<string>());
            // One FieldDetail entry per made column on Purchases.
            Assert.Equal(made.Count, Farm.Proxy.GetActivityLogEntries("All Actions", null).Count(e => e.ActionName == "FieldDetail" && e.ObjectName == "Purchases"));
        }

        /// <summary>The inputs of each type, as both column pages name them.</summary>
        static void Fill(Page page)
        {
            Get<TextBox>(page, "txtMultilinelimit").Text = "";  // emptied: the box's default of 6 lines stands
            // Two choices, separated by CRLF.
            Get<HiddenField>(page, "hidChoiceFieldChoices").Value = "Red\r\nGreen";
            // Set adds any value missing from its list, so these lines work whether or not the
            // view's items were made.
            Set(page, "rdblistchodisplaytype", "RadioButtons");
            Set(page, "drpdownDecimal", "Auto");
            Set(page, "drpyesno", "1");
            Set(page, "drpShowField", "ImnName");
            // Lookups point at the Projects list, which must already exist on the root web. The
            // index-change handler then runs as a user's selection would run it.
            Get<DropDownList>(page, "drplookuplist").SelectedValue = Root.Lists["Projects"].ID.ToString();
            Pages.Raise(page, "drplookuplist_OnSelectedIndexChanged");
            Get<TreeView>(page, "TreeView1").Nodes[0].ChildNodes[0].ChildNodes[0].Select();  // store, group, term set
            // The taxonomy display format gets its two options, neither of them selected.
            Get<RadioButtonList>(page, "rdbTaxDisplayFormat").Items.AddRange(new[] { new ListItem("Term label"), new ListItem("Full path") });
        }

        /// <summary>
        /// Reads a non-public field by name from the page's runtime type, and the cast throws if
        /// the field holds another type.
        /// </summary>
        static T Get<T>(Page page, string field) { return (T)page.GetType().GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(page); }
        /// <summary>Chooses the value in a list control (adding it as the view's item would be).</summary>
        static void Set(Page page, string field, string value)
        {
            // A value already present is just selected. A missing one is added, with the same text
            // and value, and then selected.
            var list = Get<ListControl>(page, field);
            if (list.Items.FindByValue(value) == null) list.Items.Add(value);
            list.SelectedValue = value;
        }

        [Fact]
        public void ViewerDeletesUnusedTypesKeepsUsedOnesRemovesFieldsAndExportsAGroup()
        {
            // Weight is linked into Parcel and Parcel is added to the Parcels list, while Spare is
            // left unused. Both types are in the group Viewer, which the tree offers as a node.
            SiteColumn("Weight", "Number", "Viewer Columns");
            Root.ContentTypes.Add(new SPContentType(Root.AvailableContentTypes["Item"], Root.ContentTypes, "Spare") { Group = "Viewer" });
            var used = Root.ContentTypes.Add(new SPContentType(Root.AvailableContentTypes["Item"], Root.ContentTypes, "Parcel") { Group = "Viewer" });
            used.FieldLinks.Add(new SPFieldLink(Root.Fields["Weight"]));
            used.Update();
            Root.Lists[Root.Lists.Add("Parcels", "", SPListTemplateType.GenericList)].ContentTypes.Add(used);

            var page = Pages.Open<ViewerPage>("Viewer.aspx");
            Pages.Raise(page, "Page_Load");
            // Selecting the group node fills the types grid with that group's types.
            page.Select("Viewer");
            Assert.Equal(new[] { "Parcel", "Spare" }, page.Types.DataKeys.Cast<DataKey>().Select(k => (string)k.Value).OrderBy(n => n));
            // Both types are ticked. Deleting removes Spare and keeps Parcel, and the reason is
            // written to the trace log that SP_TRACE_LOG names.
            page.Tick(page.Types, "Spare", "Parcel");
            Pages.Raise(page, "btnDelete_OnClick");
            Assert.Null(Root.ContentTypes["Spare"]);
            Assert.NotNull(Root.ContentTypes["Parcel"]);  // used by a list: kept, and the usage logged
            Assert.Contains("The content type Parcel was not deleted: it is used by the list", File.ReadAllText(Environment.GetEnvironmentVariable("SP_TRACE_LOG")));

            // A fresh page and load after the delete, as the next request would be.
            page = Pages.Open<ViewerPage>("Viewer.aspx");
            Pages.Raise(page, "Page_Load");
            // Selecting a type node fills the fields grid with its columns, keyed by name.
            page.Select("Parcel");
            Assert.Contains("Weight", page.Fields.DataKeys.Cast<DataKey>().Select(k => (string)k.Value));
            page.Tick(page.Fields, "Weight");
            Pages.Raise(page, "btnDelete_OnClick");
            Assert.Null(Root.ContentTypes["Parcel"].FieldLinks["Weight"]);
            Assert.Equal(3, Log("ContentTypeViewer").Count + Log("ContentTypeColumn").Count);

            var download = new Download(Pages.Layouts + "Viewer.aspx");
            // The export page is bound to the download request, then loaded and set to the Viewer
            // group again.
            page = Pages.Open<ViewerPage>("Viewer.aspx", download);
            Pages.Raise(page, "Page_Load");
            page.Select("Viewer");
            Pages.Raise(page, "btnExport_Click");
            // The file name starts with the group name and an underscore.
            Assert.StartsWith("attachment; filename=Viewer_", download.Headers["Content-Disposition"]);
            // Some row of the sheet names Parcel, the type that remains in the group.
            Assert.Contains(Sheet(download), r => r.Contains("Parcel"));
        }
    }
}
