// Tests of the taxonomy pages: term groups, term sets and terms made and edited through their postbacks, term set import, and the
// term store management page's delete, copy/move and paste, and export, driven after its first load.
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Taxonomy;
using Microsoft.SharePoint.WebControls;
using SPOrganizer.Layouts.sporganizer;
using Xunit;
using Group = Microsoft.SharePoint.Taxonomy.Group;

namespace SPOrganizer.Tests
{
    /// <summary>termstoremanagement with the controls its .aspx declares.</summary>
    public sealed class TermStorePage : termstoremanagement
    {
        /// <summary>
        /// Each field the .aspx would declare is filled here, because the page is built directly
        /// and not parsed from markup; without these assignments the fields stay null when the
        /// inherited handlers run.
        /// </summary>
        public TermStorePage()
        {
            lictbar = new UserControl(); licenseHyperLinkButton = new SPLinkButton(); emptygridview = new EncodedLiteral();
            // TreeView joins node values with this separator when it builds a node's ValuePath.
            TreeView1 = new TreeView { PathSeparator = '/' };
            // There is one grid per level, in the order groups, term sets, terms. The argument is
            // used twice: as the ID of each row's checkbox and to pick the bound name column.
            SPGridView1 = Grid("chkdelete"); SPGridView2 = Grid("chkTermSet"); SPGridView3 = Grid("chkTerm");
        }
        public TreeView Tree { get { return TreeView1; } }
        /// <summary>
        /// This hides the base page's Site and returns the site of the current context, so a test
        /// can open a TaxonomySession on the same site the page works on.
        /// </summary>
        public new SPSite Site { get { return SPContext.Current.Site; } }
        /// <summary>
        /// Index 0 is the group grid, 1 the term set grid and 2 the term grid, so a test can read
        /// each level's rows by position.
        /// </summary>
        public SPGridView[] Grids { get { return new[] { SPGridView1, SPGridView2, SPGridView3 }; } }

        /// <summary>Selects the node at this path of names (store first), as a click on it does.</summary>
        public void Select(params string[] names)
        {
            // The tree is walked by node text, one level per name, starting at the roots. Single
            // throws when a level has no node of that name or has two of them. A call with no
            // names leaves node null and fails at Select.
            TreeNodeCollection nodes = TreeView1.Nodes; TreeNode node = null;
            foreach (string name in names) { node = nodes.Cast<TreeNode>().Single(n => n.Text == name); nodes = node.ChildNodes; }
            // Selecting a node in code raises no event, so the handler is called directly
            // afterwards, as a click's postback would call it.
            node.Select();
            TreeView1_OnSelectedNodeChanged(TreeView1, EventArgs.Empty);
        }

        /// <summary>Ticks the rows of the shown grid whose first text column is one of these names.</summary>
        public void Tick(params string[] names)
        {
            // Only visible grids are touched. Every row is set, not just the named ones, so a row
            // whose name is not passed is unticked. Single relies on Box putting exactly one
            // checkbox in the first cell.
            foreach (SPGridView grid in Grids.Where(g => g.Visible))
                foreach (GridViewRow row in grid.Rows) row.Cells[0].Controls.OfType<CheckBox>().Single().Checked = names.Contains(row.Cells[1].Text);
        }
        /// <summary>
        /// Each of these calls its button's handler directly, with the page as sender, just as the
        /// button's postback would.
        /// </summary>
        public void Delete() { btnDelete_Click(this, EventArgs.Empty); }
        public void Copy() { btnCopy_OnClick(this, EventArgs.Empty); }
        public void Move() { btnMove_OnClick(this, EventArgs.Empty); }
        public void Paste() { btnPaste_OnClick(this, EventArgs.Empty); }
        public void Export() { lnkExportTerm_OnClick(this, EventArgs.Empty); }
        /// <summary>
        /// A test reads the alert as shown when a startup script was registered under this page
        /// type and the ALERTMSGHEADER key.
        /// </summary>
        public bool Alerted { get { return ClientScript.IsStartupScriptRegistered(GetType(), Constants.ALERTMSGHEADER); } }

