// Tests of the site pages: copy sites into a new or an existing site collection (the service's sitecollCreation and existingSiteMerge),
// the web, list and item filters, the content database and web application pages.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.UI.WebControls;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.WebControls;
using SPOrganizer.CONTROLTEMPLATES.sporganizer;
using SPOrganizer.Layouts.sporganizer;
using Xunit;

namespace SPOrganizer.Tests
{
    /// <summary>
    /// Tests the site-copy, content-database and web-application pages in a live farm without a
    /// browser: the tests build each page's controls in code, fill them in, call its event handlers
    /// directly and read the results back through the SharePoint object model or the response text.
    /// Drop makes dropdowns and radio buttons, and WebRule, ListRule and ItemRule each fill in one
    /// filter row. CopySitesPage wraps CopySites in a chain whose order matters: construction loads
    /// the web applications, FromSource picks the source site and loads its webs, Tick selects
    /// webs, Into or NewSite sets the destination, the filter and option calls add settings, and
    /// Copy runs the merge. Every test first builds its own source site collection with Source,
    /// named after a per-instance suffix so no two tests share addresses.
    /// </summary>
    static class Drop
    {
        /// <summary>A dropdown with these values, the first one selected.</summary>
        public static DropDownList Of(params string[] values) { var d = new DropDownList(); foreach (var v in values) d.Items.Add(v); return d; }
        /// <summary>
        /// Items added from plain strings have the same text and value, so setting SelectedValue to
        /// value selects the entry whose text is value.
        /// </summary>
        public static DropDownList Chosen(string value, params string[] values) { var d = Of(values); d.SelectedValue = value; return d; }
        public static RadioButton Radio(bool on) { return new RadioButton { Checked = on }; }
    }

    /// <summary>A web filter row as webquerybuildcontrol.ascx declares it, filled in.</summary>
    public sealed class WebRule : webquerybuildcontrol
    {
        /// <summary>
        /// The operator becomes the dropdown's only entry, so it is the one selected. A null join
        /// marks the first row: the And/Or choice is hidden and both radios are off. "And" or "Or"
        /// checks the matching radio; any other string shows the choice with neither radio checked.
        /// </summary>
        public WebRule(string property, string op, string value, string join = null)
        {
            // The property must be one of these six names to be selected.
            drpwebquerynames = Drop.Chosen(property, "size", "title", "url", "created", "author", "itemmodified");
            drpwebqueryoperators = Drop.Of(op); txtwebqueryvalues = new TextBox { Text = value };
            rdbAnd = Drop.Radio(join == "And"); rdbOr = Drop.Radio(join == "Or"); IsShownAndOr = join != null;
        }
    }

    /// <summary>A list filter row as listquerybuildcontrol.ascx declares it, filled in.</summary>
    public sealed class ListRule : listquerybuildcontrol
    {
        public ListRule(string property, string op, string value, string join = null)
        {
            drplistQueryNames = Drop.Chosen(property, "basetype", "title", "listtype", "created", "author", "itemmodified", "itemdeleted");
            // The value goes into the base-type dropdown, the template dropdown and the text box
            // at once, so the row carries it whichever input matters for the chosen property.
            // ListRule("listtype", "Eq", "Tasks") puts "Tasks" in all three.
            drplistqueryoperators = Drop.Of(op); drplistbasetype = Drop.Of(value); drplisttemplate = Drop.Of(value); txtlistqueryvalues = new TextBox { Text = value };
            rdbAnd = Drop.Radio(join == "And"); rdbOr = Drop.Radio(join == "Or"); IsShownAndOr = join != null;
        }
    }

