// Tests of the users pages: migrating users between groups, saving a directory query, listing and removing the users it returns; and their rules.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml.Serialization;
using DORNEMEX.Service.Entities;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.WebControls;
using SharePoint.Host;
using SPOrganizer.Common.Model;
using SPOrganizer.Layouts.sporganizer;
using Xunit;

namespace SPOrganizer.Tests
{
    /// <summary>The directory stand-in (stubs/Directory/slapd.sh) on a test port with a data folder of its own.</summary>
    public sealed class DomainController : IDisposable
    {
        /// <summary>
        /// One free port is taken once per test process and held for as long as the process runs.
        /// </summary>
        public static readonly string Server = "127.0.0.1:" + Farm.FreePorts(1)[0];
        public const string User = "cn=administrator,ou=Users,dc=standin,dc=local", Password = "password";
        /// <summary>
        /// The data folder is named after the process id, so two test processes never share one.
        /// </summary>
        static readonly string Data = Path.Combine(Path.GetTempPath(), "ldap-standin-tests-" + Process.GetCurrentProcess().Id);

        /// <summary>
        /// The fixture fails unless the start script exits with 0.
        /// </summary>
        public DomainController() { Assert.Equal(0, Run("start")); }

        static int Run(string verb)
        {
            // The script runs under sh with the verb as its argument. It gets its port and data
            // folder through environment variables, and the call waits for it to exit.
            var start = new ProcessStartInfo("sh", "\"" + Path.Combine(FarmBoot.RepoRoot, "stubs/Directory/slapd.sh") + "\" " + verb) { UseShellExecute = false };
            // The port is the part of Server after the colon.
            start.EnvironmentVariables["LDAP_STANDIN_PORT"] = Server.Split(':')[1];
            start.EnvironmentVariables["LDAP_STANDIN_DATA"] = Data;
            using (Process process = Process.Start(start)) { process.WaitForExit(); return process.ExitCode; }
        }

        /// <summary>
        /// Builds a query for the option against this server as the administrator. The password can
        /// be overridden so a test can pass a wrong one.
        /// </summary>
        public static ActiveDirectoryDetail Query(ADQueryOptions option, string password = Password)
        {
            return new ActiveDirectoryDetail(option) { DomainControllerName = Server, Username = User, Password = password };
        }

        public void Dispose()
        {
            // The directory is stopped before its data folder is deleted. An IOException during
            // the delete is ignored; any other exception propagates.
            Run("stop");
            try { Directory.Delete(Data, true); } catch (IOException) { }
        }
    }

    // The pages with the controls their .aspx declares, in the state the first load leaves them (which the licence gate stops here).

    public sealed class UserMigrationPage : UserMigration
    {
        public UserMigrationPage()
        {
            // The fields are filled in place of the .aspx markup.
            drpsrcgrup = new DropDownList(); drpdestgrup = new DropDownList(); chkboxusers = new InputFormCheckBoxList();
            chkselectall = new CheckBox(); rdbmove = new RadioButton(); rdbcopy = new RadioButton();
            // Both dropdowns list every site group of the current web. Items.Add with a string
            // sets text and value alike, so a group name can serve as SelectedValue.
            foreach (SPGroup group in SPContext.Current.Web.SiteGroups) { drpsrcgrup.Items.Add(group.Name); drpdestgrup.Items.Add(group.Name); }
        }
        public List<string> Listed { get { return chkboxusers.Items.Cast<ListItem>().Select(i => i.Text).ToList(); } }

        /// <summary>Source and destination chosen; choosing the source lists its users.</summary>
        public void Choose(string source, string destination)
        {
            drpsrcgrup.SelectedValue = source;
            drpdestgrup.SelectedValue = destination;
            // The source handler is called directly, as the dropdown's postback would call it; it
            // fills the checkbox list that Listed reads.
            drpsrcgrup_CheckedChanged(drpsrcgrup, EventArgs.Empty);
        }

        public void Migrate(bool move, params string[] logins)
        {
            // Items are selected by their text matching a login, and every other item is cleared.
            foreach (ListItem item in chkboxusers.Items) item.Selected = logins.Contains(item.Text);
            // The two radios are set as a pair, so exactly one of move and copy is checked.
            rdbmove.Checked = move;
            rdbcopy.Checked = !move;
            btnMigrate_Click(btnOK, EventArgs.Empty);
        }
    }

    public sealed class SelectDomainPage : selectdomainmodified
    {
        public SelectDomainPage()
        {
            // The days box starts at 7, and All Users starts checked, as the first load leaves
            // them.
            txtDCName = new TextBox(); txtUserName = new InputFormTextBox(); txtPassword = new InputFormTextBox(); txtdays = new TextBox { Text = "7" };
            txtfrmdate = new TextBox(); txttodate = new TextBox();
            rdballuser = new RadioButton { Checked = true }; rdbdisableduser = new RadioButton(); rdbDeleteduser = new RadioButton();
            rdblastlogonuser = new RadioButton(); rdbUseraccexpire = new RadioButton();
        }

