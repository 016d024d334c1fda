// Tests of the service part: the farm feature, Create.aspx, Manage.aspx and the service operations, through the proxy and WCF.
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using DORNEMEX.Service.Administration.Features;
using DORNEMEX.Service.DataContext;
using DORNEMEX.Service.Entities;
using DORNEMEX.Service.Layouts.DORNEMEX.Service;
using DORNEMEX.Service.Metadata;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using SharePoint.Host;
using Xunit;

namespace DORNEMEX.Service.Tests
{
    /// <summary>
    /// xUnit builds one Farm for this class and passes it to every test, so the service
    /// application, its database and the portal content persist from test to test; tests therefore
    /// use fresh GUIDs, unique author names or filters so that rows left by other tests do not
    /// change their results.
    /// </summary>
    public class ServiceTests : IClassFixture<Farm>
    {
        readonly Farm farm;
        public ServiceTests(Farm farm) { this.farm = farm; }

        /// <summary>
        /// This is the first site collection of the first content web application; several tests
        /// delete lists, items and webs from it, and those deletions stay for the later tests.
        /// </summary>
        static SPSite Portal { get { return SPWebService.ContentService.WebApplications[0].Sites[0]; } }

        /// <summary>
        /// A new connection is opened and disposed for each call. It returns the first column of
        /// the first row, or null when the query yields no rows, which the error-log test relies
        /// on.
        /// </summary>
        static object Scalar(string connectionString, string sql)
        {
            using (var con = new SqlConnection(connectionString))
            using (var cmd = new SqlCommand(sql, con)) { con.Open(); return cmd.ExecuteScalar(); }
        }

        [Fact]
        public void BootInstallsAndActivatesTheFarmFeature()
        {
            // Matching by type name finds the service without referencing its type; Single also
            // fails if activation registered it twice.
            var service = SPFarm.Local.Services.Single(s => s.GetType().Name == "DORNEMEXService");
            Assert.NotNull(SPFarm.Local.ServiceProxies.GetValue<DORNEMEXServiceProxy>());
            // The local server's instance must point at the very same service object, not merely
            // one of the same type.
            Assert.Same(service, SPServer.Local.ServiceInstances.Single(i => i.GetType().Name == "DORNEMEXServiceInstance").Service);
        }

        [Fact]
        public void CreatePageMakesTheApplicationItsProxyAndItsDatabase()
        {
            // Reading Application goes through Proxy, which on first use creates the application
            // through Create.aspx, so this test also passes when it runs first.
            var application = farm.Application;
            Assert.Equal(Farm.ApplicationName, application.Name);
            Assert.Equal(SPObjectStatus.Online, application.Database.Status);
            Assert.Equal(Farm.ApplicationName, application.DatabaseName);
            Assert.Contains(farm.Proxy, SPFarm.Local.DefaultServiceApplicationProxyGroup.Proxies);
            // The schema: the tables and the activity view, with the licence row that starts the install date.
            foreach (string table in new[] { "Actions", "AuditObjects", "AuditDetails", "ItemCleanUps", "ErrorLoggings", "ActivityLogs" })
                Scalar(application.Database.DatabaseConnectionString, "SELECT COUNT(*) FROM [dbo].[" + table + "]");
            // Each SELECT COUNT above throws if its table is missing. Here exactly one Details row
            // with Id 1 must exist.
            Assert.Equal(1, Convert.ToInt32(Scalar(application.Database.DatabaseConnectionString, "SELECT COUNT(*) FROM [dbo].[Details] WHERE Id = 1")));
        }

        [Fact]
        public void CreatePageRefusesAnEmptyName()
        {
            // This counts the applications of every service in the farm, so any application
            // created by mistake shows up in the difference.
            int before = SPFarm.Local.Services.SelectMany(s => s.Applications).Count();
            // A name of only spaces must give a non-empty error text; Ok also asserts that no
            // redirect was issued in that case.
            Assert.NotEqual("", new CreatePage().Ok("  "));
            Assert.Equal(before, SPFarm.Local.Services.SelectMany(s => s.Applications).Count());
        }