    /// <summary>An item filter row as QueryBuildControl.ascx declares it, filled in.</summary>
    public sealed class ItemRule : QueryBuildControl
    {
        public ItemRule(string field, string op, string value, string join = null)
        {
            // The custom-field checkbox is left unticked and its box empty, so only the four
            // fields listed here can be chosen.
            drpFieldNames = Drop.Chosen(field, "Title", "Created", "Modified", "ID"); chkCustomField = new CheckBox(); txtCustomField = new TextBox();
            drpOperators = Drop.Of(op); txtValue = new TextBox { Text = value };
            rdbAnd = Drop.Radio(join == "And"); rdbOr = Drop.Radio(join == "Or"); IsShownAndOr = join != null;
        }
    }

    /// <summary>CopySites with the controls its .aspx declares, in the state its first load leaves (behind the licence gate).</summary>
    public sealed class CopySitesPage : CopySites
    {
        /// <summary>
        /// The defaults are an existing site collection, web application and content database, with
        /// hierarchy, permissions and views on. The versioning choice is index 1, "New version".
        /// </summary>
        public CopySitesPage()
        {
            drpsrcwebapp = new DropDownList(); drpsrcsite = new DropDownList(); chkSrcWebs = new InputFormCheckBoxList(); chkselectall = new CheckBox();
            drpwebapp = new DropDownList(); drpDestSite = new DropDownList(); drpDestWebs = new DropDownList();
            drpexistingwebapp = new DropDownList(); drpContentDatabases = new DropDownList();
            rdbExistingSite = Drop.Radio(true); rdbNewSite = Drop.Radio(false); rdbExistingWebApp = Drop.Radio(true); rdbNewWebApp = Drop.Radio(false);
            rdbExistingCdb = Drop.Radio(true); rdbNewCdb = Drop.Radio(false);
            pnlExistingSiteCollection = new Panel(); pnlNewSiteCOllection = new Panel(); pnlNewWebApp = new Panel(); pnlExistingWebApp = new Panel();
            pnlExistingCdb = new Panel(); pnlNewCdb = new Panel();
            txtnewsitecolltitle = new TextBox(); txtsitecollOwner = new TextBox();
            rdbSiteHierarchyYes = Drop.Radio(true); rdbSiteHierarchyNo = Drop.Radio(false); rdbPermissionsYes = Drop.Radio(true); rdbViewsYes = Drop.Radio(true);
            RadioButtonList1 = new RadioButtonList(); foreach (var t in new[] { "Replace", "New version", "New item" }) RadioButtonList1.Items.Add(t);
            RadioButtonList1.SelectedIndex = 1;
            chkwebfilterquery = new CheckBox(); chklistfilterquery = new CheckBox(); chkFilterQuery = new CheckBox();
            pnlwebs = new Panel(); pnllists = new Panel(); pnllistitems = new Panel();
            // Every web application is added to all three web-application dropdowns, sorted by
            // name in descending order, with its Id as the value.
            foreach (var app in SPWebService.ContentService.WebApplications.Cast<SPWebApplication>().OrderByDescending(a => a.Name))
                foreach (var d in new[] { drpsrcwebapp, drpwebapp, drpexistingwebapp }) d.Items.Add(new ListItem(app.Name, app.Id.ToString()));
            // All three dropdowns select the web application of the current context's site, so
            // SPContext.Current must be set when the page is built.
            foreach (var d in new[] { drpsrcwebapp, drpwebapp, drpexistingwebapp }) d.SelectedValue = SPContext.Current.Site.WebApplication.Id.ToString();
            // The handlers run after the selections are made, as on a first load, so the source
            // sites, destination sites and content databases are filled for the selected
            // application. A test must therefore create a content database before it opens the
            // page if it wants to pick that database.
            drpsrcwebapp_SelectedIndexChanged(drpsrcwebapp, EventArgs.Empty);
            drpwebapp_SelectedIndexChanged(drpwebapp, EventArgs.Empty);
            drpexistingwebapp_OnSelectedIndexChanged(drpexistingwebapp, EventArgs.Empty);
        }