        /// <summary>
        /// Builds a grid keyed by TaggingID, with a checkbox template in cell 0 and a name in cell
        /// 1. For example, "chkTermSet" binds TermSetName, and any argument other than the two
        /// named ones binds TermName.
        /// </summary>
        static SPGridView Grid(string box)
        {
            var grid = new SPGridView { AutoGenerateColumns = false, DataKeyNames = new[] { "TaggingID" } };
            grid.Columns.Add(new TemplateField { ItemTemplate = new Box(box) });
            grid.Columns.Add(new BoundField { DataField = box == "chkdelete" ? "GroupName" : box == "chkTermSet" ? "TermSetName" : "TermName" });
            return grid;
        }
        /// <summary>
        /// The template adds one checkbox, with the given ID, to each row it is instantiated in.
        /// </summary>
        sealed class Box : ITemplate
        {
            readonly string id;
            public Box(string id) { this.id = id; }
            public void InstantiateIn(Control container) { container.Controls.Add(new CheckBox { ID = id }); }
        }
    }

    /// <summary>
    /// The tests work in two ways. Through Host they post forms over HTTP and read the redirect.
    /// Through Farm they drive the term store page in process.
    /// </summary>
    public class TaxonomyTests : IClassFixture<Host>, IClassFixture<Farm>
    {
        /// <summary>
        /// These two ids are joined into the query strings the edit and import pages read.
        /// </summary>
        const string Store = "7c1d3b0e-2f1a-4b55-9c52-0d5e4f1a2b30", Corporate = "a3f0c2d4-5b6e-4f70-8a91-b2c3d4e5f601";
        /// <summary>
        /// Pages are requested under _layouts/15, but a successful postback is expected to redirect
        /// to Done, whose path has no 15 segment.
        /// </summary>
        static readonly string Pages = Host.Web + "/_layouts/15/sporganizer/";
        static readonly string Done = Host.Web + "/_layouts/sporganizer/termstoremanagement.aspx";

        /// <summary>
        /// Resubmits an earlier reply's form with the given fields changed, as a postback from that
        /// reply would. The tests then read the redirect from the Location of the result.
        /// </summary>
        static Reply Post(string url, Reply page, Dictionary<string, string> changes) { return Host.Send(url, null, page.Form(changes)); }
        /// <summary>
        /// Builds a grid field's posted name. Data rows start at ctl02, so row 0 gives
        /// "SPGridView1$ctl02$GroupName" and row 1 gives ctl03.
        /// </summary>
        static string Row(int row, string control) { return "SPGridView1$ctl" + (row + 2).ToString("00") + "$" + control; }
        /// <summary>
        /// Returns null when the form carries no such field. The tests read that both as the end of
        /// the rows and as an unticked box.
        /// </summary>
        static string Value(Reply page, int row, string control) { string v; return page.Form(new Dictionary<string, string>()).TryGetValue(Row(row, control), out v) ? v : null; }
        /// <summary>
        /// Finds the 36-character id in the value of the option whose text is exactly this name.
        /// When nothing matches, the failed match gives an empty string; when two options share the
        /// text, the first is taken.
        /// </summary>
        static string Id(Reply page, string text) { return Regex.Match(page.Body, "value=\"([0-9a-f-]{36})\">" + Regex.Escape(text) + "<").Groups[1].Value; }
        /// <summary>
        /// Collects the text of every option on the page, across all dropdowns, HTML-decoded. The
        /// pattern stops at the first '&lt;', so markup inside an option would cut the text short.
        /// </summary>
        static List<string> Options(Reply page) { return Regex.Matches(page.Body, "<option[^>]*>([^<]*)<").Cast<Match>().Select(m => HttpUtility.HtmlDecode(m.Groups[1].Value)).ToList(); }

        /// <summary>The activity log of the host's service application (action, object, remarks, status), as ActivityLog.aspx shows it.</summary>
        static List<string> Audit()
        {
            // The host's SQL Server stand-in listens on the fourth of its ports.
            int sql = ((int[])typeof(Host).GetField("Ports", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null))[3];
            // Opens the database on that port and reads every row of ActivityLogs, so each call
            // sees all entries written so far.
            using (var connection = new SqlConnection("Data Source=127.0.0.1," + sql + ";Initial Catalog=Pages;User ID=sa;Password=standin"))
            using (var command = new SqlCommand("SELECT ActionName, ObjectName, Remarks, Status FROM ActivityLogs", connection))
            {
                connection.Open();
                var entries = new List<string>();
                // Each row becomes "action|object|remarks|status". A NULL column reads as DBNull,
                // whose text is empty, so an entry with no object name begins "Taxonomy Groups||".
                using (SqlDataReader reader = command.ExecuteReader()) while (reader.Read()) entries.Add(string.Join("|", Enumerable.Range(0, 4).Select(i => reader[i])));
                return entries;
            }
        }