        public void Save(Func<SelectDomainPage, RadioButton> option)
        {
            // The server and administrator login are typed in.
            txtDCName.Text = DomainController.Server; txtUserName.Text = DomainController.User; txtPassword.Text = DomainController.Password;
            // All Users is cleared first, so only the option chosen next is checked.
            rdballuser.Checked = false;
            option(this).Checked = true;
            btnOK_Click(btnOK, EventArgs.Empty);
        }
        public RadioButton Disabled { get { return rdbdisableduser; } }
        /// <summary>
        /// Reading this property also fills the date range, so Save(p =&gt; p.Expiring) posts those
        /// dates along with the option.
        /// </summary>
        public RadioButton Expiring { get { txtfrmdate.Text = "2030-06-01"; txttodate.Text = "2030-07-01"; return rdbUseraccexpire; } }
    }

    public sealed class UserRemovalPage : userremoval
    {
        public UserRemovalPage()
        {
            CancelLink = new SPLinkButton(); lictbar = new UserControl(); licenseHyperLinkButton = new SPLinkButton();
            // Rows are keyed by ID, and cell 0 holds the checkbox cbResult that Remove finds.
            grdUsers = new SPGridView { AutoGenerateColumns = false, DataKeyNames = new[] { "ID" } };
            grdUsers.Columns.Add(new TemplateField { ItemTemplate = new Tick() });
        }
        /// <summary>
        /// Listed is sorted by logon name and reads the grid's DataSource, so it needs Open to have
        /// bound the grid first.
        /// </summary>
        public List<string> Listed { get { return ((List<SharePointUserDetail>)grdUsers.DataSource).Select(u => u.LogOnName).OrderBy(n => n).ToList(); } }

        /// <summary>
        /// What the first load does behind the licence gate (which, in the test process, waits on the service): the choice saved
        /// under the key is read from the web's properties, the directory is queried with it and the site's users it returns listed.
        /// </summary>
        public void Open(string key)
        {
            // The saved query is XML text kept in the web's properties under the key.
            string saved = new SPWebProperties(SPContext.Current.Web).GetValue(key);
            var query = (ActiveDirectoryDetail)new XmlSerializer(typeof(ActiveDirectoryDetail)).Deserialize(new StringReader(saved));
            // BindGrid is private, so it is found and invoked by reflection with the users the
            // query returns. If no such method exists, GetMethod returns null and the call fails.
            typeof(userremoval).GetMethod("BindGrid", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(this, new object[] { query.GetUsers() });
        }

        public void Remove(params string[] logins)
        {
            var listed = (List<SharePointUserDetail>)grdUsers.DataSource;
            // Each row is matched to its user by row index into the bound list, which assumes the
            // grid shows the list in order and unpaged.
            foreach (GridViewRow row in grdUsers.Rows) ((CheckBox)row.FindControl("cbResult")).Checked = logins.Contains(listed[row.RowIndex].LogOnName);
            btnRemoveuser_Click(this, EventArgs.Empty);
        }

        sealed class Tick : ITemplate { public void InstantiateIn(Control container) { container.Controls.Add(new CheckBox { ID = "cbResult" }); } }
    }

    public class UsersTests : IClassFixture<Farm>, IClassFixture<DomainController>
    {
        const string Layouts = "/_layouts/15/sporganizer/";
        /// <summary>
        /// The portal is the first site of the first web application.
        /// </summary>
        static SPSite Portal { get { return SPWebService.ContentService.WebApplications[0].Sites[0]; } }

        /// <summary>
        /// Members are sorted by login name, so they compare in a fixed order.
        /// </summary>
        static List<string> Members(string group) { return Portal.RootWeb.SiteGroups[group].Users.Cast<SPUser>().Select(u => u.LoginName).OrderBy(n => n).ToList(); }