        /// <summary>
        /// Call this after changing SourceSites.SelectedValue so the handler reloads chkSrcWebs for
        /// the newly chosen site.
        /// </summary>
        public void Source() { drpsrcsite_OnSelectedIndexChanged(drpsrcsite, EventArgs.Empty); }
        public DropDownList SourceSites { get { return drpsrcsite; } }

        /// <summary>Ticks the source webs with these server-relative URLs.</summary>
        public CopySitesPage Tick(params string[] webs)
        {
            foreach (ListItem i in chkSrcWebs.Items) i.Selected = webs.Contains(new Uri(i.Text).AbsolutePath);
            return this;
        }
        public CopySitesPage Into(string siteUrl)
        {
            // Takes the first destination whose text ends with siteUrl. First throws if no
            // destination matches. The handler then loads the webs of the chosen site collection.
            drpDestSite.SelectedValue = drpDestSite.Items.Cast<ListItem>().First(i => i.Text.EndsWith(siteUrl)).Value;
            drpdestSite_SelectedIndexChanged(drpDestSite, EventArgs.Empty);
            return this;
        }
        public CopySitesPage NewSite(string title, string owner, string database)
        {
            // Both radios are set before the handler runs so it switches to the
            // new-site-collection panel.
            rdbExistingSite.Checked = false; rdbNewSite.Checked = true; rdbNewSite_CheckedChanged(rdbNewSite, EventArgs.Empty);
            txtnewsitecolltitle.Text = title; txtsitecollOwner.Text = owner;
            // FindByText returns null for a database the dropdown lacks, which makes this line
            // throw.
            drpContentDatabases.SelectedValue = drpContentDatabases.Items.FindByText(database).Value;
            return this;
        }
        /// <summary>
        /// The versioning index follows the list order: 0 Replace, 1 New version, 2 New item.
        /// </summary>
        public CopySitesPage Options(bool hierarchy, int versioning) { rdbSiteHierarchyYes.Checked = hierarchy; RadioButtonList1.SelectedIndex = versioning; return this; }
        public void Permissions(bool copy) { rdbPermissionsYes.Checked = copy; }
        /// <summary>
        /// Rows are added in the given order. The first row has no join, and each later row joins
        /// the rows before it with its own And or Or.
        /// </summary>
        public CopySitesPage Webs(params WebRule[] rules) { chkwebfilterquery.Checked = true; foreach (var r in rules) pnlwebs.Controls.Add(r); return this; }
        public CopySitesPage Lists(params ListRule[] rules) { chklistfilterquery.Checked = true; foreach (var r in rules) pnllists.Controls.Add(r); return this; }
        public CopySitesPage Items(params ItemRule[] rules) { chkFilterQuery.Checked = true; foreach (var r in rules) pnllistitems.Controls.Add(r); return this; }
        /// <summary>
        /// Runs the merge exactly as the button click does, with the settings made so far.
        /// </summary>
        public void Copy() { btnMerge_OnClick(btnMerge, EventArgs.Empty); }
    }

    public sealed class ContentDatabasePage : CreateContentDatabase
    {
        public void Create(string app, string name, int warning, int maximum)
        {
            // The web-application dropdown holds only the given id, so that id is selected. The
            // limits are passed as text, as a user would type them.
            drpWebApp = Drop.Of(app); txtdbname = new TextBox { Text = name }; txtwarning = new TextBox { Text = warning.ToString() }; txtmaximum = new TextBox { Text = maximum.ToString() };
            btnCreate_OnClick(btnCreate, EventArgs.Empty);
        }
    }