        [Fact]
        public void ManagePageShowsTheLicenceTypeAndActivationIsRefused()
        {
            // The proxy is fetched first so that the application exists before the page is loaded.
            var proxy = farm.Proxy;
            var page = new ManagePage();
            Assert.StartsWith("License Type: ", page.FirstLoad());
            var marked = new DateTime(2000, 1, 1);
            // This stores a known date in the licence row, so the assertion after Activate can
            // tell whether the row was rewritten.
            proxy.AddDetailsEntry("", "", marked, "not defined");
            // Activation is refused, yet the page still redirects to the root site of Central
            // Administration.
            Assert.Equal(SPAdministrationWebApplication.Local.Sites[0].Url, page.Activate("ABCDE-12345-FGHIJ"));
            // The service ran the licence check, which reads and writes the licence row through its own proxy.
            Assert.NotEqual(marked, DateTime.Parse(proxy.LicenseDetails()[3]));
            // With the key refused, the evaluation check returns false and the product type stays
            // below Full.
            Assert.False(new EvalChecker().CheckEval(false, false));
            Assert.NotEqual(Product.EvalTypeEnum.Full, Product.EvalType);
        }

        [Fact]
        public void AuditTripleShowsInTheActivityLogMineOrAll()
        {
            var proxy = farm.Proxy;
            // The GUID suffixes keep these authors apart from rows that any earlier test or run
            // wrote to the same database.
            string me = "STANDIN\\alice-" + Guid.NewGuid().ToString("N"), other = "STANDIN\\bob-" + Guid.NewGuid().ToString("N");
            // Each author writes one action, one audit object and one audit detail, and the
            // activity view joins the three into a single row.
            foreach (string author in new[] { me, other })
            {
                proxy.AddActionEntry("CopySites", "Copy of Team Site", author, DateTime.UtcNow, "Copied", "Success");
                proxy.AddAuditObjectEntry("Team Site", "Stand-in Portal", "Web", "/team");
                proxy.AddAuditDetailsEntry("Title", "Team Site", "Team Site Copy", DateTime.UtcNow, "Renamed", "Success");
            }
            // "My Actions" must return only the rows of the author passed in: one row whose
            // action, object, property and new value match the triple written for me.
            var mine = proxy.GetActivityLogEntries("My Actions", me);
            Assert.Equal(new[] { "CopySites|Team Site|Title|Team Site Copy" }, mine.Select(l => l.ActionName + "|" + l.ObjectName + "|" + l.PropertyName + "|" + l.NewValue));
            // "All Actions" returns every author, so the result is filtered to the two authors
            // written here; they must come back in the order they were written, me before other.
            var all = proxy.GetActivityLogEntries("All Actions", me).Where(l => l.Author == me || l.Author == other).ToList();
            Assert.Equal(new[] { me, other }, all.Select(l => l.Author));
        }

        [Fact]
        public void WriteToErrorLogStoresTheErrorInTheDatabaseOfTheProxysApplication()
        {
            Guid site = Guid.NewGuid(), other = Guid.NewGuid();
            // The site GUID is put into the SQL text as a quoted string, which SQL Server converts
            // for the comparison with SiteId.
            Func<Guid, string> error = id => "SELECT Errormessage FROM [dbo].[ErrorLoggings] WHERE SiteId = '" + id + "' AND Modulename = 'ExportTermStore' AND Functionname = 'Export'";
            farm.Proxy.WriteToErrorLog(site, "ExportTermStore", "Export", "Term set not found");
            Assert.Equal("Term set not found", Scalar(farm.Application.Database.DatabaseConnectionString, error(site)));
            // A second application's proxy, bound to its own endpoint, writes into that application's database alone.
            Assert.Equal("", new CreatePage().Ok("Archive Records"));
            // Its endpoint is opened before its proxy is used, the same step Farm.Proxy takes
            // after it creates the first application.
            FarmBoot.OpenEndpoints();
            SPFarm.Local.ServiceProxies.GetValue<DORNEMEXServiceProxy>().ApplicationProxies.GetValue<DORNEMEXServiceApplicationProxy>("Archive Records")
                .WriteToErrorLog(other, "ExportTermStore", "Export", "Archive error");
            var archive = SPFarm.Local.Services.SelectMany(s => s.Applications).OfType<DORNEMEXServiceApplication>().Single(a => a.Name == "Archive Records");
            Assert.Equal("Archive error", Scalar(archive.Database.DatabaseConnectionString, error(other)));
            // No row for the second site exists in the first application's database, so Scalar
            // returns null.
            Assert.Null(Scalar(farm.Application.Database.DatabaseConnectionString, error(other)));
        }

