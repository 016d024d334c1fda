/*
 * Creates and provisions a new SharePoint web application from a layouts page. On first load it
 * picks a random port that can currently be bound on this server. It uses that port to prefill the
 * site name, port, path and application pool fields, and fills a drop-down with the farm's managed
 * accounts. The Create button runs inside an SPLongOperation: it resolves the chosen account,
 * builds the web application on the entered port with a new content database, provisions and names
 * it, then ends with a redirect. Failures are logged and written to the service proxy, and the
 * ribbon is hidden at prerender when the query string asks for it.
 */
using System;
using System.Resources;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.Utilities;
using DORNEMEX.Service;
using System.DirectoryServices;
using System.IO;
using System.Net;
using System.Net.Sockets;

namespace SPOrganizer.Layouts.sporganizer
{
    public class CreateNewWebApplication : SPOLayoutPageBase
    {
        protected global::System.Web.UI.WebControls.Panel webappcreatepanel;

        protected global::System.Web.UI.UserControl iiswebsitesection;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral iissitedesc;

        protected global::System.Web.UI.UserControl iissitesection;

        protected global::System.Web.UI.WebControls.TextBox txtSiteName;

        protected global::System.Web.UI.WebControls.TextBox txtPortNumber;

        protected global::System.Web.UI.WebControls.TextBox txtPath;

        protected global::System.Web.UI.UserControl appPoolsection;

        protected global::System.Web.UI.UserControl Applicationpoolname;

        protected global::System.Web.UI.WebControls.TextBox txtApppoolName;

        protected global::System.Web.UI.WebControls.DropDownList drpServiceAccounts;

        protected global::System.Web.UI.UserControl btnsection;

        protected global::System.Web.UI.WebControls.Button btnCreate;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral1;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral pEncodedLiteral1;

        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow1;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral pEncodedLiteral2;

        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow2;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral2;

        /// <summary>
        /// Hides the command UI of the page's ribbon only when the dynamic-ribbon query parameter
        /// is present; if the page has no ribbon nothing changes.
        /// </summary>
        private void Dynamicribbon()
        {
            if (isDynamicribbon())
            {
                var ribbon = Microsoft.SharePoint.WebControls.SPRibbon.GetCurrent(this.Page);
                if(ribbon != null)
                {
                    ((Microsoft.Web.CommandUI.Ribbon)ribbon).CommandUIVisible = false;
                }
            }
        }

        protected override void OnPreRender(EventArgs e)
        {
            // Runs after the base prerender so the ribbon state is set just before rendering.
            base.OnPreRender(e);
            Dynamicribbon();
        }

        private bool isDynamicribbon()
        {
            string dynamicribbon = this.Request.QueryString[Constants.Query_Request_DynamicRibbon];
            // Any non-empty value counts, so a value such as "false" also turns the mode on.
            return !string.IsNullOrEmpty(dynamicribbon);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            // Fields are filled only on the first request, so user edits survive postbacks and the
            // account list is not added twice.
            if (!Page.IsPostBack)
            {
                // One port feeds all four fields; for 4321 the site name and pool name become the
                // prefix plus 4321, the port 4321, and the path the default location plus 4321.
                var random = randomNumber();
                txtSiteName.Text = Constants.ControlId_PrefixWeb + random.ToString();
                txtPortNumber.Text = random.ToString();
                txtPath.Text = Constants.WebApp_Defaultlocation + random.ToString();
                this.txtApppoolName.Text = Constants.ControlId_PrefixWeb + random.ToString();
                SPFarmManagedAccountCollection farmManagedAccounts = new SPFarmManagedAccountCollection(SPFarm.Local);
                foreach (SPManagedAccount managedAccount in farmManagedAccounts)
                {
                    // The display name is shown, but the username is the value that
                    // btnCreate_OnClick later resolves with EnsureUser.
                    ListItem item = new ListItem
                                        {
                                            Text = managedAccount.DisplayName,
                                            Value = managedAccount.Username
                                        };
                    drpServiceAccounts.Items.Add(item);
                }

            }
        }

        public int randomNumber()
        {
            Random random = new Random();
            // Next's upper bound is exclusive, so ports run from 1000 to 65534.
            int port = random.Next(1000, 65535);
            bool isportaviable = checkportUsage(port);
            if (!isportaviable)
            {
                // Draws again with a fresh Random until checkportUsage reports the port free.
                return randomNumber();
            }
            return port;
        }