        /// <summary>Creates a group through AddTaxonomyGroups (one ticked row) and returns its id.</summary>
        static string NewGroup(string name)
        {
            // The form is fetched first, so its state can be posted back with row 0 ticked and
            // named.
            string url = Pages + "AddTaxonomyGroups.aspx";
            Assert.Equal(Done, Post(url, Host.Send(url), new Dictionary<string, string> { { Row(0, "SelectColumn"), "on" }, { Row(0, "GroupName"), name }, { "btnCreateTaxGroup", "Create" } }).Location);
            // The new group's id is read from the group dropdown on AddTerms. If the group was not
            // created, this returns an empty string.
            return Id(Host.Send(Pages + "AddTerms.aspx"), name);
        }

        [Fact]
        public void AddRowKeepsWhatWasTypedAndOnlyTickedGroupsAreCreated()
        {
            string url = Pages + "AddTaxonomyGroups.aspx";
            // This first postback clicks Add Row with row 0 filled in but not ticked, so nothing
            // is created yet.
            Reply page = Post(url, Host.Send(url), new Dictionary<string, string>
            {
                { Row(0, "GroupName"), "Finance" }, { Row(0, "GroupDescription"), "Money matters" }, { Row(0, "TaxonomyManagerName"), "STANDIN\\alice" },
                { Row(0, "TaxonomyContributor"), "STANDIN\\bob;STANDIN\\carol" }, { "btnAddNewRow", "Add Row" },
            });
            // The snapshot taken before the rebind is restored into the first row; the new row is blank.
            Assert.Equal("Money matters", Value(page, 0, "GroupDescription"));
            // Both contributor logins must survive the rebind exactly as typed, semicolon
            // included.
            Assert.Equal("STANDIN\\bob;STANDIN\\carol", Value(page, 0, "TaxonomyContributor"));
            Assert.Equal("", Value(page, 1, "GroupName"));
            // This posts from the two-row reply. Row 0 keeps its earlier values and is ticked,
            // while row 1 is named but not ticked, so only row 0 should become a group.
            Assert.Equal(Done, Post(url, page, new Dictionary<string, string> { { Row(0, "SelectColumn"), "on" }, { Row(1, "GroupName"), "Unticked" }, { "btnCreateTaxGroup", "Create" } }).Location);
            // A ticked blank name is refused by the store, and the row's failure is audited.
            Post(url, Host.Send(url), new Dictionary<string, string> { { Row(0, "SelectColumn"), "on" }, { Row(0, "GroupName"), "   " }, { "btnCreateTaxGroup", "Create" } });
            // The entry is matched by its empty object name and its closing text, because a blank
            // name leaves no object to log.
            Assert.Contains(Audit(), e => e.StartsWith("Taxonomy Groups||") && e.EndsWith("The group name cannot be empty."));

            Reply edit = Host.Send(Pages + "EditTaxonomyGroups.aspx?MMSGroupTypeFirstSelected=" + Store);
            // Reads group names row by row until the first missing field. The cap of 50 only
            // bounds the scan.
            List<string> groups = Enumerable.Range(0, 50).Select(r => Value(edit, r, "txtGroupName")).TakeWhile(n => n != null).ToList();
            Assert.DoesNotContain("Unticked", groups);
            Assert.DoesNotContain("", groups);
            // The typed manager login comes back on the edit page as a Windows claim with a
            // trailing semicolon, e.g. "STANDIN\x" becomes "i:0#.w|STANDIN\x;".
            Assert.Equal("i:0#.w|STANDIN\\alice;", Value(edit, groups.IndexOf("Finance"), "txtMembers"));
            Assert.Equal("i:0#.w|STANDIN\\bob;i:0#.w|STANDIN\\carol;", Value(edit, groups.IndexOf("Finance"), "txtContributors"));
            Assert.Contains("Taxonomy Groups|Finance|Success|Term group created.", Audit());
        }