    public sealed class WebApplicationPage : CreateNewWebApplication
    {
        /// <summary>
        /// Only the boxes this test reads or the handlers fill are created. Port and Accounts
        /// return what the page's own code puts there, so call Load before reading Accounts and
        /// Create before reading Port.
        /// </summary>
        public WebApplicationPage() { txtSiteName = new TextBox(); txtPortNumber = new TextBox(); txtPath = new TextBox(); txtApppoolName = new TextBox(); drpServiceAccounts = new DropDownList(); }
        public string Port { get { return txtPortNumber.Text; } }
        public IEnumerable<string> Accounts { get { return drpServiceAccounts.Items.Cast<ListItem>().Select(i => i.Value); } }
        public void Load() { Page_Load(this, EventArgs.Empty); }
        public void Create() { btnCreate_OnClick(btnCreate, EventArgs.Empty); }
    }

    /// <summary>
    /// Farm and Host are class fixtures, so xUnit creates one of each and shares them across all
    /// tests in this class.
    /// </summary>
    public class SitesTests : IClassFixture<Farm>, IClassFixture<Host>
    {
        const string Layouts = "/_layouts/15/sporganizer/";
        /// <summary>
        /// Uses the first web application with more than one site collection, and its first site.
        /// First throws if no such application exists.
        /// </summary>
        static SPSite Portal { get { return SPWebService.ContentService.WebApplications.Cast<SPWebApplication>().First(a => a.Sites.Count > 1).Sites[0]; } }
        /// <summary>
        /// xUnit makes a new instance for each test, so each one gets the next suffix (copy1, copy2
        /// and so on), and its site collections and databases get new names.
        /// </summary>
        static int counter;
        readonly string name = "copy" + ++counter;

        static CopySitesPage Open() { return Farm.Open<CopySitesPage>(Layouts + "CopySites.aspx"); }
        static SPSite Site(string url) { return new SPSite(Portal.WebApplication.Url.TrimEnd('/') + url); }
        /// <summary>
        /// Only visible lists count, and titles are sorted so tests can compare them with a fixed
        /// array.
        /// </summary>
        static string[] Titles(SPWeb web) { return web.Lists.Cast<SPList>().Where(l => !l.Hidden).Select(l => l.Title).OrderBy(t => t).ToArray(); }

        /// <summary>
        /// Every source task stores this value in its Due field, and the copy must keep it
        /// unchanged.
        /// </summary>
        static readonly DateTime Due = new DateTime(2024, 5, 1, 10, 0, 0);

