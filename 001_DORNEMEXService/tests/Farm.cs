// Test farm: the host's farm booted in the test process on free ports and a temporary data folder, its service application made by Create.aspx.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Web;
using System.Web.Hosting;
using System.Web.UI;
using System.Web.UI.WebControls;
using DORNEMEX.Service.ADMIN.pelvera.DORNEMEX;
using DORNEMEX.Service.Layouts.DORNEMEX.Service;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.WebControls;
using SharePoint.Host;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DORNEMEX.Service.Tests
{
    public sealed class Farm : IDisposable
    {
        public const string ApplicationName = "SPIO Service Tests";
        readonly string data = Path.Combine(Path.GetTempPath(), "dornemex-tests-" + Guid.NewGuid().ToString("N"));

        public Farm()
        {
            int sql = FreePorts(3), service = sql + 1;  // the service application is served at two ports
            Set("SQLSERVER_STANDIN_PORT", sql.ToString());
            Set("SQLSERVER_ADDRESS", "127.0.0.1," + sql);
            Set("SQLSERVER_STANDIN_DATA", Path.Combine(data, "sql"));
            Set("SP_SERVICE_PORT", service.ToString());
            Set("SP_HIVE", Path.Combine(data, "hive"));
            Set("SP_TRACE_LOG", TraceLog);
            // The test domain stands as the ASP.NET application of the pages: Response.Redirect reads its web configuration, and
            // a message box raises there (no one can answer it) instead of blocking.
            AppDomain.CurrentDomain.SetData(".appVPath", "/");
            AppDomain.CurrentDomain.SetData(".appPath", data);
            typeof(HostingEnvironment).GetProperty("IsHosted").SetValue(null, true, BindingFlags.NonPublic | BindingFlags.Static, null, null, null);
            FarmBoot.Start(Path.Combine(FarmBoot.RepoRoot, "stubs/SharePoint.Host/farm.xml"));
        }

        public string TraceLog { get { return Path.Combine(data, "trace.log"); } }

        /// <summary>The proxy of the service application, which is created on first use as Create.aspx does (then the host opens its endpoint).</summary>
        public DORNEMEXServiceApplicationProxy Proxy
        {
            get
            {
                if (DORNEMEXServiceClient.GetProxy() == null)
                {
                    Assert.Equal("", new CreatePage().Ok(ApplicationName));
                    FarmBoot.OpenEndpoints();
                }
                return DORNEMEXServiceClient.GetProxy();
            }
        }

        public DORNEMEXServiceApplication Application
        {
            get { Assert.NotNull(Proxy); return SPFarm.Local.Services.SelectMany(s => s.Applications).OfType<DORNEMEXServiceApplication>().Single(a => a.Name == ApplicationName); }
        }

        public void Dispose()
        {
            FarmBoot.Stop();
            try { Directory.Delete(data, true); } catch (IOException) { }
        }

        static void Set(string name, string value) { Environment.SetEnvironmentVariable(name, value); }

        /// <summary>The first of count consecutive free ports on 127.0.0.1.</summary>
        static int FreePorts(int count)
        {
            while (true)
            {
                var first = new TcpListener(IPAddress.Loopback, 0);
                first.Start();
                int port = ((IPEndPoint)first.LocalEndpoint).Port;
                first.Stop();
                if (Enumerable.Range(port, count).All(Free)) return port;
            }
        }

        static bool Free(int port)
        {
            try { var l = new TcpListener(IPAddress.Loopback, port); l.Start(); l.Stop(); return true; }
            catch (SocketException) { return false; }
        }
    }

    /// <summary>A page put in a request of Central Administration, as ASP.NET does before it raises the page's events.</summary>
    public static class PageRequest
    {
        public static HttpResponse Into(Page page, string path)
        {
            var response = new HttpResponse(new StringWriter());
            HttpContext.Current = new HttpContext(new HttpRequest("", SPAdministrationWebApplication.Local.Url.TrimEnd('/') + path, ""), response);
            typeof(Page).GetMethod("SetContext", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(page, new object[] { HttpContext.Current });
            return response;
        }
    }

    /// <summary>Create.aspx with its controls, its OK button pressed.</summary>
    public sealed class CreatePage : Create
    {
        /// <summary>Returns the page's error text (empty when it went through).</summary>
        public string Ok(string name)
        {
            txtName = new TextBox { Text = name };
            txtDatabaseUser = new TextBox();
            txtDatabasePassword = new TextBox();
            lblError = new Label();
            HttpResponse response = PageRequest.Into(this, "/_admin/pelvera/DORNEMEX/Create.aspx");
            btnOK_Click(this, EventArgs.Empty);
            Assert.Equal(lblError.Text == "" ? SPAdministrationWebApplication.Local.Sites[0].Url : null, response.RedirectLocation);
            return lblError.Text;
        }
    }

    /// <summary>Manage.aspx with its controls: its first load, and its Activate button pressed.</summary>
    public sealed class ManagePage : Manage
    {
        const string Path = "/_layouts/15/DORNEMEX/Service/Manage.aspx";

        public string FirstLoad()
        {
            typeLiteral = new EncodedLiteral();
            PageRequest.Into(this, Path);
            Page_Load(this, EventArgs.Empty);
            return typeLiteral.Text;
        }

        public string Activate(string key)
        {
            txtkey = new InputFormTextBox { Text = key };
            HttpResponse response = PageRequest.Into(this, Path);
            btnActivate_Click(this, EventArgs.Empty);
            return response.RedirectLocation;
        }
    }
}
