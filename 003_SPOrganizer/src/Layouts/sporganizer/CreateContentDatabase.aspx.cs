/*
 * Adds a content database to a web application chosen by the user. On the first request the page
 * lists every web application and fills in the default database server and a generated database
 * name. On Create it does the work inside an SPLongOperation, using the typed warning and maximum
 * site counts. In dialog mode a success ends the response with a client redirect script; otherwise
 * the long operation is ended. Any failure is logged, written to the audit service and sent to the
 * error page, and in dialog mode the ribbon is hidden at prerender.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using DORNEMEX.Service;
using Microsoft.SharePoint;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.Administration;
using System.Data.SqlClient;
using SPOrganizer.Common.Model;
using Microsoft.SharePoint.Utilities;

namespace SPOrganizer.Layouts.sporganizer
{
    public class CreateContentDatabase : SPOLayoutPageBase
    {
        protected System.Web.UI.WebControls.Panel webappcreatepanel;
        protected System.Web.UI.UserControl webappsection;
        protected Microsoft.SharePoint.WebControls.EncodedLiteral iissitedesc;
        protected System.Web.UI.WebControls.DropDownList drpWebApp;
        protected System.Web.UI.UserControl dbsection;
        protected Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral1;
        protected System.Web.UI.WebControls.TextBox txtserverName;
        protected System.Web.UI.WebControls.TextBox txtdbname;
        protected System.Web.UI.UserControl limitSection;
        protected Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral2;
        protected System.Web.UI.WebControls.TextBox txtwarning;
        protected System.Web.UI.WebControls.TextBox txtmaximum;
        protected System.Web.UI.UserControl btnsection;
        protected System.Web.UI.WebControls.Button btnCreate;
        protected Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral3;
        protected Microsoft.SharePoint.WebControls.EncodedLiteral pEncodedLiteral1;
        protected Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow1;
        protected Microsoft.SharePoint.WebControls.EncodedLiteral pEncodedLiteral2;
        protected Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow2;
        protected Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral4;

        private void GetSourceWebApp()
        {
            // The ribbon is hidden only when the page is opened as a dialog; on a full page it
            // stays visible.
            if (ModalDialog)
            {
                var ribbon = SPRibbon.GetCurrent(Page);
                if (ribbon != null)
                    ribbon.CommandUIVisible = false;
            }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            // Called at prerender, so the ribbon is hidden on every dialog request, postbacks
            // included.
            GetSourceWebApp();
        }

        private bool ModalDialog
        {
            get
            {
                string Ismodaldlg = Page.Request.QueryString["IsDlg"];
                // Any non-empty IsDlg value counts as dialog mode, so IsDlg=0 still counts.
                return (!string.IsNullOrEmpty(Ismodaldlg));
            }
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            if (!Page.IsPostBack)
            {
                SPWebApplicationCollection webApps = SPWebService.ContentService.WebApplications;
                // Sorted by name, descending. Each item pairs the application Id (Item1, the list
                // value) with its Name (Item2, the shown text), so the button handler can match on
                // the Guid.
                var lstWebAPPName = from webappname in webApps.Cast<SPWebApplication>().OrderByDescending(webappname => webappname.Name)
                                    select new Tuple<Guid, string>(webappname.Id, webappname.Name);
                drpWebApp.DataSource = lstWebAPPName.ToList();
                drpWebApp.DataMember = "Item1";
                drpWebApp.DataTextField = "Item2";
                drpWebApp.DataValueField = "Item1";
                drpWebApp.DataBind();
                txtserverName.Text = SPWebService.ContentService.DefaultDatabaseInstance.NormalizedDataSource;
                // GetRandomDBString already starts with Content_. The box therefore shows
                // Content_Content_ followed by 32 hex digits, which is the Guid with its dashes
                // removed.
                txtdbname.Text = "Content_" + GetRandomDBString();
            }
        }

        internal static string GetRandomDBString()
        {
            Guid newGuid = Guid.NewGuid();
            string strGuid = string.Format("Content_{0}", newGuid.ToString().Replace("-", ""));
            return strGuid.ToString();
        }

        private void Redirect()
        {
            // Emits a call to a client-side Redirect function, then flushes and ends the response,
            // so no later server code runs for this request.
            string redirectAttempt = "<script type = 'text/javascript'>Redirect();</script>";
            Context.Response.Write(redirectAttempt);
            Context.Response.Flush();
            Context.Response.End();
        }
        protected void btnCreate_OnClick(object sender, EventArgs e)
        {
            // The proxy is fetched before the long operation starts, so the failure path inside
            // the delegate can write audit entries.
            DORNEMEXServiceApplicationProxy proxy = DORNEMEXServiceClient.GetProxy();
            SPLongOperation.BeginOperation operation = null;
            operation = new SPLongOperation.BeginOperation(longOperation =>
            {
                try
                {
                    SPWebApplicationCollection webApplicationsCollection = SPWebService.ContentService.WebApplications;
                    SPWebApplication webApp = null;
                    foreach(SPWebApplication webapps in webApplicationsCollection)
                    {
                    try
                    {
                        // The selected value is parsed again on each pass. If it is not a Guid,
                        // every pass throws and is logged, and webApp stays null, as it does when
                        // no Id matches.
                        if(webapps.Id==(new Guid(drpWebApp.SelectedValue)))
                        {
                          webApp=webapps;   
                        }
                    }
                    catch(Exception ex)
                    {
                     LoggingService.LogError(ApplicationConstants.ProductName, ex.Message);   
                    }
                    }
                    // A null webApp makes this line throw into the outer catch. The server comes
                    // from the default database instance rather than from txtserverName, and the
                    // two nulls are the user name and password. Non-numeric warning or maximum
                    // counts throw FormatException into the same catch.
                    SPContentDatabase createNewContentDB = webApp.ContentDatabases.Add(SPWebService.ContentService.DefaultDatabaseInstance.NormalizedDataSource, txtdbname.Text.Trim(), null, null, int.Parse(txtwarning.Text.Trim()), int.Parse(txtmaximum.Text.Trim()), 0);
                    createNewContentDB.Update();
                    webApp.Update();
                    Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "alertMessage", "alert('Successfully Created Content Database.');Redirect();", true);
                    if (ModalDialog)
                    {
                        Redirect();
                        return;
                    }
                }
                catch (System.Threading.ThreadAbortException)
                {
                    throw;
                }
                catch (Exception ex)
                {
                    LoggingService.LogError(ApplicationConstants.ProductName, ex.Message);
                    // Failures are recorded three times in the audit service: action, object
                    // (keyed by the typed database name) and details, then shown on the error page.
                    proxy.AddActionEntry("DataBase Configuration", "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, ex.Message, "Operation Failure");
                    proxy.AddAuditObjectEntry(txtdbname.Text.Trim(), "", "Security Error - Operation Failure", string.Empty);
                    proxy.AddAuditDetailsEntry("DataBase Configuration", "", "", DateTime.UtcNow, ex.Message, "Operation Failure");
                    SPUtility.TransferToErrorPage(ex.Message);
                }
                // Reached on a non-dialog success. It finishes the long operation with an empty
                // URL, resolved relative to the layouts page.
                longOperation.End("",
                        SPRedirectFlags.CheckUrl |
                        SPRedirectFlags.RelativeToLayoutsPage,
                  Context, string.Empty);
            });
            // Starts the long operation, which shows SharePoint's progress page while the delegate
            // runs.
            SPLongOperation.Begin(operation);
        }
    }
}