        /// <summary>A copy of the portal's team web, with a web below it and one more task, in a site collection of its own.</summary>
        string Source()
        {
            // The source site collection is made fresh in the portal's web application for each
            // test.
            SPSite site = Portal.WebApplication.Sites.Add("/sites/src" + name, "Source", "", 1033, "STS#0", "STANDIN\\administrator", null, null);
            // The team web gets unique permissions, because the sixth argument is true. Its sub
            // web, added below with false, inherits them.
            SPWeb team = site.RootWeb.Webs.Add("team", "Team Site", "", 1033, "STS#0", true, false);
            // A direct user assignment with Contributor rights. The tests check whether it is
            // copied with permissions on and left out with permissions off.
            var carol = new SPRoleAssignment(team.EnsureUser("STANDIN\\carol"));
            carol.RoleDefinitionBindings.Add(team.RoleDefinitions.GetByType(SPRoleType.Contributor));
            team.RoleAssignments.Add(carol);
            // A site group with one member, also assigned Contributor on the team web. The copy
            // must bring the group and its member along.
            team.SiteGroups.Add("Team Members", team.EnsureUser("STANDIN\\administrator"), null, "");
            team.SiteGroups["Team Members"].AddUser(team.EnsureUser("STANDIN\\alice"));
            var members = new SPRoleAssignment(team.SiteGroups["Team Members"]);
            members.RoleDefinitionBindings.Add(team.RoleDefinitions.GetByType(SPRoleType.Contributor));
            team.RoleAssignments.Add(members);
            // Each content type links one site column (Phase for Project Task, Priority for
            // Project Review). The new-site-collection test checks that both links exist on the
            // copy.
            team.Fields.AddFieldAsXml("<Field Type=\"Text\" Name=\"Phase\" DisplayName=\"Phase\" Group=\"Projects\" />");
            var type = new SPContentType(team.AvailableContentTypes["Item"], team.ContentTypes, "Project Task");
            team.ContentTypes.Add(type);
            type.FieldLinks.Add(new SPFieldLink(team.Fields.GetFieldByInternalName("Phase")));
            type.Update();
            team.Fields.AddFieldAsXml("<Field Type=\"Text\" Name=\"Priority\" DisplayName=\"Priority\" Group=\"Projects\" />");
            var review = new SPContentType(team.AvailableContentTypes["Item"], team.ContentTypes, "Project Review");
            team.ContentTypes.Add(review);
            review.FieldLinks.Add(new SPFieldLink(team.Fields.GetFieldByInternalName("Priority")));
            review.Update();
            // The Tasks list gets a view named "Open", a Due column and three items. The filter
            // and versioning tests count and match these items.
            SPList tasks = team.Lists[team.Lists.Add("Tasks", "", SPListTemplateType.Tasks)];
            tasks.Views.Add("Open", new System.Collections.Specialized.StringCollection { "Title" }, "<Where><IsNotNull><FieldRef Name=\"Title\" /></IsNotNull></Where>", 30, true, false);
            tasks.Fields.Add("Due", SPFieldType.DateTime, false);
            foreach (var t in new[] { "Collect requirements", "Review budget", "Plan launch" }) { SPListItem i = tasks.AddItem(); i["Title"] = t; i["Due"] = Due; i.Update(); }
            // The Links list stays empty. It matters only to the list filter on titles starting
            // with "Li".
            team.Lists.Add("Links", "", SPListTemplateType.Links);
            // A survey with two answers, checked by the first test and left out by the list
            // filter.
            SPList survey = team.Lists[team.Lists.Add("Feedback", "", SPListTemplateType.Survey)];
            foreach (var t in new[] { "Yes", "No" }) { SPListItem i = survey.AddItem(); i["Title"] = t; i.Update(); }
            SPWeb sub = team.Webs.Add("sub", "Sub Site", "", 1033, "STS#0", false, false);
            // The file is uploaded twice with overwrite into a versioned library, so the source
            // item has two versions and its current content is "second".
            SPList docs = sub.Lists[sub.Lists.Add("Documents", "", SPListTemplateType.DocumentLibrary)];
            docs.EnableVersioning = true; docs.Update();
            SPFile file = docs.RootFolder.Files.Add("plan.txt", Encoding.UTF8.GetBytes("first"), true);
            file = docs.RootFolder.Files.Add("plan.txt", Encoding.UTF8.GetBytes("second"), true);
            // Returns the server-relative URL that FromSource, Tick and Site expect.
            return "/sites/src" + name;
        }
        /// <summary>
        /// Each call opens a fresh page, so a test can run several copies one after another without
        /// leftover settings. The source is matched by the end of its URL text.
        /// </summary>
        CopySitesPage FromSource(string src)
        {
            CopySitesPage page = Open();
            page.SourceSites.SelectedValue = page.SourceSites.Items.Cast<ListItem>().First(i => i.Text.EndsWith(src)).Value;
            page.Source();
            return page;
        }

