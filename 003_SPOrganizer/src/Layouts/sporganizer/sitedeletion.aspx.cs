/*
 * Lets a site collection administrator pick subsites of the current site collection from a grid
 * and ask a remote service to delete them. CheckCustomRights gates access, then Page_Load runs
 * license checks on the first request only, which may redirect to the registration page, before
 * filling the grid. The web list is kept in ViewState so postbacks can rebind and prune it without
 * querying again. On delete, the checked rows become WebRemoval entries that go to the service in
 * one DeleteWebs call inside a long-running operation, and then the page redirects to itself.
 */
using System;
using System.Collections.Generic;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Microsoft.SharePoint;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.WebPartPages;
using SPOrganizer.Common.Model;
using DORNEMEX.Service;
using System.Threading;
using SPOrganizer.Common;
using DORNEMEX.Service.DataContext;
using ZalvaVik;

namespace SPOrganizer.Layouts.sporganizer
{
    public partial class sitedeletion : SPOLayoutPageBase
    {
        /// <summary>
        /// The service proxy
        /// </summary>
        private readonly DORNEMEXServiceApplicationProxy serviceProxy = DORNEMEXServiceClient.GetProxy();


        /// <summary>
        /// Gets the page to redirect on cancel.
        /// </summary>
        /// <value>The page to redirect on cancel.</value>
        public override string PageToRedirectOnCancel
        {
            // Page_Load also uses this as the Cancel link's target.
            get { return SPOHelper.listofreportspageurl; }
        }

        protected override void CheckCustomRights()
        {
            // The feature check runs first, so a non-admin on a site collection without the
            // feature gets the error page rather than access denied.
            if (!IsFeatureActiveInCurrentSiteCollection())
            {
                SPUtility.TransferToErrorPage(FeatureNotActiveErrorMessage);
            }
            else if (!SPContext.Current.Web.UserIsWebAdmin)
            {
                SPUtility.HandleAccessDenied(new UnauthorizedAccessException());
            }
        }
        protected void Page_Load(object sender, EventArgs e)
        {
            CancelLink.NavigateUrl = PageToRedirectOnCancel;
            // License checks and grid loading run only on the first GET. Postbacks keep the grid
            // through ViewState.
            if (!IsPostBack)
            {
                Fennodex_LicWebEvaluation obj_lic = new Fennodex_LicWebEvaluation();

                EvalChecker eval = new EvalChecker();
                bool count = eval.CheckEval();

                if (Product.EvalType == Product.EvalTypeEnum.Expired)
                {
                    SPUtility.Redirect("sporganizer/registration.aspx", SPRedirectFlags.RelativeToLayoutsPage, Context);
                }


                // Shows trial text built from the two license calls, for example "License expires
                // in 12 Days (30 days trial period)". It then compares entry 4 of the license
                // details with the current site collection URL and redirects on a mismatch or on
                // the literal marker.
                if (Product.EvalType == Product.EvalTypeEnum.Eval)
                {
                    licenseHyperLinkButton.Text = "License expires in " + obj_lic.GetNthDay() + " Days (" + obj_lic.GetTotalPeriod() + " days trial period)";
                    licenseHyperLinkButton.NavigateUrl = SPContext.Current.Web.Url + "/_layouts/sporganizer/registration.aspx";
                    var proxy = DORNEMEXServiceClient.GetProxy();
                    var licenseDetails = proxy.LicenseDetails();
                    var siteUrl = licenseDetails[4];
                    if (!(string.Equals(SPContext.Current.Site.Url, siteUrl)))
                    {
                        SPUtility.Redirect("sporganizer/registration.aspx", SPRedirectFlags.RelativeToLayoutsPage, Context);
                    }
                    if (string.Equals(siteUrl, "[UNUSED]"))
                    {
                        SPUtility.Redirect("sporganizer/registration.aspx", SPRedirectFlags.RelativeToLayoutsPage, Context);
                    }
                }

                if (Product.EvalType == Product.EvalTypeEnum.NFRLicense)
                {
                    licenseHyperLinkButton.Text = "License expires in " + obj_lic.GetNthDay() + " Days (" + obj_lic.GetTotalPeriod() + " days trial period)";
                }
                // This runs after the text is set, so license types E and F hide the toolbar and
                // link whatever the eval type.
                if ((Product.LicenseType == "E") || (Product.LicenseType == "F"))
                {
                    lictbar.Visible = false;
                    licenseHyperLinkButton.Visible = false;
                }

                if (Product.EvalType == Product.EvalTypeEnum.Consulting)
                {
                    // Consulting licenses are redirected only after their eval period has expired.
                    if (Product.isEvalPeriodExpired)
                    {
                        SPUtility.Redirect("sporganizer/registration.aspx", SPRedirectFlags.RelativeToLayoutsPage, Context);
                    }
                }
                LoadSiteCollectionWeb();
            }
        }


        public string Definition;
        public string remarks;
        /// <summary>
        /// The general catch in btnDelete_Click appends its error text here.
        /// </summary>
        public string exception;