        [Fact]
        public void CleanUpEntriesComeBackAsRecycledOrDeleted()
        {
            // A fresh site id keeps the two queries below limited to the entries added here.
            Guid site = Guid.NewGuid();
            // An entry with IsDelete false and a RecycleId is reported as recycled, and one with
            // IsDelete true is reported as deleted.
            farm.Proxy.AddCleanUpEntriesToDB(new List<ItemCleanUp>
            {
                new ItemCleanUp { SitecollectionId = site, ListName = "Tasks", ItemTitle = "Recycled one", IsDelete = false, RecycleId = Guid.NewGuid() },
                new ItemCleanUp { SitecollectionId = site, ListName = "Tasks", ItemTitle = "Deleted one", IsDelete = true },
            });
            Assert.Equal(new[] { "Recycled one" }, farm.Proxy.GetRecycledItemsLogEntries(site).Select(e => e.ItemTitle));
            Assert.Equal(new[] { "Deleted one" }, farm.Proxy.GetDeletedItemsLogEntries(site).Select(e => e.ItemTitle));
        }

        [Fact]
        public void LicenceRowIsReplacedReadAndWritten()
        {
            var proxy = farm.Proxy;
            var date = new DateTime(2024, 5, 1, 12, 0, 0);
            // The row carries cfg, lic, the date and url, and LicenseDetails returns them at
            // elements 1, 2, 3 and 4.
            proxy.AddDetailsEntry("cfg", "lic", date, "url");
            List<string> details = proxy.LicenseDetails();
            Assert.Equal(new[] { "cfg", "lic", "url" }, new[] { details[1], details[2], details[4] });
            Assert.Equal(date, DateTime.Parse(details[3]));
            // After the add, exactly one row has Cfg "cfg".
            Assert.Equal(1, proxy.GetAllEntries().Count(d => d.Cfg == "cfg"));
            proxy.WriteLicense(new List<Detail> { new Detail { Cfg = "cfg2", Lic = "lic2", Date = date, Url = "url2" } }, proxy.GetConnectionString());
            // WriteLicense adds its row next to the existing one: cfg2 appears after cfg. The
            // StartsWith filter ignores rows written by other tests.
            Assert.Equal(new[] { "cfg", "cfg2" }, proxy.GetAllEntries().Select(d => d.Cfg).Where(c => c.StartsWith("cfg")));
        }

        [Fact]
        public void ConnectionStringNamesTheServiceDatabase()
        {
            Assert.Equal(farm.Application.Database.DatabaseConnectionString, farm.Proxy.GetConnectionString());
        }