        [Fact]
        public void CopyToANewSiteCollectionKeepsHierarchyAndCopiesTypesListsItemsVersionsViewsPermissions()
        {
            string src = Source();
            // The database must exist before the page opens, because the page fills its database
            // list only when it is built.
            Farm.Open<ContentDatabasePage>(Layouts + "CreateContentDatabase.aspx").Create(Portal.WebApplication.Id.ToString(), "WSS_Content_Lab" + name, 10, 20);
            // Both webs are copied into a new site collection on that database, keeping the
            // hierarchy, with versioning set to Replace.
            FromSource(src).Tick(src + "/team", src + "/team/sub").NewSite("new" + name, "STANDIN\\alice", "WSS_Content_Lab" + name).Options(true, 0).Copy();
            SPSite copy = Site("/sites/new" + name);
            Assert.Equal("WSS_Content_Lab" + name, copy.ContentDatabase.Name);
            // The login names are compared in the claims form that SharePoint uses.
            Assert.Equal("i:0#.w|STANDIN\\alice", copy.Owner.LoginName);
            SPWeb team = copy.OpenWeb("/sites/new" + name + "/team"), sub = copy.OpenWeb("/sites/new" + name + "/team/sub");
            Assert.Equal(new[] { "Collect requirements", "Plan launch", "Review budget" }, team.Lists["Tasks"].Items.Cast<SPListItem>().Select(i => i.Title).OrderBy(t => t));
            Assert.All(team.Lists["Tasks"].Items.Cast<SPListItem>(), i => Assert.Equal(Due, Convert.ToDateTime(i["Due"])));  // dates as they were, in any time zone
            Assert.Contains("Links", Titles(team));
            Assert.NotNull(team.Lists["Tasks"].Views["Open"]);
            Assert.Equal(new[] { "No", "Yes" }, team.Lists["Feedback"].Items.Cast<SPListItem>().Select(i => i.Title).OrderBy(t => t));
            Assert.NotNull(team.AvailableContentTypes["Project Task"].FieldLinks[team.AvailableFields.GetFieldByInternalName("Phase").Id]);
            Assert.NotNull(team.AvailableContentTypes["Project Review"].FieldLinks[team.AvailableFields.GetFieldByInternalName("Priority").Id]);
            Assert.Contains(team.RoleAssignments.Cast<SPRoleAssignment>(), r => r.Member.LoginName == "i:0#.w|STANDIN\\carol");
            // The group is made in the service call (its default user is the calling request's user) and its members come along.
            Assert.Contains(team.RoleAssignments.Cast<SPRoleAssignment>(), r => r.Member.Name == "Team Members");
            // Membership is read from the new site collection's root web, where site groups live.
            Assert.Contains(copy.RootWeb.SiteGroups["Team Members"].Users.Cast<SPUser>(), u => u.LoginName == "i:0#.w|STANDIN\\alice");
            SPListItem plan = sub.Lists["Documents"].Items.Cast<SPListItem>().Single();
            // Both versions of the file are kept, and the current one reads "second".
            Assert.Equal(2, plan.Versions.Count);
            Assert.Equal("second", Encoding.UTF8.GetString(plan.File.OpenBinary()));
        }

        [Fact]
        public void CopyIntoAnExistingSiteCollectionWithoutHierarchyOrPermissionsFlattensTheWebs()
        {
            string src = Source();
            SPSite dest = Portal.WebApplication.Sites.Add("/sites/dest" + name, "Destination", "", 1033, "STS#0", "STANDIN\\administrator", null, null);
            // With hierarchy off, team and its sub web both land directly under the destination's
            // root web.
            CopySitesPage page = FromSource(src).Tick(src + "/team", src + "/team/sub").Into("/sites/dest" + name).Options(false, 1);
            page.Permissions(false);
            page.Copy();
            // The copy of sub holds only the Documents library from its source.
            Assert.Equal(new[] { "sub", "team" }, dest.RootWeb.Webs.Select(w => w.Name).OrderBy(n => n));
            Assert.Equal(new[] { "Documents" }, Titles(dest.RootWeb.Webs["sub"]));
            // With permissions off, the direct user assignment on team is not carried over.
            Assert.DoesNotContain(dest.RootWeb.Webs["team"].RoleAssignments.Cast<SPRoleAssignment>(), r => r.Member.LoginName == "i:0#.w|STANDIN\\carol");
        }