        /// <summary>
        /// Loads the site collection web.
        /// </summary>
        private void LoadSiteCollectionWeb()
        {
            SiteDetials sitedetails = new SiteDetials();
            List<WebDetial> weblist = sitedetails.GetAllSiteWebWithDetails();
            // The list goes into ViewState, so WebDetial must be serializable. BindGrid and
            // DeleteReportAtGridLevel read this copy back.
            ViewState["weblist"] = weblist;
            grdWebRemove.DataSource = weblist;
            grdWebRemove.DataBind();
        }


        protected void ImageButton1_OnClick(object sender, EventArgs e)
        {
            SPUtility.Redirect(SPOHelper.analyticspageurl, SPRedirectFlags.RelativeToLayoutsPage, Context);
        }

        private void BindGrid()
        {
            // If ViewState holds no list, the grid is left as it is.
            List<WebDetial> objlist = ViewState["weblist"] as List<WebDetial>;
            if (objlist != null)
            {
                grdWebRemove.DataSource = objlist;
                grdWebRemove.DataBind();
            }
        }

        /// <summary>
        /// Handles the Click event of the btnDelete control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
        protected void btnDelete_Click(object sender, EventArgs e)
        {
                // Captured so the current user's login name can go with the DeleteWebs request.
                SPWeb waitingOn = SPContext.Current.Web;
                try
                {
                    using (SPLongOperation longOperation = new SPLongOperation(Page))
                    {
                        longOperation.Begin();
                        longOperation.LeadingHTML =
                            "Wait a few minutes, analyzing the site collection.";
                        longOperation.TrailingHTML =
                            "This action may take a while to complete if you have selected many sites.";
                        var webRemovalList = new List<WebRemoval>();


                        // Only checked rows count. Their WebId and ParentWebId come from the
                        // grid's DataKeys at the same row index, so the grid's data keys must
                        // include both fields.
                        foreach (GridViewRow item in grdWebRemove.Rows)
                        {
                            CheckBox deleteCheckBox = item.FindControl("colSelect") as CheckBox;
                            if (!deleteCheckBox.Checked) continue;

                            var webGuid = grdWebRemove.DataKeys[item.RowIndex].Values["WebId"].ToString();
                            var currWebGuid = new Guid(grdWebRemove.DataKeys[item.RowIndex].Values["WebId"].ToString());
                            var parentWebGuid = new Guid(grdWebRemove.DataKeys[item.RowIndex].Values["ParentWebId"].ToString());
                            // Each removal carries the current site collection's ID together with
                            // the selected web's ID.
                            var webRemoval = new WebRemoval
                            {
                                SiteId = SPContext.Current.Site.ID,
                                WebId = currWebGuid
                            };

                            webRemovalList.Add(webRemoval);

                            // Prunes the ViewState list once for each checked row.
                            DeleteReportAtGridLevel(currWebGuid);
                        }

                        // All selected webs go in one call. If nothing is checked, an empty list
                        // is still sent.
                        serviceProxy.DeleteWebs(new WebsCleanupDetails()
                        {
                            webs = webRemovalList,
                        }, waitingOn.CurrentUser.LoginName);




                        // Redirects back to this page's own URL, so the first-request path reloads
                        // the grid afterwards.
                        longOperation.End(Page.Request.RawUrl, SPRedirectFlags.Default, Context, null);
                    }
                }

                catch (TimeoutException)
                {
                    // Passing false keeps the response running instead of aborting the thread.
                    Response.Redirect("listofreports.aspx", false);
                }



                catch (ThreadAbortException x)
                {
                    // A redirect that ends the response can raise this exception. Catching it here
                    // keeps it out of the general handler and its error page.
                    LoggingService.LogError(ULSCategory.SpOrganizer, x.Message);
                }
                catch (Exception x)
                {
                    // Any other failure is logged and then shown through the SharePoint error
                    // page.
                    exception += "serviceProxy exception.are you sure that this farm have DORNEMEX services installed?" + x.Message;
                    LoggingService.LogError(ULSCategory.SpOrganizer, x.Message);
                    SPUtility.TransferToErrorPage(x.Message);
                }
        }


        /// <summary>
        /// Deletes the grid level.
        /// </summary>
        /// <param name="webId">The web id.</param>
        private void DeleteReportAtGridLevel(Guid webId)
        {
            // Removes the web and every entry whose ParentWebId is that web, which covers direct
            // children only. For example, checking A removes A and its child B, but B's child C
            // stays unless C was checked too.
            List<WebDetial> objlist = ViewState["weblist"] as List<WebDetial>;
            if (objlist != null)
            {
                int index = objlist.IndexOf(objlist.Find(item => item.WebId == webId));
                if (index >= 0) objlist.RemoveAt(index);

                // The loop iterates over a copy because Remove changes objlist during the loop.
                foreach (var item in new List<WebDetial>(objlist))
                    if (item.ParentWebId == webId) objlist.Remove(item);
            }

            // Writes the list back, and stores null when no list was present.
            ViewState["weblist"] = objlist;
        }

    }
}