        public bool checkportUsage(int portNumber)
        {
            try
            {
                // Binding a client socket to the port on all local addresses tests availability;
                // disposing it at once releases the port again.
                using (TcpClient receiveSocket = new TcpClient(new IPEndPoint(IPAddress.Any, portNumber)))
                {
                    return true;
                }
            }
            catch
            {
                // Any exception, such as the port being in use, marks the port unavailable.
                return false;
            }
        }

        protected void btnCreate_OnClick(object sender, EventArgs e)
        {
            // Obtained outside the long operation so the catch block can still report to the
            // service.
            var proxy = DORNEMEXServiceClient.GetProxy();
            SPLongOperation.Begin(delegate(SPLongOperation longOperation)
            {
                try
                {
                    SPUser serviceAdmin = SPContext.Current.Web.EnsureUser(this.drpServiceAccounts.SelectedValue);
                    // Non-numeric input throws here and is handled by the general catch below.
                    int port = int.Parse(this.txtPortNumber.Text.Trim());
                    // CreateID appends 32 hex characters, so each attempt gets a distinct database
                    // name.
                    string dbName = Constants.DefaultDBName + CreateNewWebApplication.CreateID();
                    string dbServer = SPWebService.ContentService.DefaultDatabaseInstance.NormalizedDataSource;
                    SPFarm local = SPFarm.Local;
                    SPWebApplicationBuilder builder = new SPWebApplicationBuilder(local);
                    builder.Port = port;
                    // The pool id and root directory are built from the entered port, not from the
                    // pool name or path text boxes.
                    builder.ApplicationPoolId = Constants.ControlId_PrefixWeb + port.ToString();
                    builder.IdentityType = IdentityType.SpecificUser;
                    SPFarmManagedAccountCollection farmManagedAccounts = new SPFarmManagedAccountCollection(SPFarm.Local);
                    // Registers the login as a farm managed account if it is not one already.
                    SPManagedAccount account = farmManagedAccounts.FindOrCreateAccount(serviceAdmin.LoginName);
                    builder.ManagedAccount = account;
                    builder.RootDirectory = new DirectoryInfo(Constants.WebApp_Defaultlocation + port.ToString());
                    builder.CreateNewDatabase = true;
                    builder.DatabaseName = dbName;
                    builder.DatabaseServer = dbServer;
                    builder.UseNTLMExclusively = true;
                    SPWebApplication webApp = builder.Create();
                    webApp.Provision();
                    // The name is set after provisioning, and Update persists it.
                    webApp.Name = Constants.ControlId_PrefixWeb + port;
                    webApp.Update();
                    Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), Constants.CloseKey, Constants.BlockTrue, false);
                    // In dynamic-ribbon mode the response is written and ended directly, so
                    // longOperation.End below is not reached.
                    if (isDynamicribbon())
                    {
                        PageRedirect();
                        return;
                    }
                }
                catch (System.Threading.ThreadAbortException)
                {
                    throw;
                }
                catch (Exception ex)
                {
                    global::SPOrganizer.Common.Model.LoggingService.LogError(Constants.AdminFeature, ex.Message);
                    proxy.AddActionEntry(Constants.Err_Source, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, ex.Message, Constants.Failure);
                    // The audit object is keyed by the pool name text box, not by the port-derived
                    // pool id.
                    proxy.AddAuditObjectEntry(this.txtApppoolName.Text.Trim(), "", Constants.RecycleCache, "");
                    proxy.AddAuditDetailsEntry(Constants.Err_Source, "", "", DateTime.UtcNow, ex.Message, Constants.Failure);
                }
                
                // Reached after success outside dynamic-ribbon mode or after any logged failure;
                // UseSource lets a Source parameter override the target.
                string redir = Constants.Page_UMAdmin;
                longOperation.End(redir, SPRedirectFlags.UseSource, Context, "");
            });
            
        }

        internal static string CreateID()
        {
            // Removing the hyphens leaves the 32 hex digits of the GUID.
            Guid g = Guid.NewGuid();
            return String.Format("{0}", g.ToString().Replace("-", ""));
        }

        private void PageRedirect()
        {
            // Writes the configured markup as is, flushes it and ends the response.
            string script = Constants.Page_Out;
            Context.Response.Write(script);
            Context.Response.Flush();
            Context.Response.End();
        }
}
}