        [Fact]
        public void UserMigrationCopiesThenMovesTheTickedUsers()
        {
            SPWeb web = Portal.RootWeb;
            // The two groups are made with the administrator as owner.
            web.SiteGroups.Add("Migration Source", web.EnsureUser("STANDIN\\administrator"), null, "");
            web.SiteGroups.Add("Migration Target", web.EnsureUser("STANDIN\\administrator"), null, "");
            foreach (string login in new[] { "STANDIN\\alice", "STANDIN\\bob" }) web.SiteGroups["Migration Source"].AddUser(web.EnsureUser(login));
            // The target's users are copied into a list first, so removing them does not change
            // the collection being enumerated.
            web.SiteGroups["Migration Target"].Users.Cast<SPUser>().ToList().ForEach(u => web.SiteGroups["Migration Target"].RemoveUser(u));

            var page = Farm.Open<UserMigrationPage>(Layouts + "UserMigration.aspx");
            page.Choose("Migration Source", "Migration Target");
            Assert.Equal(new[] { "i:0#.w|STANDIN\\alice", "i:0#.w|STANDIN\\bob" }, page.Listed.OrderBy(n => n));
            // The copy adds the user to the target and keeps them in the source.
            page.Migrate(false, "i:0#.w|STANDIN\\alice");  // copy: alice in both
            Assert.Equal(new[] { "i:0#.w|STANDIN\\alice", "i:0#.w|STANDIN\\bob" }, Members("Migration Source"));
            Assert.Equal(new[] { "i:0#.w|STANDIN\\alice" }, Members("Migration Target"));

            // The page is reopened, so the source list is rebuilt from the groups as they now
            // stand.
            page = Farm.Open<UserMigrationPage>(Layouts + "UserMigration.aspx");
            page.Choose("Migration Source", "Migration Target");
            page.Migrate(true, "i:0#.w|STANDIN\\bob");  // move: bob leaves the source
            Assert.Equal(new[] { "i:0#.w|STANDIN\\alice" }, Members("Migration Source"));
            Assert.Equal(new[] { "i:0#.w|STANDIN\\alice", "i:0#.w|STANDIN\\bob" }, Members("Migration Target"));

            List<ActivityLogs> log = Farm.Proxy.GetActivityLogEntries("All", null);
            // A copy is logged with the source group as old value and the target as new value.
            Assert.Contains(log, a => a.ActionName == "UserMigrateCopy" && a.ObjectName == "i:0#.w|STANDIN\\alice" && a.OldValue == "Migration Source" && a.NewValue == "Migration Target" && a.Status == "Success");
            Assert.Contains(log, a => a.ActionName == "UserMigrateMove" && a.ObjectName == "i:0#.w|STANDIN\\bob" && a.Status == "Success");
        }

        [Fact]
        public void SelectDomainSavesTheChoiceAndGoesToTheRemovalPage()
        {
            var page = Farm.Open<SelectDomainPage>(Layouts + "selectdomainmodified.aspx");
            page.Save(p => p.Expiring);
            // The handler's redirect is read from the current response, which the in-process page
            // writes to.
            string location = HttpContext.Current.Response.RedirectLocation;
            Assert.Contains("/sporganizer/userremoval.aspx?Id=", location);
            // The key is everything after "?Id=", which is four characters long.
            string key = location.Substring(location.IndexOf("?Id=") + 4);
            var saved = (ActiveDirectoryDetail)new XmlSerializer(typeof(ActiveDirectoryDetail)).Deserialize(new StringReader(Portal.RootWeb.Properties[key]));
            Assert.Equal(ADQueryOptions.AccountExpireUser, saved.Option);
            Assert.Equal(new[] { DomainController.Server, DomainController.User, DomainController.Password }, new[] { saved.DomainControllerName, saved.Username, saved.Password });
            // FormDate is the from-date the Expiring property typed in.
            Assert.Equal(new DateTime(2030, 6, 1), saved.FormDate);
            Assert.Contains(Farm.Proxy.GetActivityLogEntries("All", null), a => a.ActionName == global::SPOrganizer.Layouts.sporganizer.Constants.UserRemoveAction && a.Status == "Success");
        }

        [Fact]
        public void UserRemovalListsTheSitesUsersTheSavedQueryReturnsAndRemovesTheTickedOnes()
        {
            var choose = Farm.Open<SelectDomainPage>(Layouts + "selectdomainmodified.aspx");
            choose.Save(p => p.Disabled);
            string location = HttpContext.Current.Response.RedirectLocation;
            var page = Farm.Open<UserRemovalPage>(Layouts + "userremoval.aspx");
            page.Open(location.Substring(location.IndexOf("?Id=") + 4));
            // Only logins that are both returned by the directory and users of the site are
            // listed.
            Assert.Equal(new[] { "i:0#.w|STANDIN\\alice" }, page.Listed);  // dave is disabled too, but no user of the site

            page = Farm.Open<UserRemovalPage>(Layouts + "userremoval.aspx");
            // Save stores the deleted-users query without going through the page.
            page.Open(Save(ADQueryOptions.DeletedUser));
            Assert.Equal(new[] { "i:0#.w|STANDIN\\carol" }, page.Listed);
            page.Remove("i:0#.w|STANDIN\\carol");
            SPWeb web = Portal.RootWeb;
            // The removed login must be gone both from the web's users and from this group.
            Assert.DoesNotContain(web.AllUsers.Cast<SPUser>(), u => u.LoginName == "i:0#.w|STANDIN\\carol");
            Assert.DoesNotContain("i:0#.w|STANDIN\\carol", Members("Portal Visitors"));
            Assert.Contains(Farm.Proxy.GetActivityLogEntries("All", null), a => a.ActionName == global::SPOrganizer.Layouts.sporganizer.Constants.UserListActionUser && a.Status == "Success");
        }