        [Fact]
        public void EditGroupsSavesTheTickedRows()
        {
            NewGroup("Legal");
            string url = Pages + "EditTaxonomyGroups.aspx?MMSGroupTypeFirstSelected=" + Store;
            Reply page = Host.Send(url);
            // First throws if the group is not among the first ten rows.
            int row = Enumerable.Range(0, 10).First(r => Value(page, r, "txtGroupName") == "Legal");
            // Only this row is ticked. The reply's form carries the other rows unchanged.
            Assert.Equal(Done, Post(url, page, new Dictionary<string, string>
            {
                { Row(row, "cbSelectTermToEditGroups"), "on" }, { Row(row, "txtGroupName"), "Legal Affairs" }, { Row(row, "txtGroupDescription"), "Contracts and law" },
                { Row(row, "txtMembers"), "STANDIN\\carol" }, { "btnEditGroup", "Save" },
            }).Location);
            // The same row index is read again, so this assumes the renamed group keeps its
            // position in the list.
            page = Host.Send(url);
            Assert.Equal("Contracts and law", Value(page, row, "txtGroupDescription"));
            Assert.Equal("i:0#.w|STANDIN\\carol;", Value(page, row, "txtMembers"));
            // Each page writes its own order of values into the four columns, so the expected
            // strings follow that order and not the column names.
            Assert.Contains("Edit MMS|Legal Affairs|Successfull operation.|MMS has been edited.", Audit());
        }

        [Fact]
        public void TermSetsAreMadeInTheChosenGroupAndEditedThere()
        {
            // A fresh group is used so the term set has a known place to be made in.
            string group = NewGroup("Budgets"), url = Pages + "AddTaxonomyTermSets.aspx";
            // Setting __EVENTTARGET to the store dropdown acts as its auto-postback, which fills
            // the group dropdown of row 0.
            Reply page = Post(url, Host.Send(url), new Dictionary<string, string> { { "__EVENTTARGET", Row(0, "drpTermStoreName") } });  // store → groups
            Assert.Contains("Budgets", Options(page));
            // The group is chosen by its id as the option value. A null for the tag box stands for
            // an unticked box, and the edit page is then expected to show that box absent.
            Assert.Equal(Done, Post(url, page, new Dictionary<string, string>
            {
                { Row(0, "chkSelection"), "on" }, { Row(0, "txtTermSetName"), "Cost Lines" }, { Row(0, "drpGroupName"), group }, { Row(0, "txtDescription"), "Lines" },
                { Row(0, "txtOwners"), "STANDIN\\alice" }, { Row(0, "txtStakeholders"), "STANDIN\\bob;STANDIN\\carol" }, { Row(0, "rbTermSet"), "Open" },
                { Row(0, "chkAvailableTag"), null }, { "btnCreateTermSet", "Create" },
            }).Location);

            // The smd parameter joins the store id and the group id with '|'.
            string edit = Pages + "EditTermSets.aspx?smd=" + Store + "|" + group;
            page = Host.Send(edit);
            // The six fields of row 0 are compared in this order. Owners and stakeholders come
            // back as claims; only the stakeholder list keeps a trailing semicolon.
            Assert.Equal(new[] { "Cost Lines", "Lines", "i:0#.w|STANDIN\\alice", "i:0#.w|STANDIN\\bob;i:0#.w|STANDIN\\carol;", "Open", null },
                new[] { "txtName", "txtDescription", "txtOwner", "txtStakeholders", "rdbSubmission", "chkTags" }.Select(c => Value(page, 0, c)));
            // The set is ticked, renamed and closed, and its tag box is now ticked.
            Assert.Equal(Done, Post(edit, page, new Dictionary<string, string>
                { { Row(0, "chkTerm"), "on" }, { Row(0, "txtName"), "Cost Centres" }, { Row(0, "rdbSubmission"), "Closed" }, { Row(0, "chkTags"), "on" }, { "btnEditGroup", "Save" } }).Location);
            page = Host.Send(edit);
            Assert.Equal(new[] { "Cost Centres", "Closed", "on" }, new[] { "txtName", "rdbSubmission", "chkTags" }.Select(c => Value(page, 0, c)));
            // For creation the last column holds a single space.
            Assert.Contains("Add Taxonomy Term Sets|Cost Lines|Success| ", Audit());
            Assert.Contains("Edit Term Sets|Cost Centres|Success|Term set updated.", Audit());
            // A group with no term sets shows its error.
            Assert.Contains("The selected group has no term sets to edit.", Host.Send(Pages + "EditTermSets.aspx?smd=" + Store + "|" + NewGroup("Empty")).Body);
        }