        [Fact]
        public void ACopyThatCannotStartShowsItsErrorAndCopiesNothing()
        {
            string src = Source();
            // Nothing is ticked, so Copy has no web to merge.
            CopySitesPage page = FromSource(src).Into("/sites/src" + name);
            page.Copy();
            Assert.Contains("Please select at least one folder to merge.", page.Response.Output.ToString());
            // The source still has only its team web, so the failed copy added nothing.
            Assert.Equal(new[] { "team" }, Site(src).RootWeb.Webs.Select(w => w.Name));
            // A new site collection at an address already taken fails, and the error page says why.
            page = FromSource(src).Tick(src + "/team").NewSite("src" + name, "STANDIN\\alice", "WSS_Content");
            page.Copy();
            // The response shows the error page.
            Assert.Contains("<h1>Error</h1>", page.Response.Output.ToString());
        }

        [Fact]
        public void WebFilterCopiesOnlyMatchingWebsWithAndOrChaining()
        {
            string src = Source();
            SPSite dest = Portal.WebApplication.Sites.Add("/sites/webs" + name, "Webs", "", 1033, "STS#0", "STANDIN\\administrator", null, null);
            // "Site" matches both titles, "Team Site" and "Sub Site", and the And with URLs ending
            // in "/sub" leaves only sub.
            FromSource(src).Tick(src + "/team", src + "/team/sub").Into("/sites/webs" + name).Options(false, 1)
                .Webs(new WebRule("title", "Contains", "Site"), new WebRule("url", "EndsWith", "/sub", "And")).Copy();
            Assert.Equal(new[] { "sub" }, dest.RootWeb.Webs.Select(w => w.Name));
            // "Eq Nothing" fails, but the Or with "/team" selects team. The sub web is already
            // there from the first copy, so both are expected afterwards.
            FromSource(src).Tick(src + "/team", src + "/team/sub").Into("/sites/webs" + name).Options(false, 1)
                .Webs(new WebRule("title", "Eq", "Nothing"), new WebRule("url", "EndsWith", "/team", "Or")).Copy();
            Assert.Equal(new[] { "sub", "team" }, dest.RootWeb.Webs.Select(w => w.Name).OrderBy(n => n));
        }

        [Fact]
        public void ListAndItemFiltersCopyOnlyMatchingListsAndItems()
        {
            string src = Source();
            SPSite dest = Portal.WebApplication.Sites.Add("/sites/lists" + name, "Lists", "", 1033, "STS#0", "STANDIN\\administrator", null, null);
            // The list rules keep Tasks, by type, and Links, by title, and leave out Feedback. The
            // item rules keep "Plan launch" and "Review budget" and drop "Collect requirements".
            FromSource(src).Tick(src + "/team").Into("/sites/lists" + name).Options(false, 1)
                .Lists(new ListRule("listtype", "Eq", "Tasks"), new ListRule("title", "BeginsWith", "Li", "Or"))
                .Items(new ItemRule("Title", "BeginsWith", "Plan"), new ItemRule("Title", "Contains", "budget", "Or")).Copy();
            SPWeb team = dest.RootWeb.Webs["team"];
            Assert.Equal(new[] { "Links", "Tasks" }, Titles(team));
            Assert.Equal(new[] { "Plan launch", "Review budget" }, team.Lists["Tasks"].Items.Cast<SPListItem>().Select(i => i.Title).OrderBy(t => t));
            // An "and" with a failing rule copies no list; without an item filter the tasks would come again as new items.
            FromSource(src).Tick(src + "/team").Into("/sites/lists" + name).Options(false, 2)
                .Lists(new ListRule("basetype", "Eq", "DocumentLibrary"), new ListRule("title", "Eq", "Tasks", "And")).Copy();
            // Still two items, the same two the first copy kept.
            Assert.Equal(2, team.Lists["Tasks"].ItemCount);
        }