        [Fact]
        public void DeleteListItemsRecyclesOrDeletesAndRecordsEach()
        {
            // The assertion at 343 shows that the Departments list holds Finance, Sales and
            // Engineering at the start.
            SPSite site = Portal;
            SPList list = site.RootWeb.Lists["Departments"];
            int finance = list.Items.Cast<SPListItem>().Single(i => i.Title == "Finance").ID, sales = list.Items.Cast<SPListItem>().Single(i => i.Title == "Sales").ID;
            // Finance goes with IsDelete false, so it is recycled; Sales goes with IsDelete true,
            // so it is deleted. Both are removed by the same user.
            foreach (var pair in new[] { Tuple.Create(finance, false), Tuple.Create(sales, true) })
                farm.Proxy.DeleteListItems(new ListItemsCleanupDetails { IsDelete = pair.Item2, ItemsToRemove = new List<ListItemRemoval> { new ListItemRemoval { SiteId = site.ID, WedId = site.RootWeb.ID, ListId = list.ID, ItemId = pair.Item1 } } }, "STANDIN\\alice");
            Assert.Equal(new[] { "Engineering" }, list.Items.Cast<SPListItem>().Select(i => i.Title));
            ItemCleanUp recycled = farm.Proxy.GetRecycledItemsLogEntries(site.ID).Single(e => e.ListId == list.ID);
            // The RecycleId that was recorded for Finance must find its item in the site's recycle
            // bin.
            Assert.Equal("Finance", site.RecycleBin.GetItemById(recycled.RecycleId.Value).Title);
            Assert.Equal(new[] { "Sales" }, farm.Proxy.GetDeletedItemsLogEntries(site.ID).Where(e => e.ListId == list.ID).Select(e => e.ItemTitle));
            // The deleted item must not also be sitting in the recycle bin.
            Assert.DoesNotContain(site.RecycleBin.Cast<SPRecycleBinItem>(), r => r.Title == "Sales");
            // Trace lines are tab-separated, and a delete writes a Verbose line that names both
            // the item and the list.
            Assert.Contains(File.ReadAllLines(farm.TraceLog), l => l.EndsWith("\tVerbose\tThe listitem Sales from the list Departments is deleted."));

            // An item that is not there fails alone: the item after it in the batch is still removed.
            foreach (bool delete in new[] { false, true })
            {
                // A new Spare item is added on each pass, so both the recycle pass and the delete
                // pass have an item to remove.
                SPListItem spare = list.Items.Add(); spare["Title"] = "Spare"; spare.Update();
                // Item 9999 does not exist and comes first in the batch; its failure must not stop
                // the removal of the spare after it.
                farm.Proxy.DeleteListItems(new ListItemsCleanupDetails { IsDelete = delete, ItemsToRemove = new List<ListItemRemoval> {
                    new ListItemRemoval { SiteId = site.ID, WedId = site.RootWeb.ID, ListId = list.ID, ItemId = 9999 },
                    new ListItemRemoval { SiteId = site.ID, WedId = site.RootWeb.ID, ListId = list.ID, ItemId = spare.ID } } }, "STANDIN\\alice");
                Assert.DoesNotContain(list.Items.Cast<SPListItem>(), i => i.Title == "Spare");
            }
        }