        [Fact]
        public void TermsAreMadeAtTheRootOrUnderAParentAndEdited()
        {
            string url = Pages + "AddTerms.aspx";
            // On first load the dropdowns cascade from store to group to term set to terms, taking
            // the first of each, so a term of the first set is already offered.
            Reply first = Host.Send(url);
            Assert.Contains("Berlin", Options(first));  // store → group → term set → terms of the first ones
            // This posts from the first reply and raises the group dropdown's postback with the
            // new group chosen.
            Reply page = Post(url, first, new Dictionary<string, string> { { Row(0, "drpGroup"), NewGroup("Regions") }, { "__EVENTTARGET", Row(0, "drpGroup") } });
            Assert.DoesNotContain("Locations", Options(page));  // the new group has no term sets
            // This posts from the first reply again, so the group change above is discarded and
            // the default term set stays in use.
            page = Post(url, first, new Dictionary<string, string> { { Row(0, "txtTermLabel"), "Asia" }, { Row(0, "txtDescription"), "Asian offices" }, { "btnAddNewRow", "Add Row" } });
            Assert.Equal("Asian offices", Value(page, 0, "txtDescription"));
            // Row 1's radio list is switched to Child; "$1" addresses that list's second item as
            // the event target.
            page = Post(url, page, new Dictionary<string, string> { { Row(1, "rdbRootTerm"), "Child" }, { "__EVENTTARGET", Row(1, "rdbRootTerm") + "$1" } });
            // The parent term dropdown of row 1 must not render with ASP.NET's disabled class once
            // Child is chosen.
            Assert.DoesNotContain("SPGridView1_ctl03_drpTerm_1\" class=\"aspNetDisabled", page.Body);  // a child term's parent can be chosen
            // Both rows are ticked. Row 0 stays a root term, and row 1 is created under the option
            // named Europe and left untagged.
            Assert.Equal(Done, Post(url, page, new Dictionary<string, string>
            {
                { Row(0, "chkEnableTerm"), "on" }, { Row(1, "chkEnableTerm"), "on" }, { Row(1, "txtTermLabel"), "Porto" }, { Row(1, "drpTerm"), Id(page, "Europe") },
                { Row(1, "chkAvailableForTagging"), null }, { "btnCreateTermSet", "Create" },
            }).Location);

            // taxonomyId joins the store, group and term set ids with "::". Appending a term id,
            // as below, lists that term's children instead.
            string locations = Pages + "EditTerms.aspx?taxonomyId=" + Store + "::" + Corporate + "::b4e1d3c5-6a7f-4081-9b02-c3d4e5f60712";
            page = Host.Send(locations);
            int asia = Enumerable.Range(0, 5).First(r => Value(page, r, "txtName") == "Asia");
            Assert.Equal("Asian offices", Value(page, asia, "txtDescription"));
            Reply europe = Host.Send(locations + "::" + Id(first, "Europe"));
            // Children are expected in this order, with the new term after the two already there.
            Assert.Equal(new[] { "Berlin", "Lisbon", "Porto" }, Enumerable.Range(0, 3).Select(r => Value(europe, r, "txtName")));
            Assert.Null(Value(europe, 2, "chkIsAvailable"));
            // The name is posted with spaces around it, and the reread expects it trimmed.
            Assert.Equal(Done, Post(locations, page, new Dictionary<string, string>
                { { Row(asia, "storedSelectedRows"), "on" }, { Row(asia, "txtName"), " Asia Pacific " }, { Row(asia, "txtDescription"), "APAC" }, { "btnEditTerms", "Save" } }).Location);
            Assert.Equal(new[] { "Asia Pacific", "APAC" }, new[] { "txtName", "txtDescription" }.Select(c => Value(Host.Send(locations), asia, c)));
            Assert.Contains("Add Terms|Porto|Success|Term created.", Audit());
            Assert.Contains("Edit Terms|Asia Pacific|Success|Term updated.", Audit());
        }

