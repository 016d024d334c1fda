/*
 * Drives a SharePoint application page that copies selected webs from a source site collection,
 * either into a chosen web of an existing site collection or into a newly created site collection.
 * On first load it checks licensing state, then fills cascading pickers: web applications, their
 * site collections and each site's webs, plus separate pickers for a new site's web application
 * and content database. Selection-change handlers refill the lower pickers, and radio handlers
 * switch which option panels are visible. The merge button gathers the checked webs, the option
 * flags and up to three optional filter sets built from rows of query controls. It hands them to a
 * service proxy inside a long operation that ends on the activity log page.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using HtmlTextWriterTag = System.Web.UI.HtmlTextWriterTag;

using ZalvaVik;
using DORNEMEX.Service;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using DORNEMEX.Service.DataContext;
using Microsoft.SharePoint.Taxonomy;
using SPOrganizer.Common.Model;
using SPOrganizer.CONTROLTEMPLATES.sporganizer;
using Microsoft.SharePoint.Utilities;

namespace SPOrganizer.Layouts.sporganizer
{
    public partial class CopySites : SPOLayoutPageBase
    {
        private const int MaxQueryControls = 5;

        /// <summary>
        /// Holds the CAML text built by Query when the item filter box is checked; otherwise it
        /// stays null for the request, since each postback is served by a new page instance.
        /// </summary>
        public string queryValues { get; set; }

        /// <summary>
        /// Set from the visible list filter rows only when the list filter box is checked, and
        /// passed to the service as is, null included.
        /// </summary>
        public ListFilterQueryDetails listfilterQueries { get; set; }

        /// <summary>
        /// Set from the visible web filter rows only when the web filter box is checked, and passed
        /// to the service as is, null included.
        /// </summary>
        public WebFilterQueryDetails webfilterQueries { get; set; }

        /// <summary>
        /// Everything here runs on the first request only; across postbacks the pickers keep the
        /// items bound here, and the handlers below refresh them.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            if (!Page.IsPostBack)
            {


                /*New site creation properties*/
                var adminWebApp = SPAdministrationWebApplication.Local;
                // The web application and content database creation pages are opened in a popup
                // through a script call, addressed under the first site collection of the Central
                // Administration web application; the database page gets the current web
                // application's ID as appid.
                var newSiteUrl = adminWebApp.Sites[0].Url + "/_layouts/sporganizer/CreateNewWebApplication.aspx";
                lnlCreateWebApp.Attributes.Add("href", string.Format("javascript:OpenPopUpPage('{0}')", newSiteUrl));
                var newDBUrl = adminWebApp.Sites[0].Url + "/_layouts/sporganizer/CreateContentDatabase.aspx?appid=" + SPContext.Current.Site.WebApplication.Id;
                lnlCreateCdb.Attributes.Add("href", string.Format("javascript:OpenPopUpPage('{0}')", newDBUrl));

                /*end*/
                lnkBtnHideColumn.Visible = false;
                // The remove links for all three filter row groups start hidden on first load.
                LinkButton2.Visible = false; LinkButton4.Visible = false;
                // The evaluation object supplies the day counts shown in the license bar for the
                // evaluation cases below.
                var eval = new Fennodex_LicWebEvaluation();
                var checker = new EvalChecker();
                var an = checker.CheckEval(false, false);
                // Each EvalType check compares against an enum value cast from a number; the
                // registration redirects in this method all come before any picker is bound.
                if (Product.EvalType == (Product.EvalTypeEnum) (0))
                {
                    SPUtility.Redirect("registration.aspx", SPRedirectFlags.Trusted, Context);
                }
                if (Product.EvalType == (Product.EvalTypeEnum) (1))
                {
                    // Builds the license bar text from the current day and the total period, and
                    // points the link at registration.aspx under the current web.
                    licenseHyperLinkButton.Text = "Not licensed. Evaluation ends in " + eval.GetNthDay() +
                                                  " days. <a target='_blank' > Remaining period: " +
                                                  eval.GetTotalPeriod() + " days</a>"; ;
                    licenseHyperLinkButton.NavigateUrl = SPContext.Current.Web.Url +
                                                         "/_layouts/sporganizer/registration.aspx";
                    var li = DORNEMEXServiceClient.GetProxy();
                    var license = li.LicenseDetails();
                    // The fifth entry of the license details is compared with the current site
                    // collection URL; any other value sends the user to registration.
                    var secmessage = license[4];
                    if (!secmessage.Equals(SPContext.Current.Site.Url))
                    {
                        SPUtility.Redirect("registration.aspx", SPRedirectFlags.Trusted, Context);
                    }
                    if (secmessage.Equals("Error"))
                    {
                        SPUtility.Redirect("/_layouts/sporganizer/registration.aspx?isEval=0", SPRedirectFlags.Trusted, Context);
                    }
                }
                

                if (Product.EvalType == (Product.EvalTypeEnum) (3)) //To handle expired zero days license scenario
                {
                    licenseHyperLinkButton.Text = "Not licensed. Evaluation ends in " + eval.GetNthDay() +
                                                  " days. <a target='_blank' > Remaining period: " +
                                                  eval.GetTotalPeriod() + " days</a>"; 
                }
                // Standard and Enterprise license types hide the license bar entirely, even if an
                // evaluation message was set above.
                if (Product.LicenseType == "Standard" || Product.LicenseType == "Enterprise")
                {
                    lictbar.Visible = false; licenseHyperLinkButton.Visible = false;
                }

                if (Product.EvalType == (Product.EvalTypeEnum)(5))
                {
                    if (Product.isEvalPeriodExpired)
                    {
                        SPUtility.Redirect("registration.aspx", SPRedirectFlags.Trusted, Context);
                    }
                }

                // Both pickers are emptied before binding, so the bound list is their only
                // content.
                drpwebapp.Items.Clear();
                drpsrcwebapp.Items.Clear();

                // Bind source & destination web applications drop down controls
                SPWebApplicationCollection _webapps = SPWebService.ContentService.WebApplications;
                // One name-and-ID list, sorted by name in descending order, feeds all three web
                // application pickers, so they list the same entries in the same order; for names
                // Alpha and Beta, Beta comes first.
                var allWebApps = (from webappname in _webapps.Cast<SPWebApplication>()
                                  orderby webappname.Name descending
                                  select new { Text = webappname.Name, Value = webappname.Id }).ToList();

                drpwebapp.DataSource = allWebApps;
                drpwebapp.DataMember = "Value";
                drpwebapp.DataTextField = "Text";
                drpwebapp.DataValueField = "Value";
                drpwebapp.DataBind();

                drpsrcwebapp.DataSource = allWebApps;
                drpsrcwebapp.DataMember = "Value";
                drpsrcwebapp.DataTextField = "Text";
                drpsrcwebapp.DataValueField = "Value";
                drpsrcwebapp.DataBind();

                // Bind existing web application to destination webapps drop down controls of new site creation
                drpexistingwebapp.DataSource = allWebApps;
                drpexistingwebapp.DataMember = "Value";
                drpexistingwebapp.DataTextField = "Text";
                drpexistingwebapp.DataValueField = "Value";
                drpexistingwebapp.DataBind();

                //Bind existeing content databases dropdown with data

                var existwebapplication = _webapps[new Guid(drpexistingwebapp.SelectedValue)];
                var webappContentDatabases =
                    (from coll in existwebapplication.ContentDatabases.Cast<SPContentDatabase>()
                     orderby coll.DisplayName descending
                     select new Tuple<string, Guid>(coll.DisplayName, coll.Id)).ToList();

                drpContentDatabases.DataSource = webappContentDatabases;
                drpContentDatabases.DataMember = "Item2";
                drpContentDatabases.DataTextField = "Item1";
                drpContentDatabases.DataValueField = "Item2";
                drpContentDatabases.DataBind();

                //Bind SPSite Collections

                var webapplication = _webapps[drpwebapp.Items[0].Text];
                if (webapplication.Sites.Count > 0)
                {
                    // Each enumerated site collection is disposed right after its URL and ID are
                    // copied into two separate ListItem objects, one per picker, so the pickers
                    // never share an item.
                    foreach (SPSite sites in webapplication.Sites)
                    {
                        ListItem _item = new ListItem(sites.Url, sites.ID.ToString());
                        ListItem _item1 = new ListItem(sites.Url, sites.ID.ToString());
                        drpDestSite.Items.Add(_item1);
                        drpsrcsite.Items.Add(_item);
                        sites.Dispose();
                    }


                    //Bind <SPWeb> - Sub sites
                    var _dwbdsite = new SPSite(drpDestSite.Items[0].Text);

                    var _swbdsite = new SPSite(drpsrcsite.Items[0].Text);

                    //Bind into CheckboxList
                    var srcwebs = (from web in _swbdsite.AllWebs.Cast<SPWeb>()
                                   select new Tuple<Guid, string, string>(web.ID, web.Url, web.ServerRelativeUrl)
                                       ).ToList();
                    // Each web becomes a tuple of ID, URL and server-relative URL; ToList
                    // materializes the lists before the sites are disposed, so binding no longer
                    // needs the open sites.
                    var destwebs = (from web in _dwbdsite.AllWebs.Cast<SPWeb>()
                                    select new Tuple<Guid, string, string>(web.ID, web.Url, web.ServerRelativeUrl)
                                        ).ToList();
                    // Disposing each site also closes the webs opened through it.
                    _swbdsite.Dispose();
                    _dwbdsite.Dispose();

                    // Source webs go to a check box list so several can be picked, while the
                    // destination takes a single web; both show the URL and carry the web ID as
                    // value.
                    chkSrcWebs.DataSource = srcwebs;
                    chkSrcWebs.DataMember = "Item1";
                    chkSrcWebs.DataTextField = "Item2";
                    chkSrcWebs.DataValueField = "Item1";
                    chkSrcWebs.DataBind();

                    drpDestWebs.DataSource = destwebs;
                    drpDestWebs.DataMember = "Item1";
                    drpDestWebs.DataTextField = "Item2";
                    drpDestWebs.DataValueField = "Item1";
                    drpDestWebs.DataBind();
                }
            }
        }

        /// <summary>
        /// Leaves the page for the list of reports.
        /// </summary>
        protected void ImageButton1_OnClick(object sender, EventArgs e)
        {
            SPUtility.Redirect("/_layouts/sporganizer/listofreports.aspx", SPRedirectFlags.Trusted, Context);
        }

        /// <summary>
        /// Clears the select-all box and lists the webs of the newly chosen source site, opened by
        /// the URL shown in the picker.
        /// </summary>
        protected void drpsrcsite_OnSelectedIndexChanged(object sender, EventArgs e)
        {
            chkselectall.Checked = false;
            chkSrcWebs.Items.Clear();
            var web = new SPSite(drpsrcsite.SelectedItem.Text);
            var srcwebs = (from webs in web.AllWebs.Cast<SPWeb>()
                           select new Tuple<Guid, string, string>(webs.ID, webs.Url, webs.ServerRelativeUrl)
                               ).ToList();
            web.Dispose();
            chkSrcWebs.DataSource = srcwebs;
            chkSrcWebs.DataMember = "Item1";
            chkSrcWebs.DataTextField = "Item2";
            chkSrcWebs.DataValueField = "Item1";
            chkSrcWebs.DataBind();
        }

        /// <summary>
        /// Refills the destination site and web pickers for the web application looked up by its
        /// display name; with no site collections both pickers stay empty.
        /// </summary>
        protected void drpwebapp_SelectedIndexChanged(object sender, EventArgs e)
        {
            var webapplication = SPWebService.ContentService.WebApplications[drpwebapp.SelectedItem.Text];
            drpDestSite.Items.Clear();
            drpDestWebs.Items.Clear();
            if (webapplication.Sites.Count > 0)
            {
                foreach (SPSite sites in webapplication.Sites)
                {
                    ListItem _item = new ListItem(sites.Url, sites.ID.ToString());
                    drpDestSite.Items.Add(_item);
                    sites.Dispose();
                }


                //Bind <SPWeb> - Sub sites
                var _site = new SPSite(drpDestSite.SelectedItem.Text);

                var destwebs = (from web in _site.AllWebs.Cast<SPWeb>()
                                select new Tuple<Guid, string, string>(web.ID, web.Url, web.ServerRelativeUrl)
                                    ).ToList();
                _site.Dispose();

                drpDestWebs.DataSource = destwebs;
                drpDestWebs.DataMember = "Item1";
                drpDestWebs.DataTextField = "Item2";
                drpDestWebs.DataValueField = "Item1";
                drpDestWebs.DataBind();
            }
        }

        /// <summary>
        /// Mirrors the destination handler for the source side, also clearing the select-all box
        /// and the web check boxes so no earlier selection survives.
        /// </summary>
        protected void drpsrcwebapp_SelectedIndexChanged(object sender, EventArgs e)
        {
            chkselectall.Checked = false;
            var webapplication = SPWebService.ContentService.WebApplications[drpsrcwebapp.SelectedItem.Text];
            drpsrcsite.Items.Clear();
            chkSrcWebs.Items.Clear();
            if (webapplication.Sites.Count > 0)
            {
                foreach (SPSite sites in webapplication.Sites)
                {
                    ListItem _item = new ListItem(sites.Url, sites.ID.ToString());
                    drpsrcsite.Items.Add(_item);
                    sites.Dispose();
                }
                //Bind <SPWeb> - Sub sites
                var _src = new SPSite(drpsrcsite.SelectedItem.Text);

                //Bind into CheckboxList
                var srcwebs = (from web in _src.AllWebs.Cast<SPWeb>()
                               select new Tuple<Guid, string, string>(web.ID, web.Url, web.ServerRelativeUrl)
                                   ).ToList();
                _src.Dispose();
                chkSrcWebs.DataSource = srcwebs;
                chkSrcWebs.DataMember = "Item1";
                chkSrcWebs.DataTextField = "Item2";
                chkSrcWebs.DataValueField = "Item1";
                chkSrcWebs.DataBind();
            }
        }

        /// <summary>
        /// Shared by both site radio buttons. Choosing an existing site shows only the existing
        /// site collection panel and resets the web application choice to existing. Choosing a new
        /// site shows the new site collection panel with the existing web application and content
        /// database panels, and resets both of those choices to existing.
        /// </summary>
        protected void rdbNewSite_CheckedChanged(object sender, EventArgs e)
        {
            if (rdbExistingSite.Checked)
            {
                pnlExistingSiteCollection.Visible = true;
                rdbNewWebApp.Checked = false;
                rdbExistingWebApp.Checked = true;
            
                pnlExistingCdb.Visible = false;
                pnlExistingWebApp.Visible = false;
                pnlNewSiteCOllection.Visible = false;
                pnlNewWebApp.Visible = false;
                pnlNewCdb.Visible = false;
            }
            else if (rdbNewSite.Checked)
            {
                rdbNewWebApp.Checked = false;
                rdbNewCdb.Checked = false;

                rdbExistingWebApp.Checked = true;
                rdbExistingCdb.Checked = true;
                pnlNewSiteCOllection.Visible = true;
                pnlExistingSiteCollection.Visible = false;
                pnlExistingCdb.Visible = true;
                pnlExistingWebApp.Visible = true;
                pnlNewWebApp.Visible = false;
                pnlNewCdb.Visible = false;
            }
        }

        /// <summary>
        /// Picking an existing web application shows its panel with the existing content database
        /// panel; picking a new one shows the new web application panel under the new site
        /// collection panel. Both reset the database choice to existing and hide the new database
        /// panel.
        /// </summary>
        protected void rdbNewWebApp_CheckedChanged(object sender, EventArgs e)
        {
            if (rdbExistingWebApp.Checked)
            {
                pnlExistingWebApp.Visible = true;
                pnlExistingSiteCollection.Visible = false;
                pnlExistingCdb.Visible = true;
                pnlNewSiteCOllection.Visible = true;
                pnlNewWebApp.Visible = false;
                rdbNewCdb.Checked = false;
                rdbExistingCdb.Checked = true;
                pnlNewCdb.Visible = false;
            }
            else if (rdbNewWebApp.Checked)
            {
                pnlExistingWebApp.Visible = false;
                pnlExistingSiteCollection.Visible = false;
                pnlExistingCdb.Visible = false;
                pnlNewSiteCOllection.Visible = true;
                pnlNewWebApp.Visible = true;
                rdbNewCdb.Checked = false;
                rdbExistingCdb.Checked = true;
                pnlNewCdb.Visible = false;
            }
        }

        /// <summary>
        /// Switches between the existing and new content database panels while keeping the existing
        /// web application and new site collection panels visible.
        /// </summary>
        protected void rdbDefaultCdb_OnCheckedChanged(object sender, EventArgs e)
        {
            if (rdbExistingCdb.Checked)
            {
                pnlExistingCdb.Visible = true;
                pnlExistingWebApp.Visible = true;
                pnlExistingSiteCollection.Visible = false;
                pnlNewSiteCOllection.Visible = true;
                pnlNewWebApp.Visible = false;
                pnlNewCdb.Visible = false;
            }
            else if (rdbNewCdb.Checked)
            {
                pnlExistingWebApp.Visible = true;
                pnlExistingSiteCollection.Visible = false;
                pnlExistingCdb.Visible = false;
                pnlNewSiteCOllection.Visible = true;
                pnlNewWebApp.Visible = false;
                pnlNewCdb.Visible = true;
            }
        }
        /// <summary>
        /// Rebinds the content database picker to the databases of the web application now
        /// selected, in the same descending-name order as the first load.
        /// </summary>
        protected void drpexistingwebapp_OnSelectedIndexChanged(object sender, EventArgs e)
        {
           drpContentDatabases.Items.Clear();

            SPWebApplicationCollection _webapps = SPWebService.ContentService.WebApplications;

            var webapplication = _webapps[new Guid(drpexistingwebapp.SelectedValue)];

            var webappContentDatabases = (from coll in webapplication.ContentDatabases.Cast<SPContentDatabase>()
                                          orderby coll.DisplayName descending
                                          select new Tuple<string, Guid>(coll.DisplayName, coll.Id)).ToList();

            drpContentDatabases.DataSource = webappContentDatabases;
            drpContentDatabases.DataMember = "Item2";
            drpContentDatabases.DataTextField = "Item1";
            drpContentDatabases.DataValueField = "Item2";
            drpContentDatabases.DataBind();

            var dd = webapplication.Prefixes;
        }

       
        /// <summary>
        /// Which target path runs depends on rdbNewSite and rdbExistingSite; if neither is checked,
        /// only the selected webs are gathered before the operation ends.
        /// </summary>
        protected void btnMerge_OnClick(object sender, EventArgs e)
        {
            // The whole copy request runs inside a long operation so the user sees a wait page,
            // and End redirects to the progress page. A failure is shown on the error page.
            SPLongOperation.Begin(delegate(SPLongOperation longoperation)
            {
                // Both site collections are declared outside the try so the finally block can
                // dispose whichever ones were opened.
                SPSite destSiteColl = null, srcSiteColl = null;
                try
                {
                    var farm = SPFarm.Local;
                    var streamOwner = DORNEMEXServiceClient.GetProxy();
                    var destWebs = new List<Guid>();
                    // Source and destination site collections are opened by the GUIDs held as
                    // picker values, not by URL.
                    destSiteColl = new SPSite(new Guid(drpDestSite.SelectedValue));
                    srcSiteColl = new SPSite(new Guid(drpsrcsite.SelectedValue));
                    // Only the checked web rows are copied; with none, the error page is shown and
                    // nothing reaches the service.
                    var listToTraverse = chkSrcWebs.Items.Cast<ListItem>().Where(item => item.Selected).ToList();
                    if (listToTraverse.Count == 0)
                    {
                        SPUtility.TransferToErrorPage("Unable to find any Folders. Please select at least one folder to merge.");
                    }
                    else
                    {
                        // Each filter set is built only when its box is checked; unchecked sets
                        // reach the service as null.
                        if(chkFilterQuery.Checked)
                        {
                      queryValues=  Query();
                        }
                        if (chklistfilterquery.Checked)
                        {
                            listfilterQueries = listQueryBuilderControl();
                        }
                        if (chkwebfilterquery.Checked)
                        {
                            webfilterQueries = webQueryBuilderControl();
                        }
                       
                        var _siteColl = new CreateWebApp();
                        // destWebs collects the GUIDs of the checked source webs, parsed from the
                        // check box values.
                        foreach (var item in listToTraverse)
                        {
                            destWebs.Add(new Guid(item.Value));
                        }

                        //New site creation 
                        if (rdbNewSite.Checked)
                        {
                            // The new site collection is created first from the title, source
                            // site, chosen web application, content database and owner; its
                            // returned value is then opened to get the root web ID for the service
                            // call.
                            var newSite = _siteColl.SiteColl(txtnewsitecolltitle.Text.Trim(),
                                                             srcSiteColl,
                                                             new Guid(drpexistingwebapp.SelectedValue),
                                                             new Guid(drpContentDatabases.SelectedValue),
                                                             txtsitecollOwner.Text.Trim());
                            var _newsite = new SPSite(newSite);
                            
                            // The service receives IDs, the user's login and token rather than
                            // open objects, together with the radio list index, the permission,
                            // view and hierarchy flags, and the three filter sets.
                            streamOwner.sitecollCreation(newSite, _newsite.RootWeb.ID, srcSiteColl.ID, destWebs,
                                                         SPContext.Current.Web.CurrentUser.LoginName,
                                                         txtnewsitecolltitle.Text.Trim(),
                                                         new Guid(drpexistingwebapp.SelectedValue),
                                                         new Guid(drpContentDatabases.SelectedValue),
                                                         SPContext.Current.Web.CurrentUser.UserToken,
                                                         RadioButtonList1.SelectedIndex,
                                                         rdbPermissionsYes.Checked, rdbViewsYes.Checked, queryValues, listfilterQueries, webfilterQueries, rdbSiteHierarchyYes.Checked);
                            // The opened new site is disposed once the service call returns.
                            _newsite.Dispose();
                        }
                            //to existing site
                        else if (rdbExistingSite.Checked)
                        {
                            // The destination web is opened by the GUID from the destination web
                            // picker, inside the destination site collection, only to pass its ID
                            // on.
                            var destWeb = destSiteColl.OpenWeb(new Guid(drpDestWebs.SelectedValue));
                            
                            streamOwner.existingSiteMerge(destSiteColl.ID, destWeb.ID, srcSiteColl.ID,
                                                                        destWebs,
                                                                        SPContext.Current.Web.CurrentUser.LoginName,
                                                                        SPContext.Current.Web.CurrentUser.UserToken,
                                                                        RadioButtonList1.SelectedIndex,
                                                                        rdbPermissionsYes.Checked,
                                                                        rdbViewsYes.Checked, queryValues, listfilterQueries, webfilterQueries, rdbSiteHierarchyYes.Checked);
                            destWeb.Dispose();
                        }
                    }
                }
                catch (System.Threading.ThreadAbortException)
                {
                    throw;
                }
                catch (Exception err)
                {
                    // Only the exception message is logged; the stack trace and inner exceptions
                    // are dropped. The user sees it on the error page.
                    LoggingService.LogError(LoggingCategory.Unknown, err.Message);
                    SPUtility.TransferToErrorPage(err.Message);
                }
                finally
                {
                    // Disposal happens whether or not the request succeeded.
                    if (srcSiteColl != null) srcSiteColl.Dispose();
                    if (destSiteColl != null) destSiteColl.Dispose();
                }
                // This runs after the try/catch on purpose, so a request that was started ends
                // the long operation on the activity log.
                var url = SPContext.Current.Web.Url + "/_layouts/sporganizer/ActivityLog.aspx";
                longoperation.End(url);
            });
        }

        /// <summary>
        /// Lists the webs of the destination site chosen by URL and binds them to the destination
        /// web picker.
        /// </summary>
        protected void drpdestSite_SelectedIndexChanged(object sender, EventArgs e)
        {
            var _site = new SPSite(drpDestSite.SelectedItem.Text);

            var destwebs = (from web in _site.AllWebs.Cast<SPWeb>()
                            select new Tuple<Guid, string, string>(web.ID, web.Url, web.ServerRelativeUrl)
                                ).ToList();
            _site.Dispose();

            drpDestWebs.DataSource = destwebs;
            drpDestWebs.DataMember = "Item1";
            drpDestWebs.DataTextField = "Item2";
            drpDestWebs.DataValueField = "Item1";
            drpDestWebs.DataBind();
        }

  

        
        
        /// <summary>
        /// Turns each visible item filter row into a QueryBuilder in panel order, mapping a checked
        /// And box to CAMLOperator.And and anything else to Or, then asks the generator for the
        /// CAML text.
        /// </summary>
        private string Query()
        {
            var query = string.Empty;
            var allQbc = new List<QueryBuilder>();

            //taking all visible controls..
            var controlsCollection = pnllistitems.Controls.OfType<QueryBuildControl>().Where(qryCtl => qryCtl.Visible);
            foreach (var item in controlsCollection)
            {
                var qb = new QueryBuilder
                {
                    FieldInternalName = item.FieldName,
                    FieldDisplayName = item.DisplayName,
                    FieldValue = item.FieldValue,
                    IsShownAndOr = item.IsShownAndOr,
                    OperatorName = item.OperatorValue,
                    IsSelectedAndOr = item.IsAndChecked ? CAMLOperator.And : CAMLOperator.Or
                };
                allQbc.Add(qb);
            }

            // The context's site belongs to the request, so it is not disposed here.
            var spsite = SPContext.Current.Site;
            {
                // The CAML is generated against the list at index 1 of the context site's root
                // web.
                var list = spsite.RootWeb.Lists[1];
                var queryGenerator = new ListItemQueryGenerator(list, allQbc);
                query = queryGenerator.GetCAMLQuery();
            }
            return query;
        }

        /// <summary>
        /// Reveals the next filter row. Rows are taken to be shown in panel order, so the visible
        /// count is also the index of the first hidden row: with two visible, controls[2], the
        /// third row, is shown. With four visible before the click, the add link is hidden, since
        /// this click shows the fifth.
        /// </summary>
        protected void lnkBtnAddMoreColumn_Click(object sender, EventArgs e)
        {
            lnkBtnHideColumn.Visible = true;
            var visibleControls = pnllistitems.Controls.OfType<QueryBuildControl>().Where(qryCtl => qryCtl.Visible);
            var count = visibleControls.Count();
            if (count <= 5)
            {
                if (count == 4) lnkBtnAddMoreColumn.Visible = false;
                var controls = (pnllistitems.Controls.OfType<QueryBuildControl>()).ToList();
                controls[count].Visible = true;
            }    
        }

        /// <summary>
        /// Hides the last visible row by its number: with three visible, Filter3 is hidden. A
        /// single row is never hidden; only the remove link goes.
        /// </summary>
        protected void lnkBtnHideColumn_Click(object sender, EventArgs e)
        {
            //hide the last earmarked

            var visibleControls = pnllistitems.Controls.OfType<QueryBuildControl>().Where(qryCtl => qryCtl.Visible);
            var count = visibleControls.Count();

            if (count <= 5)
            {
                if (count == 1)
                {
                    lnkBtnHideColumn.Visible = false;
                }
                else if (count ==2)
                {
                    lnkBtnHideColumn.Visible = true;
                    Filter2.Visible = false;
                }
                else if (count == 3)
                {
                    lnkBtnHideColumn.Visible = true;
                    Filter3.Visible = false;
                }
                else if (count == 4)
                {
                    lnkBtnHideColumn.Visible = true;
                    Filter4.Visible = false;
                }
                else if (count == 5)
                {
                    lnkBtnHideColumn.Visible = true;
                    Filter5.Visible = false;
                }
                
            }
            // The count is taken again after hiding so the add and remove links match the new
            // state: add is hidden at five rows, remove at one; for three rows cut to two, both
            // links show.
            visibleControls = pnllistitems.Controls.OfType<QueryBuildControl>().Where(qryCtl => qryCtl.Visible);
            count = visibleControls.Count();
            if (count == 5)
            {
                lnkBtnAddMoreColumn.Visible = false;
            }
            else
            {
                lnkBtnAddMoreColumn.Visible = true;
            }
            if (count == 1)
            {
                lnkBtnHideColumn.Visible = false;
            }
            else
            {
                lnkBtnHideColumn.Visible = true;
            }
        }

        /// <summary>
        /// Copies each visible list filter row into a ListFilterQuery in panel order and wraps the
        /// list in a ListFilterQueryDetails.
        /// </summary>
        private ListFilterQueryDetails listQueryBuilderControl()
        {
            var query = string.Empty;

            //taking all visible controls..
            var controlsCollection = pnllists.Controls.OfType<listquerybuildcontrol>().Where(qryCtl => qryCtl.Visible);
            var conCollectionCount = controlsCollection.Count();
            var listfilterquerylist = new List<ListFilterQuery>();
           
            foreach (var item in controlsCollection)
            {
                var listfilterQueryInfo = new ListFilterQuery();
                
                // The joiner is And or Or only when the row shows the And/Or choice; otherwise it
                // is an empty string.
                if (item.IsShownAndOr)
                {
                    if (item.IsAndChecked)
                    {
                       listfilterQueryInfo.ListAndChecked="And";
                    }
                    else listfilterQueryInfo.ListAndChecked="Or"; ;
                }else 
                    listfilterQueryInfo.ListAndChecked= string.Empty;

                listfilterQueryInfo.ListFilterOperator = item.listfilterOperator;
                listfilterQueryInfo.ListFilterValue = item.listfilterValue;
                listfilterQueryInfo.ListPropertyName = item.listfilterProperty;
                listfilterquerylist.Add(listfilterQueryInfo);

            }

            var title = new ListFilterQueryDetails {listfilterQueries = listfilterquerylist};

            return title;
        }
        /// <summary>
        /// Same as the list version for the web filter rows, producing WebFilterQuery entries with
        /// an And, Or or empty joiner.
        /// </summary>
        private WebFilterQueryDetails webQueryBuilderControl()
        {
            var webfilterquerylist = new List<WebFilterQuery>();
            var query = string.Empty;

            //taking all visible controls..
            var controlsCollection = pnlwebs.Controls.OfType<webquerybuildcontrol>().Where(qryCtl => qryCtl.Visible);
            var conCollectionCount = controlsCollection.Count();
            foreach (var item in controlsCollection)
            {
                var webfilterQueryInfo = new WebFilterQuery();
                
                if (item.IsShownAndOr)
                {
                    if (item.IsAndChecked)
                    {
                        webfilterQueryInfo.WebAndChecked="And";
                    }
                    else webfilterQueryInfo.WebAndChecked="Or";
                }
                else
                    webfilterQueryInfo.WebAndChecked= string.Empty;

                webfilterQueryInfo.WebFilterOperator = item.webfilterOperator;
                webfilterQueryInfo.WebFilterValue = item.webfilterValue;
                webfilterQueryInfo.WebPropertyName = item.webfilterProperty;
                webfilterquerylist.Add(webfilterQueryInfo);
                
            }
            var title = new WebFilterQueryDetails { webfilterQueries = webfilterquerylist};

            return title;
        }

        /// <summary>
        /// Adds the next list filter row using the same index rule as the item filter add link.
        /// </summary>
        protected void LinkButton1_Click(object sender, EventArgs e)
        {
            LinkButton2.Visible = true;
            var visibleControls = pnllists.Controls.OfType<listquerybuildcontrol>().Where(qryCtl => qryCtl.Visible);
            var count = visibleControls.Count();
            if (count <= 5)
            {
                if (count == 4) LinkButton1.Visible = false;
                var controls = (pnllists.Controls.OfType<listquerybuildcontrol>()).ToList();
                controls[count].Visible = true;
            }    
        }

        /// <summary>
        /// Hides the last visible list filter row, Control2 to Control5, then resets the list add
        /// and remove links from the new count.
        /// </summary>
        protected void LinkButton2_Click(object sender, EventArgs e)
        {

            var visibleControls = pnllists.Controls.OfType<listquerybuildcontrol>().Where(qryCtl => qryCtl.Visible);
            var count = visibleControls.Count();

            if (count <= 5)
            {
                if (count == 1)
                {
                    LinkButton2.Visible = false;
                }
                else if (count ==2)
                {
                    LinkButton2.Visible = true;
                    Control2.Visible = false;
                }
                else if (count == 3)
                {
                    LinkButton2.Visible = true;
                    Control3.Visible = false;
                }
                else if (count == 4)
                {
                    LinkButton2.Visible = true;
                    Control4.Visible = false;
                }
                else if (count == 5)
                {
                    LinkButton2.Visible = true;
                    Control5.Visible = false;
                }
                
            }
            visibleControls = pnllists.Controls.OfType<listquerybuildcontrol>().Where(qryCtl => qryCtl.Visible);
            count = visibleControls.Count();
            if (count == 5)
            {
                LinkButton1.Visible = false;
            }
            else
            {
                LinkButton1.Visible = true;
            }
            if (count == 1)
            {
                LinkButton2.Visible = false;
            }
            else
            {
                LinkButton2.Visible = true;
            }
        }
        /// <summary>
        /// Adds the next web filter row using the same index rule as the item filter add link.
        /// </summary>
        protected void LinkButton3_Click(object sender, EventArgs e)
        {
            LinkButton4.Visible = true;
            var visibleControls = pnlwebs.Controls.OfType<webquerybuildcontrol>().Where(qryCtl => qryCtl.Visible);
            var count = visibleControls.Count();
            if (count <= 5)
            {
                if (count == 4) LinkButton3.Visible = false;
                var controls = (pnlwebs.Controls.OfType<webquerybuildcontrol>()).ToList();
                controls[count].Visible = true;
            }    
        }

        /// <summary>
        /// Hides the last visible web filter row, webqry2 to webqry5, then resets the web add and
        /// remove links from the new count.
        /// </summary>
        protected void LinkButton4_Click(object sender, EventArgs e)
        {

            var visibleControls = pnlwebs.Controls.OfType<webquerybuildcontrol>().Where(qryCtl => qryCtl.Visible);
            var count = visibleControls.Count();

            if (count <= 5)
            {
                if (count == 1)
                {
                    LinkButton4.Visible = false;
                }
                else if (count ==2)
                {
                    LinkButton4.Visible = true;
                    webqry2.Visible = false;
                }
                else if (count == 3)
                {
                    LinkButton4.Visible = true;
                    webqry3.Visible = false;
                }
                else if (count == 4)
                {
                    LinkButton4.Visible = true;
                    webqry4.Visible = false;
                }
                else if (count == 5)
                {
                    LinkButton4.Visible = true;
                    webqry5.Visible = false;
                }
                
            }
            visibleControls = pnlwebs.Controls.OfType<webquerybuildcontrol>().Where(qryCtl => qryCtl.Visible);
            count = visibleControls.Count();
            if (count == 5)
            {
                LinkButton3.Visible = false;
            }
            else
            {
                LinkButton3.Visible = true;
            }
            if (count == 1)
            {
                LinkButton4.Visible = false;
            }
            else
            {
                LinkButton4.Visible = true;
            }
        }

        /// <summary>
        /// Reports whether a TCP socket can be bound to the given port on all local addresses: true
        /// when the bind succeeds, false when building the client throws for any reason, such as a
        /// port in use or one outside 0 to 65535 like 70000. Parsing happens before the try, so
        /// text like abc raises FormatException to the caller.
        /// </summary>
        public static bool checkportUsage(string portNumber)
        {
            int port = Int32.Parse(portNumber);
            try
            {
                using (System.Net.Sockets.TcpClient tt = new System.Net.Sockets.TcpClient(new System.Net.IPEndPoint(System.Net.IPAddress.Any, port)))
                {
                    // The client is disposed on return, releasing the port at once.
                    return true;
                }
            }
            catch
            {
                return false;
            }
        }
    }
}
