// Tests of the pages: the menu, registration, the activity and items logs, site deletion, and the rights the base page checks.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Web.UI;
using System.Web.UI.WebControls;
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
    // The pages with the controls their .aspx declares, driven after the first load: with no valid licence the first load sends the
    // user to the licence page, so the tests take up the state it leaves and raise the handlers a postback raises.

    public sealed class RegistrationPage : registration
    {
        /// <summary>The site collections of the web application listed (as the first load does), one chosen, OK pressed.</summary>
        public void Register(string siteUrl)
        {
            // Lists the URL of every site collection in the page's web application. siteUrl must
            // be one of them.
            drpSiteUrl = new DropDownList();
            foreach (SPSite site in Site.WebApplication.Sites) drpSiteUrl.Items.Add(site.Url);
            drpSiteUrl.SelectedValue = siteUrl;
            btnOk_Click(btnOk, EventArgs.Empty);
        }
    }

    public sealed class ActivityLogPage : ActivityLog
    {
        /// <summary>
        /// My actions start out selected, and the grid shows ten rows per page.
        /// </summary>
        public ActivityLogPage() { rdbMyActions = new RadioButton { Checked = true }; grdViewActivity = new SPGridView { AllowPaging = true, PageSize = 10 }; }
        public SPGridView Grid { get { return grdViewActivity; } }
        public List<ActivityLogs> Entries { get { return (List<ActivityLogs>)grdViewActivity.DataSource; } }
        /// <summary>
        /// Unticking my actions and raising its change handler shows the entries of every author.
        /// </summary>
        public void ShowAll() { rdbMyActions.Checked = false; ActionOption_CheckedChanged(rdbMyActions, EventArgs.Empty); }
        /// <summary>
        /// Raises the paging handler with the new page index, as a pager click does.
        /// </summary>
        public void ShowPage(int index) { grdViewActivity_PageIndexChanging(grdViewActivity, new GridViewPageEventArgs(index)); }
        public void RestoreHistory() { ImageButton1_OnClick(this, EventArgs.Empty); }
    }

    public sealed class RecycledItemsLogPage : RecycledItemsLog
    {
        /// <summary>
        /// The grid shows ten rows per page, like the activity log's grid.
        /// </summary>
        public RecycledItemsLogPage() { lblPageTitle = new Label(); grdViewCleanupitems = new SPGridView { AllowPaging = true, PageSize = 10 }; }
        public SPGridView Grid { get { return grdViewCleanupitems; } }
        public List<ItemCleanUp> Entries { get { return (List<ItemCleanUp>)grdViewCleanupitems.DataSource; } }
        public void ShowPage(int index) { grdViewCleanupitems_PageIndexChanging(grdViewCleanupitems, new GridViewPageEventArgs(index)); }
    }

    public sealed class SiteDeletionPage : sitedeletion
    {
        public SiteDeletionPage()
        {
            // Row keys are the web id and its parent web's id. The single column holds the
            // colSelect tick box that Delete ticks.
            grdWebRemove = new SPGridView { AutoGenerateColumns = false, DataKeyNames = new[] { "WebId", "ParentWebId" } };
            grdWebRemove.Columns.Add(new TemplateField { ItemTemplate = new Tick() });
        }
        public List<WebDetial> Listed { get { return (List<WebDetial>)grdWebRemove.DataSource; } }

        /// <summary>Ticks the rows of the webs with these titles and presses Delete.</summary>
        public void Delete(params string[] titles)
        {
            // Row i is matched to Listed[i], because the grid is not paged and its rows follow the
            // bound list's order.
            foreach (GridViewRow row in grdWebRemove.Rows) ((CheckBox)row.FindControl("colSelect")).Checked = titles.Contains(Listed[row.RowIndex].WebTitle);
            btnDelete_Click(this, EventArgs.Empty);
        }

        sealed class Tick : ITemplate { public void InstantiateIn(Control container) { container.Controls.Add(new CheckBox { ID = "colSelect" }); } }
    }

    public class PageTests : IClassFixture<Host>, IClassFixture<Farm>
    {
        const string Layouts = "/_layouts/15/sporganizer/";
        /// <summary>
        /// The folder of the built .aspx pages, used to tell which menu links point to a page that
        /// exists.
        /// </summary>
        static readonly string Pages = Path.Combine(FarmBoot.RepoRoot, "003_SPOrganizer/src/Layouts/sporganizer");
        static SPSite Portal { get { return SPWebService.ContentService.WebApplications[0].Sites[0]; } }
        /// <summary>
        /// Posting __EVENTTARGET makes the request a postback, which these tests use to get past
        /// the first-load step.
        /// </summary>
        static readonly Dictionary<string, string> Postback = new Dictionary<string, string> { { "__EVENTTARGET", "" } };

        [Fact]
        public void MenuLinksEveryToolAndEachPageInTheBuildOpens()
        {
            Reply menu = Host.Send(Host.Web + Layouts + "listofreports.aspx", null, Postback);  // the licence gate runs on the first load only
            Assert.Equal(200, menu.Status);
            // Collects the href of every anchor that has an id attribute, in the order the links
            // appear.
            List<string> links = Regex.Matches(menu.Body, "<a id=\"\\w+\" href=\"([^\"]+)\">").Cast<Match>().Select(m => m.Groups[1].Value).ToList();
            Assert.Equal(22, links.Count);  // 21 tools, and help
            // The 21 tool links must all start with the web's URL and the "/_layouts/sporganizer/"
            // folder.
            Assert.All(links.Take(21), l => Assert.StartsWith(Host.Web + "/_layouts/sporganizer/", l));
            // Keeps the links whose page file exists in the build, each link once.
            List<string> built = links.Where(l => File.Exists(Path.Combine(Pages, Path.GetFileName(l)))).Distinct().ToList();
            // Every built page the menu links must be one of these five.
            Assert.Subset(new HashSet<string>(built.Select(Path.GetFileName)), new HashSet<string> { "ActivityLog.aspx", "RecycledItemsLog.aspx", "listofreports.aspx", "registration.aspx", "sitedeletion.aspx" });
            foreach (string link in built)
            {
                // A link beginning with "/" is made absolute by prefixing the web's URL.
                Reply page = Host.Send(link.StartsWith("/") ? Host.Web + link : link);
                // A page answers either 200, or 302 when it redirects.
                Assert.True(page.Status == 200 || page.Status == 302, link + " answered " + page.Status);
            }
        }

        [Fact]
        public void RegistrationBindsTheLicenceRecordToTheChosenSiteCollection()
        {
            // The second site collection is registered first, then the portal. After each run,
            // item 4 of the licence details must hold the encrypted URL of the site just chosen.
            string plain = Portal.WebApplication.Sites[1].Url;
            foreach (string site in new[] { plain, Portal.Url })
            {
                Farm.Open<RegistrationPage>(Layouts + "registration.aspx").Register(site);
                Assert.Equal(OrganizerUtility.Encrypt(site), Farm.Proxy.LicenseDetails()[4]);
            }
            // Still no licence validates: the page itself refuses registration until one does.
            Assert.Contains("Operation completed successfully", Host.Send(Host.Web + Layouts + "registration.aspx").Body);
        }

        [Fact]
        public void ActivityLogShowsMyActionsOrAllPageByPage()
        {
            // Opens the page as this user, and the next line reads back the login name the web
            // gives for that user.
            var page = Farm.Open<ActivityLogPage>(Layouts + "ActivityLog.aspx", "STANDIN\\alice");
            string me = page.Web.CurrentUser.LoginName, other = "STANDIN\\bob";
            // Adds twelve actions by this user and one by another user. Each action comes with an
            // audit object entry and an audit detail entry.
            foreach (string author in Enumerable.Repeat(me, 12).Concat(new[] { other }))
            {
                Farm.Proxy.AddActionEntry("CopySites", "Copy of Team Site", author, DateTime.UtcNow, "Copied", "Success");
                Farm.Proxy.AddAuditObjectEntry("Team Site", "Stand-in Portal", "Web", "/team");
                Farm.Proxy.AddAuditDetailsEntry("Title", "Team Site", "Team Site Copy", DateTime.UtcNow, "Renamed", "Success");
            }
            page.BindData();
            Assert.Equal(12, page.Entries.Count(e => e.Author == me));
            Assert.DoesNotContain(page.Entries, e => e.Author == other);
            // Twelve own entries at ten per page fill the first page with ten rows and the second
            // with two.
            Assert.Equal(10, page.Grid.Rows.Count);
            page.ShowPage(1);
            Assert.Equal(2, page.Grid.Rows.Count);
            page.ShowAll();
            Assert.Contains(page.Entries, e => e.Author == other);
            page.RestoreHistory();  // the history of what can be restored: the recycled items log
            Assert.EndsWith("/_layouts/sporganizer/RecycledItemsLog.aspx", page.Response.RedirectLocation);
        }

        [Fact]
        public void RecycledItemsLogShowsThisSiteCollectionsRecycledItemsPageByPage()
        {
            Guid site = Portal.ID, elsewhere = Portal.WebApplication.Sites[1].ID;
            // Twelve recycled items belong to this site collection. One item marked deleted and
            // one from the other site collection are added, and both must be filtered out.
            var entries = Enumerable.Range(0, 12).Select(i => new ItemCleanUp { SitecollectionId = site, ListName = "Tasks", ItemTitle = "Recycled " + i, RecycleId = Guid.NewGuid() }).ToList();
            entries.Add(new ItemCleanUp { SitecollectionId = site, ListName = "Tasks", ItemTitle = "Deleted", IsDelete = true });
            entries.Add(new ItemCleanUp { SitecollectionId = elsewhere, ListName = "Tasks", ItemTitle = "Elsewhere", RecycleId = Guid.NewGuid() });
            Farm.Proxy.AddCleanUpEntriesToDB(entries);
            var page = Farm.Open<RecycledItemsLogPage>(Layouts + "RecycledItemsLog.aspx");
            // Runs the page's load method directly.
            Farm.Call(page, "load");
            Assert.Equal(12, page.Entries.Count(e => e.ItemTitle.StartsWith("Recycled ")));
            Assert.All(page.Entries, e => Assert.True(e.SitecollectionId == site && e.IsDelete != true));
            Assert.Equal(10, page.Grid.Rows.Count);
            page.ShowPage(1);
            // The second page holds whatever is left after the first ten entries.
            Assert.Equal(page.Entries.Count - 10, page.Grid.Rows.Count);
        }

        [Fact]
        public void SiteDeletionListsSubwebsWithSizesAndDeletesTheTickedOnes()
        {
            SPWeb root = Portal.RootWeb;
            // Builds the webs Archive, with the subweb Old Archive and a library holding a
            // 5000-byte file, and Scratch under the root web.
            SPWeb archive = root.Webs.Add("archive", "Archive", "", 1033, "STS#0", false, false);
            archive.Webs.Add("old", "Old Archive", "", 1033, "STS#0", false, false);
            SPList docs = archive.Lists[archive.Lists.Add("Documents", "", SPListTemplateType.DocumentLibrary)];
            docs.RootFolder.Files.Add("report.txt", Encoding.UTF8.GetBytes(new string('x', 5000)), true);
            root.Webs.Add("scratch", "Scratch", "", 1033, "STS#0", false, false);

            var page = Farm.Open<SiteDeletionPage>(Layouts + "sitedeletion.aspx");
            Farm.Call(page, "LoadSiteCollectionWeb");
            // Only the direct subwebs of the root web are listed, so Old Archive does not appear.
            // Archive's size counts at least its 5000-byte file.
            Assert.Equal(new[] { "Archive", "Scratch", "Team Site" }, page.Listed.Select(w => w.WebTitle).OrderBy(t => t));
            Assert.True(page.Listed.Single(w => w.WebTitle == "Archive").FileSize >= 5000);

            // Ticking none deletes nothing.
            page.Delete();
            Assert.Equal(new[] { "archive", "scratch", "team" }, root.Webs.Select(w => w.Name).OrderBy(n => n));

            // A new page is opened and loaded again before the second deletion.
            page = Farm.Open<SiteDeletionPage>(Layouts + "sitedeletion.aspx");
            Farm.Call(page, "LoadSiteCollectionWeb");
            page.Delete("Archive", "Scratch");
            // Deleting Archive also removes its subweb Old Archive, and only team remains.
            Assert.Equal(new[] { "team" }, root.Webs.Select(w => w.Name));
            Assert.Empty(Portal.AllWebs.Where(w => w.Title.Contains("Archive")));
            List<string> deleted = Farm.Proxy.GetDeletedItemsLogEntries(Portal.ID).Select(e => e.Name).ToList();
            // The deleted-items log names Old Archive as well as the two webs that were ticked.
            // Entries without a name are ignored.
            Assert.Equal(new[] { "Archive", "Old Archive", "Scratch" }, deleted.Where(n => n != null).OrderBy(n => n));
        }

        [Fact]
        public void SiteWithoutTheFeatureShowsTheFeatureError()
        {
            foreach (string page in new[] { "sitedeletion.aspx", "ActivityLog.aspx", "listofreports.aspx" })
            {
                // The site collection at /sites/plain lacks the feature. Its pages answer 200 with
                // the feature message rather than redirecting.
                Reply reply = Host.Send(Host.Web + "/sites/plain" + Layouts + page);
                Assert.Equal(200, reply.Status);
                Assert.Contains("The SharePoint Organizer feature is not active in this site collection.", reply.Body);
            }
        }

        [Fact]
        public void NonAdministratorIsDeniedWhereTheBasePageAsksForWebAdministration()
        {
            foreach (string web in new[] { "", "/team" })
                foreach (string page in new[] { "sitedeletion.aspx", "ActivityLog.aspx" })
                {
                    // On both webs, a non-administrator gets 403 from these pages, while the
                    // administrator gets 302.
                    Assert.Equal(403, Host.Send(Host.Web + web + Layouts + page, "STANDIN\\alice").Status);
                    Assert.Equal(302, Host.Send(Host.Web + web + Layouts + page, "STANDIN\\administrator").Status);  // past the rights, to the licence gate
                }
            // The menu asks for the feature only, the items log for the service only.
            Assert.Equal(302, Host.Send(Host.Web + Layouts + "listofreports.aspx", "STANDIN\\alice").Status);
            // Both pages redirect for the non-administrator as well, so neither asks for web
            // administration.
            Assert.Equal(302, Host.Send(Host.Web + Layouts + "RecycledItemsLog.aspx", "STANDIN\\alice").Status);
        }

        [Fact]
        public void WithNoValidLicenceTheFirstLoadGoesToTheLicencePage()
        {
            foreach (string page in new[] { "listofreports.aspx", "ActivityLog.aspx", "sitedeletion.aspx" })
            {
                Reply reply = Host.Send(Host.Web + Layouts + page);
                Assert.Equal(302, reply.Status);
                // The first load redirects to registration.aspx, the licence page.
                Assert.EndsWith("/sporganizer/registration.aspx", reply.Location);
            }
            // A postback skips the gate; relative links resolve against the page's own folder.
            Reply back = Host.Send(Host.Web + Layouts + "sitedeletion.aspx", null, Postback);
            // The Cancel link stays the relative "listofreports.aspx".
            Assert.Contains("id=\"CancelLink\" href=\"listofreports.aspx\"", back.Body);
        }
    }
}