        [Fact]
        public void ImportMakesATermSetFromItsFileAndReportsAMalformedOne()
        {
            // The entity parameter names the store and the group the term set is imported into.
            string group = NewGroup("Imported"), url = Pages + "ImportTermSet.aspx?entity=" + Store + "|" + group;
            // The CSV has a header row and three term rows. The first row also carries the set's
            // name and description, the second nests a term under the first, and the third adds
            // another top-level term.
            Assert.Equal(Done, Upload(url, "costs.csv", "\"Term Set Name\",\"Term Set Description\",\"LCID\",\"Available for Tagging\",\"Term Description\",\"Level 1 Term\",\"Level 2 Term\"\r\n" +
                "\"Cost Centres\",\"Where costs go\",,TRUE,\"Head office\",\"HQ\",\r\n,,,TRUE,\"IT costs\",\"HQ\",\"IT\"\r\n,,,TRUE,,\"Branches\",\r\n"));
            // The file of another kind still redirects to Done; its failure shows only in the
            // activity log.
            Assert.Equal(Done, Upload(url, "notes.txt", "just some notes\r\n"));
            Reply page = Host.Send(Pages + "EditTermSets.aspx?smd=" + Store + "|" + group);
            Assert.Equal(new[] { "Cost Centres", "Where costs go" }, new[] { "txtName", "txtDescription" }.Select(c => Value(page, 0, c)));
            // A missing row 1 means exactly one term set was made in the group.
            Assert.Null(Value(page, 1, "txtName"));
            List<string> audit = Audit();
            Assert.Contains("Import Term Set|costs.csv|Term set imported.|Success", audit);
            // Only the start of the remark is matched, and the status column must read Failed.
            Assert.Contains(audit, e => e.StartsWith("Import Term Set|notes.txt|The file is not a term set import file") && e.EndsWith("|Failed"));
        }

        static string Upload(string url, string name, string content)
        {
            // The page is fetched first, for the hidden fields that must go back with the upload.
            Reply page = Host.Send(url);
            // The multipart body is built by hand: each hidden field and the Import button as a
            // part, then the file as importsheet, then the closing boundary. The fixed boundary
            // must not appear in the file content, and every file is sent as text/csv.
            string boundary = "----taxonomy", body = string.Concat(page.Hidden.Concat(new[] { new KeyValuePair<string, string>("btnImport", "Import") })
                .Select(f => "--" + boundary + "\r\nContent-Disposition: form-data; name=\"" + f.Key + "\"\r\n\r\n" + f.Value + "\r\n"))
                + "--" + boundary + "\r\nContent-Disposition: form-data; name=\"importsheet\"; filename=\"" + name + "\"\r\nContent-Type: text/csv\r\n\r\n" + content + "\r\n--" + boundary + "--\r\n";
            var request = (HttpWebRequest)WebRequest.Create(url);
            // Redirects are not followed, so the reply's own Location header is returned.
            // GetResponse throws on an error status.
            request.Method = "POST"; request.AllowAutoRedirect = false; request.ContentType = "multipart/form-data; boundary=" + boundary;
            byte[] bytes = Encoding.UTF8.GetBytes(body);
            using (Stream stream = request.GetRequestStream()) stream.Write(bytes, 0, bytes.Length);
            using (var response = (HttpWebResponse)request.GetResponse()) return response.Headers["Location"];
        }

