// Test farms of the pages: the host as a browser meets it (a child process on test ports), and a farm booted in the test process for the handlers.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Security.Principal;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.UI;
using DORNEMEX.Service;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.StandIn;
using SharePoint.Host;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SPOrganizer.Tests
{
    /// <summary>One answer of the host: status, redirect target and body.</summary>
    public sealed class Reply
    {
        public int Status;
        public string Location, Body;

        /// <summary>The hidden fields the page rendered, which a browser sends back with a postback.</summary>
        public Dictionary<string, string> Hidden
        {
            get
            {
                return Regex.Matches(Body, "<input type=\"hidden\" name=\"([^\"]*)\" id=\"[^\"]*\" value=\"([^\"]*)\"").Cast<Match>()
                    .ToDictionary(m => m.Groups[1].Value, m => HttpUtility.HtmlDecode(m.Groups[2].Value));
            }
        }

        /// <summary>The values a browser posts back: the hidden fields, text boxes, ticked boxes and radios, and selected options.</summary>
        public Dictionary<string, string> Form(Dictionary<string, string> changes)
        {
            var form = new Dictionary<string, string>(Hidden);
            foreach (Match m in Regex.Matches(Body, "<input ([^>]*)>"))
            {
                string a = m.Groups[1].Value, name = Attr(a, "name"), type = Attr(a, "type") ?? "text";
                if (name == null || type == "hidden" || type == "submit" || type == "file") continue;
                if (type == "text") form[name] = HttpUtility.HtmlDecode(Attr(a, "value") ?? "");
                else if (a.Contains("checked=")) form[name] = Attr(a, "value") ?? "on";
            }
            foreach (Match m in Regex.Matches(Body, "<select name=\"([^\"]*)\"[^>]*>(.*?)</select>", RegexOptions.Singleline))
            {
                MatchCollection options = Regex.Matches(m.Groups[2].Value, "<option (selected=\"selected\" )?value=\"([^\"]*)\"");
                Match chosen = options.Cast<Match>().FirstOrDefault(o => o.Groups[1].Success) ?? options.Cast<Match>().FirstOrDefault();
                if (chosen != null) form[m.Groups[1].Value] = chosen.Groups[2].Value;
            }
            foreach (var c in changes) { if (c.Value == null) form.Remove(c.Key); else form[c.Key] = c.Value; }
            return form;
        }
        static string Attr(string attributes, string name) { Match m = Regex.Match(attributes, "\\b" + name + "=\"([^\"]*)\""); return m.Success ? m.Groups[1].Value : null; }
    }

    /// <summary>The host program on its own ports and data folder, with a service application made in Central Administration.</summary>
    public sealed class Host : IDisposable
    {
        static readonly int[] Ports = Farm.FreePorts(4);
        public static readonly int WebPort = Ports[0], AdminPort = Ports[1];
        public static readonly string Web = "http://127.0.0.1:" + WebPort, Data = Path.Combine(Path.GetTempPath(), "spo-pages-host-" + Process.GetCurrentProcess().Id);
        readonly Process process;

        public Host()
        {
            Directory.CreateDirectory(Data);
            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(FarmBoot.RepoRoot, "stubs/SharePoint.Host/bin/Debug/net48/SharePoint.Host.exe") + "\"")
            {
                UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, WorkingDirectory = FarmBoot.RepoRoot,
            };
            foreach (var s in new Dictionary<string, string>
            {
                { "SP_WEB_PORT", WebPort.ToString() }, { "SP_ADMIN_PORT", AdminPort.ToString() }, { "SP_SERVICE_PORT", Ports[2].ToString() },
                { "SQLSERVER_STANDIN_PORT", Ports[3].ToString() }, { "SQLSERVER_ADDRESS", "127.0.0.1," + Ports[3] }, { "SQLSERVER_STANDIN_DATA", Path.Combine(Data, "sql") },
                { "SP_HIVE", Path.Combine(Data, "hive") }, { "SP_TRACE_LOG", Path.Combine(Data, "trace.log") },
            }) start.EnvironmentVariables[s.Key] = s.Value;
            process = Process.Start(start);
            Assert.StartsWith("SharePoint host ready", process.StandardOutput.ReadLine());
            string create = "http://127.0.0.1:" + AdminPort + "/_admin/pelvera/DORNEMEX/Create.aspx";
            Reply form = Send(create);
            Assert.Equal(302, Send(create, null, new Dictionary<string, string>(form.Hidden) { { "txtName", "Pages" }, { "btnOK", "OK" } }).Status);
        }

        /// <summary>GET, or POST of the form fields, as the given user (HTTP Basic) or anonymously.</summary>
        public static Reply Send(string url, string user = null, Dictionary<string, string> form = null)
        {
            var request = (HttpWebRequest)WebRequest.Create(url);
            request.AllowAutoRedirect = false;
            request.Timeout = 300000;
            if (user != null) request.Headers["Authorization"] = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":password"));
            if (form != null)
            {
                byte[] body = Encoding.UTF8.GetBytes(string.Join("&", form.Select(f => HttpUtility.UrlEncode(f.Key) + "=" + HttpUtility.UrlEncode(f.Value))));
                request.Method = "POST";
                request.ContentType = "application/x-www-form-urlencoded";
                using (Stream stream = request.GetRequestStream()) stream.Write(body, 0, body.Length);
            }
            HttpWebResponse response;
            try { response = (HttpWebResponse)request.GetResponse(); }
            catch (WebException e) when (e.Response != null) { response = (HttpWebResponse)e.Response; }
            using (response)
            using (var reader = new StreamReader(response.GetResponseStream()))
                return new Reply { Status = (int)response.StatusCode, Location = response.Headers["Location"], Body = reader.ReadToEnd() };
        }

        public void Dispose()
        {
            process.StandardInput.Close();  // the host stops when its standard input closes
            if (!process.WaitForExit(30000)) process.Kill();
            try { Directory.Delete(Data, true); } catch (IOException) { }
        }
    }

    /// <summary>The host's farm booted in the test process (no HTTP), with a service application made as Create.aspx does.</summary>
    public sealed class Farm : IDisposable
    {
        static readonly string Data = Path.Combine(Path.GetTempPath(), "spo-pages-farm-" + Process.GetCurrentProcess().Id);

        public Farm()
        {
            int[] ports = FreePorts(4);
            foreach (var s in new Dictionary<string, string>
            {
                { "SQLSERVER_STANDIN_PORT", ports[0].ToString() }, { "SQLSERVER_ADDRESS", "127.0.0.1," + ports[0] }, { "SQLSERVER_STANDIN_DATA", Path.Combine(Data, "sql") },
                { "SP_SERVICE_PORT", ports[1].ToString() }, { "SP_WEB_PORT", ports[2].ToString() }, { "SP_ADMIN_PORT", ports[3].ToString() },
                { "SP_HIVE", Path.Combine(Data, "hive") }, { "SP_TRACE_LOG", Path.Combine(Data, "trace.log") },
            }) Environment.SetEnvironmentVariable(s.Key, s.Value);
            // The test domain stands as an ASP.NET application for the pages (Response.Redirect reads its web configuration).
            AppDomain.CurrentDomain.SetData(".appVPath", "/");
            AppDomain.CurrentDomain.SetData(".appPath", Data);
            FarmBoot.Start(Path.Combine(FarmBoot.RepoRoot, "stubs/SharePoint.Host/farm.xml"));
            var service = (IServiceAdministration)SPFarm.Local.Services.Cast<SPService>().First(s => s.GetType().FullName == "DORNEMEX.Service.DORNEMEXService");
            var application = (DORNEMEXServiceApplication)service.CreateApplication("Pages", typeof(DORNEMEXServiceApplication), new SPServiceProvisioningContext(null));
            application.Database.Provision();
            application.Provision();
            SPServiceApplicationProxy proxy = service.CreateProxy("Pages", application, null);
            proxy.Update(true);
            proxy.Provision();
            SPFarm.Local.DefaultServiceApplicationProxyGroup.Add(proxy);
            SPFarm.Local.DefaultServiceApplicationProxyGroup.Update(true);
            FarmBoot.OpenEndpoints();
        }

        /// <summary>Distinct free ports on 127.0.0.1, so that test runs side by side share none.</summary>
        public static int[] FreePorts(int count)
        {
            var listeners = Enumerable.Range(0, count).Select(i => new TcpListener(IPAddress.Loopback, 0)).ToList();
            listeners.ForEach(l => l.Start());
            int[] ports = listeners.Select(l => ((IPEndPoint)l.LocalEndpoint).Port).ToArray();
            listeners.ForEach(l => l.Stop());
            return ports;
        }

        public static DORNEMEXServiceApplicationProxy Proxy { get { return DORNEMEXServiceClient.GetProxy(); } }

        /// <summary>A page put in a request on the content web application (path after the host), as ASP.NET does before it raises the
        /// page's events; user null is an anonymous request, which the stand-in serves as the site owner.</summary>
        public static T Open<T>(string path, string user = null) where T : Page, new()
        {
            HttpContext.Current = new HttpContext(new HttpRequest("", "http://127.0.0.1:" + Settings.WebPort + path, ""), new HttpResponse(new StringWriter()));
            HttpContext.Current.Request.ContentEncoding = Encoding.UTF8;  // what a worker request would give (Server.UrlDecode reads it)
            if (user != null) HttpContext.Current.User = new GenericPrincipal(new GenericIdentity(user, "Basic"), new string[0]);
            var page = new T();  // the pages read the context as they are made
            typeof(Page).GetMethod("SetContext", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(page, new object[] { HttpContext.Current });
            return page;
        }

        /// <summary>Runs a private member of the page: the loader its first load calls, behind the licence gate.</summary>
        public static void Call(Page page, string method)
        {
            page.GetType().BaseType.GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(page, null);
        }

        public void Dispose()
        {
            FarmBoot.Stop();
            try { Directory.Delete(Data, true); } catch (IOException) { }
        }
    }
}
