// Stand-in for part of the SharePoint 2013 object model: the stand-in's own settings (env vars with local defaults).
using System;
using System.IO;

namespace Microsoft.SharePoint.StandIn
{
    public static partial class Settings
    {
        static string Env(string name, string def) { var v = Environment.GetEnvironmentVariable(name); return string.IsNullOrEmpty(v) ? def : v; }
        public static string HiveRoot { get { return Path.GetFullPath(Env("SP_HIVE", Path.Combine(".data", "hive"))); } }
        public static string SqlAddress { get { return Env("SQLSERVER_ADDRESS", "127.0.0.1," + Env("SQLSERVER_STANDIN_PORT", "14330")); } }
        public static int ServicePort { get { return int.Parse(Env("SP_SERVICE_PORT", "32843")); } }
        public static int WebPort { get { return int.Parse(Env("SP_WEB_PORT", "8080")); } }
        public static int AdminPort { get { return int.Parse(Env("SP_ADMIN_PORT", "8081")); } }
        public static string TraceLog { get { return Path.GetFullPath(Env("SP_TRACE_LOG", Path.Combine(".data", "trace.log"))); } }

        /// <summary>Called with a web application's URL when it is provisioned: the host serves its port from then on.</summary>
        public static event Action<string> WebApplicationProvisioned;
        internal static void OnProvisioned(string url) { var handler = WebApplicationProvisioned; if (handler != null) handler(url); }

        public static string ConnectionString(string database)
        {
            return "Data Source=" + SqlAddress + ";Initial Catalog=" + database + ";User ID=sa;Password=standin";
        }

        internal static void Trace(string area, string category, string level, string message)
        {
            try
            {
                var path = TraceLog;
                Directory.CreateDirectory(Path.GetDirectoryName(path));
                lock (typeof(Settings))
                    File.AppendAllText(path, string.Format("{0:yyyy-MM-dd HH:mm:ss.fff}\t{1}\t{2}\t{3}\t{4}{5}", DateTime.Now, area, category, level, (message ?? "").Replace("\r", " ").Replace("\n", " "), Environment.NewLine));
            }
            catch (IOException) { }
        }
    }
}