        [Fact]
        public void TermStorePageDeletesCopiesMovesAndPastesOnlyOntoItsOwnKind()
        {
            // The groups, term sets and terms are made directly in the first term store, outside
            // the page, so each page action can be checked against the store.
            TermStore store = new TaxonomySession(Open().Site).TermStores[0];
            Group archive = store.CreateGroup("Archive"), target = store.CreateGroup("Target");
            TermSet old = archive.CreateTermSet("Old"), kept = archive.CreateTermSet("Kept");
            // This owner and stakeholder are set so the copy can later be checked to carry its
            // owner across.
            kept.Owner = "STANDIN\\alice"; kept.AddStakeholder("STANDIN\\bob");
            // The nested term has a description in LCID 1033, so a paste can be checked to copy
            // terms at depth.
            old.CreateTerm("Gone", 1033); kept.CreateTerm("Parent", 1033).CreateTerm("Child", 1033).SetDescription("deep", 1033);

            TermStorePage page = Open();
            // Subset takes the superset first, so this checks that all three group names are among
            // the grid's rows.
            Assert.Subset(new HashSet<string>(page.Grids[0].Rows.Cast<GridViewRow>().Select(r => r.Cells[1].Text)), new HashSet<string> { "Archive", "Corporate", "Target" });
            page.Select("Managed Metadata Service", "Archive");
            // Selecting a group must show the term set grid.
            Assert.True(page.Grids[1].Visible);
            page.Tick("Old");
            page.Delete();
            // Only the ticked set is deleted; the other remains.
            Assert.Equal(new[] { "Kept" }, archive.TermSets.Select(s => s.Name));

            // Copy a term set, then paste it onto a store (another kind): refused with an alert; onto a group: copied with its terms.
            page = Open();
            page.Select("Managed Metadata Service", "Archive");
            page.Tick("Kept");
            page.Copy();
            // Copying writes a script that opens the window named "custWnd".
            Assert.Contains(page.Controls.OfType<LiteralControl>(), c => c.Text.Contains("radopen(null, \"custWnd\")"));
            page.Select("Managed Metadata Service");
            // Pasting a term set onto a store node must be refused with an alert.
            page.Paste();
            Assert.True(page.Alerted);
            page.Select("Managed Metadata Service", "Target");
            page.Paste();
            // The indexers throw if the copied set, or either term, is missing.
            Term copied = target.TermSets["Kept"].Terms["Parent"].Terms["Child"];
            Assert.Equal("deep", copied.GetDescription(1033));
            // The owner comes back as a claim.
            Assert.Equal("i:0#.w|STANDIN\\alice", target.TermSets["Kept"].Owner);
            Assert.NotNull(archive.TermSets["Kept"]);  // a copy leaves the source

            // Move a term under another term set: it leaves its old place.
            page = Open();
            // Selecting a term set shows its terms, which can then be ticked for a move.
            page.Select("Managed Metadata Service", "Archive", "Kept");
            page.Tick("Parent");
            page.Move();
            page.Select("Managed Metadata Service", "Corporate", "Document Types");
            page.Paste();
            // Moving empties the source set, unlike the copy above.
            Assert.Equal(0, archive.TermSets["Kept"].Terms.Count);
            // The target term set is looked up by id, and the moved term keeps its child and that
            // child's description.
            Assert.Equal("deep", store.GetTermSet(new Guid("c5f2e4d6-7b80-4192-8c13-d4e5f6071823")).Terms["Parent"].Terms["Child"].GetDescription(1033));
            // The delete done at the start of this test must appear in the service's log.
            Assert.Contains(Farm.Proxy.GetActivityLogEntries("All Actions", ""), e => e.ObjectName == "Old");
        }

        [Fact]
        public void TermStorePageExportsStoresGroupsAndTermSetsButNotTermsOrEmptyNodes()
        {
            TermStorePage page = Open();
            // An export with a term selected must alert and not export.
            page.Select("Managed Metadata Service", "Corporate", "Locations", "Europe");
            page.Export();
            Assert.True(page.Alerted);  // a term
            // The empty group is created after the first Open, so the page is reopened to see it
            // in the tree.
            new TaxonomySession(page.Site).TermStores[0].CreateGroup("Nothing");
            page = Open();
            page.Select("Managed Metadata Service", "Nothing");
            page.Export();
            Assert.True(page.Alerted);  // a node with nothing under it
            page = Open();
            page.Select("Managed Metadata Service", "Corporate");
            page.Export();
            // A group that has term sets exports without an alert and answers with a zip content
            // type.
            Assert.False(page.Alerted);
            Assert.Equal("application/zip", page.Response.ContentType);
        }

        /// <summary>The page as its first load leaves it (behind the licence gate): the tree filled and the store's groups listed.</summary>
        static TermStorePage Open()
        {
            // Farm.Open makes the page for this URL. The two population calls then stand in for
            // the first load, filling the tree before listing the store's groups.
            TermStorePage page = Farm.Open<TermStorePage>("/_layouts/15/sporganizer/termstoremanagement.aspx");
            page.PopulateTaxTree();
            page.pageloadpopulate();
            return page;
        }
    }
}