        /// <summary>Saves a query as selectdomainmodified does (serialized into the web's properties) and gives its key.</summary>
        static string Save(ADQueryOptions option)
        {
            // The query is serialized the same way Open reads it back.
            var text = new StringWriter();
            new XmlSerializer(typeof(ActiveDirectoryDetail)).Serialize(text, DomainController.Query(option));
            // A new GUID key keeps each saved query apart from the others.
            string key = Guid.NewGuid().ToString();
            new SPWebProperties(Portal.RootWeb).SetValue(key, text.ToString());
            return key;
        }

        [Fact]
        public void EachOptionHasItsOwnLdapFilterAndTheDirectoryAnswersIt()
        {
            // These are the expected directory names per option, in sorted order.
            var expected = new Dictionary<ADQueryOptions, string[]>
            {
                { ADQueryOptions.DisableUser, new[] { "alice", "dave" } },
                { ADQueryOptions.DeletedUser, new[] { "carol" } },
                { ADQueryOptions.LastLogOnUser, new[] { "bob", "dave" } },  // bob 30 days ago, dave never; 7 days asked
                { ADQueryOptions.AccountExpireUser, new[] { "bob", "dave" } },
                { ADQueryOptions.AllUsers, new[] { "administrator", "alice", "bob", "dave" } },
            };
            foreach (var option in expected)
            {
                ActiveDirectoryDetail query = DomainController.Query(option.Key);
                // The same date range is set on every option.
                query.FormDate = new DateTime(2030, 6, 1);
                query.ToDate = new DateTime(2030, 7, 1);
                Assert.Equal(option.Value, query.GetUsers().Select(u => u.Name).OrderBy(n => n));
            }
            Assert.Contains("(userAccountControl:1.2.840.113556.1.4.803:=2)", DomainController.Query(ADQueryOptions.DisableUser).Query);
            Assert.Contains("(isDeleted=TRUE)", DomainController.Query(ADQueryOptions.DeletedUser).Query);
            // The digits after "lastlogon>=" are read as a file time.
            long cutoff = long.Parse(Regex.Match(DomainController.Query(ADQueryOptions.LastLogOnUser).Query, @"lastlogon>=(\d+)\)").Groups[1].Value);
            // The cutoff must fall within the minute before now minus seven days, which allows for
            // the time between building the query and checking it.
            Assert.InRange(DateTime.FromFileTime(cutoff), DateTime.Now.AddDays(-7).AddMinutes(-1), DateTime.Now.AddDays(-7));
            // The from-date appears in the filter as a file time.
            Assert.Contains("(accountExpires>=" + new DateTime(2030, 6, 1).ToFileTime() + ")",
                new ActiveDirectoryDetail(ADQueryOptions.AccountExpireUser) { FormDate = new DateTime(2030, 6, 1) }.Query);
            Assert.Equal("(&(objectCategory=person)(objectClass=user))", DomainController.Query(ADQueryOptions.AllUsers).Query);

            // The directory asks for the credentials the page passes: a wrong password shows the directory's error.
            Farm.Open<UserRemovalPage>(Layouts + "userremoval.aspx");
            // A wrong password yields no users, and the directory's error text is written to the
            // response.
            Assert.Empty(DomainController.Query(ADQueryOptions.AllUsers, "wrong").GetUsers());
            Assert.Contains("Invalid Credentials", HttpContext.Current.Response.Output.ToString());
        }

        [Fact]
        public void DirectoryUsersAreMatchedToTheSitesUsersBySid()
        {
            // Maps each directory name to its SID. ToDictionary throws if two users share a name.
            Dictionary<string, string> sids = DomainController.Query(ADQueryOptions.AllUsers).GetUsers().ToDictionary(u => u.Name, u => u.SId);
            Assert.Equal("S-1-5-21-1004336348-1177238915-682003330-1101", sids["alice"]);
            // The site user's SID must equal the directory's SID for the same login.
            Assert.Equal(Portal.RootWeb.EnsureUser("STANDIN\\bob").Sid, sids["bob"]);
            // A user of the site named like a directory user, with another SID, is not theirs.
            Portal.RootWeb.EnsureUser("STANDIN\\dave");
            var page = Farm.Open<UserRemovalPage>(Layouts + "userremoval.aspx");
            page.Open(Save(ADQueryOptions.AllUsers));
            Assert.DoesNotContain("i:0#.w|STANDIN\\dave", page.Listed);
            Assert.Contains("i:0#.w|STANDIN\\bob", page.Listed);
        }
    }
}