        [Fact]
        public void DeleteListsRecyclesOrDeletesAndRecordsEach()
        {
            SPSite site = Portal;
            SPWeb web = site.RootWeb;
            // Projects is recycled and Shared Documents is deleted, which the recycle-bin checks
            // below tell apart.
            Guid projects = web.Lists["Projects"].ID, documents = web.Lists["Shared Documents"].ID;
            foreach (var pair in new[] { Tuple.Create(projects, false), Tuple.Create(documents, true) })
                farm.Proxy.DeleteLists(new ListsCleanupDetails { IsDelete = pair.Item2, Lists = new List<ListRemoval> { new ListRemoval { SiteId = site.ID, WebId = web.ID, ListId = pair.Item1 } } }, "STANDIN\\bob");
            Assert.Null(web.Lists.TryGetList("Projects"));
            Assert.Null(web.Lists.TryGetList("Shared Documents"));
            Assert.Contains(site.RecycleBin.Cast<SPRecycleBinItem>(), r => r.Title == "Projects");
            Assert.DoesNotContain(site.RecycleBin.Cast<SPRecycleBinItem>(), r => r.Title == "Shared Documents");
            Assert.Contains(farm.Proxy.GetRecycledItemsLogEntries(site.ID), e => e.ListId == projects);
            Assert.Contains(farm.Proxy.GetDeletedItemsLogEntries(site.ID), e => e.ListId == documents);

            // A list that is not there fails alone: the list after it in the batch is still recycled and recorded.
            Guid leftovers = web.Lists.Add("Leftovers", "", SPListTemplateType.GenericList);
            // A random list id comes first in the batch, and the list after it must still be
            // recycled and recorded.
            farm.Proxy.DeleteLists(new ListsCleanupDetails { IsDelete = false, Lists = new List<ListRemoval> {
                new ListRemoval { SiteId = site.ID, WebId = web.ID, ListId = Guid.NewGuid() },
                new ListRemoval { SiteId = site.ID, WebId = web.ID, ListId = leftovers } } }, "STANDIN\bob");
            Assert.Null(web.Lists.TryGetList("Leftovers"));
            Assert.Contains(farm.Proxy.GetRecycledItemsLogEntries(site.ID), e => e.ListId == leftovers);
        }

        [Fact]
        public void DeleteWebsRemovesTheSubwebAndRecordsIt()
        {
            SPSite site = Portal;
            Guid team = site.RootWeb.Webs["team"].ID;
            // No IsDelete is set here. The removal must still be recorded among the deleted
            // entries, with the given user as Deletedby.
            farm.Proxy.DeleteWebs(new WebsCleanupDetails { webs = new List<WebRemoval> { new WebRemoval { SiteId = site.ID, WebId = team } } }, "STANDIN\\carol");
            Assert.DoesNotContain(site.AllWebs, w => w.ID == team);
            Assert.Contains(farm.Proxy.GetDeletedItemsLogEntries(site.ID), e => e.WebId == team && e.Deletedby == "STANDIN\\carol");
        }

        [Fact]
        public void AFailedOperationIsLoggedAndThrownAndTheProxyGoesOn()
        {
            // The line count taken here lets the check below look only at lines written during
            // this call.
            int before = File.ReadAllLines(farm.TraceLog).Length;
            // A request without its lists fails in the service (ListsCleanupDetails: "A null Lists collection throws here").
            Assert.ThrowsAny<System.ServiceModel.FaultException>(() => farm.Proxy.DeleteLists(new ListsCleanupDetails { IsDelete = true }, "STANDIN\\alice"));
            // The expected line holds the service's area and category, the Unexpected level and
            // the null-reference message, all separated by tabs.
            Assert.Contains(File.ReadAllLines(farm.TraceLog).Skip(before), l => l.Contains("DORNEMEXService\tSPIOService\tUnexpected\tObject reference not set"));
            // A later call through the same proxy still succeeds after the fault.
            Assert.NotEmpty(farm.Proxy.LicenseDetails());
        }
    }

    /// <summary>On a farm of its own: deactivation takes away the farm's service, proxy and instance.</summary>
    public class FeatureTests : IClassFixture<Farm>
    {
        /// <summary>
        /// The fixture argument is not used, but asking for it makes xUnit build a separate Farm
        /// for this class, so the deactivation below does not touch the farm that ServiceTests
        /// uses.
        /// </summary>
        public FeatureTests(Farm farm) { }

        [Fact]
        public void DeactivationRemovesWhatActivationMade()
        {
            // The receiver is called directly with null properties.
            new DORNEMEXServiceAdministrationEventReceiver().FeatureDeactivating(null);
            Assert.DoesNotContain(SPFarm.Local.Services, s => s.GetType().Name == "DORNEMEXService");
            Assert.Null(SPFarm.Local.ServiceProxies.GetValue<DORNEMEXServiceProxy>());
            Assert.DoesNotContain(SPServer.Local.ServiceInstances, i => i.GetType().Name == "DORNEMEXServiceInstance");
        }
    }
}