        [Fact]
        public void VersioningChoiceAddsVersionsOrNewItemsOnACopyAgain()
        {
            string src = Source();
            SPSite dest = Portal.WebApplication.Sites.Add("/sites/vers" + name, "Versions", "", 1033, "STS#0", "STANDIN\\administrator", null, null);
            // The first copy, set to New version, brings all three tasks into a new team web.
            FromSource(src).Tick(src + "/team").Into("/sites/vers" + name).Options(false, 1).Copy();
            SPList tasks = dest.RootWeb.Webs["team"].Lists["Tasks"];
            Assert.Equal(3, tasks.ItemCount);
            FromSource(src).Tick(src + "/team").Into("/sites/vers" + name).Options(false, 1).Copy();  // new version of the existing items
            Assert.Equal(3, tasks.ItemCount);
            FromSource(src).Tick(src + "/team").Into("/sites/vers" + name).Options(false, 2).Copy();  // new items
            // New item adds the three tasks again beside the existing three: 3 + 3 = 6.
            Assert.Equal(6, tasks.ItemCount);
        }

        [Fact]
        public void CreateContentDatabaseAddsADatabaseWithTheGivenLimits()
        {
            SPWebApplication app = Portal.WebApplication;
            // The warning and maximum site counts are passed as text and must be stored unchanged.
            Farm.Open<ContentDatabasePage>(Layouts + "CreateContentDatabase.aspx").Create(app.Id.ToString(), "WSS_Content_" + name, 1500, 3000);
            SPContentDatabase db = app.ContentDatabases.Cast<SPContentDatabase>().Single(d => d.Name == "WSS_Content_" + name);
            Assert.Equal(1500, db.WarningSiteCount);
            Assert.Equal(3000, db.MaximumSiteCount);
            // The same page is opened again with an empty name. It must not create a nameless
            // database.
            Farm.Open<ContentDatabasePage>(Layouts + "CreateContentDatabase.aspx").Create(app.Id.ToString(), "", 1500, 3000);
            Assert.DoesNotContain(app.ContentDatabases.Cast<SPContentDatabase>(), d => d.Name == "");
            Assert.Contains("<h1>Error</h1>", HttpContext.Current.Response.Output.ToString());  // the failure is shown, not passed over
        }

        [Fact]
        public void CreateNewWebApplicationMakesOneOnAFreePortWithTheManagedAccountAndADatabase()
        {
            var page = Farm.Open<WebApplicationPage>(Layouts + "CreateNewWebApplication.aspx");
            // Page_Load fills the service-account list and proposes a port before Create uses
            // them.
            page.Load();
            Assert.Contains(page.Accounts, v => v == "STANDIN\\administrator");
            page.Create();
            // The new web application is named "SharePoint - " followed by the proposed port, and
            // the assertions below look it up by that name.
            SPWebApplication app = SPWebService.ContentService.WebApplications["SharePoint - " + page.Port];
            Assert.Equal(int.Parse(page.Port), new Uri(app.Url).Port);
            Assert.Equal("SharePoint - " + page.Port, app.ApplicationPoolName);
            // Exactly one content database is created, named with the WSS_Content_ prefix.
            Assert.StartsWith("WSS_Content_", app.ContentDatabases.Cast<SPContentDatabase>().Single().Name);
            // Made through the host on the port the page proposes, it is served there at once (no site collection yet: not found).
            string url = Host.Web + Layouts + "CreateNewWebApplication.aspx";
            // The first request fetches the page's form through the host, and the button field is
            // set so the next request posts it.
            Dictionary<string, string> form = Host.Send(url, "STANDIN\\administrator").Form(new Dictionary<string, string> { { "btnCreate", "OK" } });
            // The post ends in a 302 redirect.
            Assert.Equal(302, Host.Send(url, "STANDIN\\administrator", form).Status);
            // form["txtPortNumber"] is the port proposed in that form. The new application answers
            // there at once, with a 404 because it has no site collection yet.
            Assert.Equal(404, Host.Send("http://127.0.0.1:" + form["txtPortNumber"] + "/").Status);
        }
    }
}
