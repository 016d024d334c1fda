/*
 * Shows the activity log in a paged grid, after licence checks on the first request. Page_Load
 * reads the licence state held in static Product properties and may redirect to the registration
 * page. It also sets the text of the buy-now link, or hides the licence bar for full licences.
 * BindData asks the service proxy for entries filtered by the radio choice and the current login,
 * and the paging and radio handlers call it again. A timeout sends the user to a busy page, and
 * any other error is only logged.
 */
using System;
using System.Collections.Generic;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using DORNEMEX.Service;
using ZalvaVik;

namespace SPOrganizer.Layouts.sporganizer
{
    public partial class ActivityLog : SPOLayoutPageBase
    {
        SPWeb oweb = SPContext.Current.Web;
        /// <summary>
        /// Filter label sent to the service. BindData sets it again from the radio button on every
        /// call, so no value is kept between requests.
        /// </summary>
        public string ActionOption;
        #region Page Events
        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
                // Licence checks and the first binding run only on the first request. Postbacks
                // rebind through the paging and radio handlers instead.
                if (!Page.IsPostBack)
                {
                    Fennodex_LicWebEvaluation objEval = new Fennodex_LicWebEvaluation();
                    SPOrganizer.Common.Model.EvalChecker objEvalChecker = new SPOrganizer.Common.Model.EvalChecker();
                    bool isValid = objEvalChecker.CheckEval(false, false);

                    if (SPOrganizer.Common.Model.Product.EvalType == SPOrganizer.Common.Model.Product.EvalTypeEnum.Expired)
                    {
                        SPUtility.Redirect("/_layouts/sporganizer/registration.aspx", SPRedirectFlags.Default | SPRedirectFlags.UseSource | SPRedirectFlags.DoNotUseAppPath | SPRedirectFlags.Static, this.Context);
                    }
                    if (SPOrganizer.Common.Model.Product.EvalType == SPOrganizer.Common.Model.Product.EvalTypeEnum.Eval)
                    {
                        // Shows how far the trial has run as day/total. For example, GetNthDay 12
                        // and GetTotalPeriod 30 give "(12/30)".
                        licenseHyperLinkButton.Text = "Pelmetro Transform License - Buy Now (" + objEval.GetNthDay() + "/" + objEval.GetTotalPeriod() + ")";
                        this.licenseHyperLinkButton.NavigateUrl = SPContext.Current.Web.Url + "/_layouts/sporganizer/registration.aspx";
                        //Check if user tries to use a trial license on a site other than the one who activated it
                        var svc = DORNEMEXServiceClient.GetProxy();
                        // The fifth entry of the licence details is compared with this site URL. An
                        // Eval trial on another site collection, or one still "NotActivated", is
                        // sent to the licence page.
                        List<string> arrLicenseDetails = svc.LicenseDetails();
                        // If the list has fewer than five entries, this indexing throws. The
                        // general handler below then logs it, and the grid is left unbound.
                        string licKey = arrLicenseDetails[4];
                        if (!SPContext.Current.Site.Url.Equals(licKey))
                            SPUtility.Redirect("/_layouts/sporganizer/registration.aspx", SPRedirectFlags.Default | SPRedirectFlags.UseSource | SPRedirectFlags.DoNotUseAppPath | SPRedirectFlags.Static, this.Context);
                        if (licKey.Equals("NotActivated"))
                            SPUtility.Redirect("/_layouts/sporganizer/registration.aspx", SPRedirectFlags.Default | SPRedirectFlags.UseSource | SPRedirectFlags.DoNotUseAppPath | SPRedirectFlags.Static, this.Context);
                    }
                    if (SPOrganizer.Common.Model.Product.EvalType == SPOrganizer.Common.Model.Product.EvalTypeEnum.NFRLicense)
                    {
                        licenseHyperLinkButton.Text = "Pelmetro Transform License - Buy Now (" + objEval.GetNthDay() + "/" + objEval.GetTotalPeriod() + ")";
                    }


                    // Professional and Enterprise licences hide both the bar and the link, even
                    // when link text was set above.
                    if (SPOrganizer.Common.Model.Product.LicenseType == "Professional" || SPOrganizer.Common.Model.Product.LicenseType == "Enterprise")
                    {
                        lictbar.Visible = false;
                        licenseHyperLinkButton.Visible = false;
                    }

                    // A Consulting evaluation is redirected only once its period is over.
                    if (SPOrganizer.Common.Model.Product.EvalType == SPOrganizer.Common.Model.Product.EvalTypeEnum.Consulting)
                    {
                        if (SPOrganizer.Common.Model.Product.isEvalPeriodExpired)
                        {
                            SPUtility.Redirect("/_layouts/sporganizer/registration.aspx", SPRedirectFlags.Default | SPRedirectFlags.UseSource | SPRedirectFlags.DoNotUseAppPath | SPRedirectFlags.Static, this.Context);
                        }
                    }
                    SPSite spSite1 = SPContext.Current.Site;
                    {
                        // Fills the grid for the first request; later fills come from the event
                        // handlers.
                        BindData();

                    }
                }
            }
            catch (System.TimeoutException ex)
            {
                // Passing false lets the response finish normally instead of ending the request at
                // once.
                Page.Response.Redirect("/_layouts/sporganizer/SIObusy.aspx", false);
            }
            catch (Exception ex)
            {
                // Message and stack trace are joined with "--->" into one log entry, and the page
                // renders without rethrowing.
                SPOrganizer.Common.Model.LoggingService.LogError("DORNEMEX - ClassName : 'ActivityLog' - PageLoad() :", ex.Message + "--->" + ex.StackTrace);              
            }
        }

        /// <summary>
        /// The new page index is stored before rebinding, so DataBind renders the page that was
        /// asked for.
        /// </summary>
        protected void grdViewActivity_PageIndexChanging(object sender, GridViewPageEventArgs e)
        {
            grdViewActivity.PageIndex = e.NewPageIndex;
            this.BindData();
        }

        #endregion

        #region Methods


        /// <summary>
        /// Works out the filter from the radio button on each call, so the result is the same
        /// whether it runs from load, paging or the radio handler. If no proxy comes back, the grid
        /// is left as it was.
        /// </summary>
        public void BindData()
        {
            var svc = DORNEMEXServiceClient.GetProxy();
            
            if (svc != null)
            {
                if (rdbMyActions.Checked)
                    ActionOption = "My Actions";
                else
                    ActionOption = "All Actions";
                grdViewActivity.PagerTemplate = null;

              
                svc.GetActivityLogEntries(ActionOption, SPContext.Current.Web.CurrentUser.LoginName);
                // The filter label is passed as is, together with the current user's login name,
                // and the returned entries become the grid's data source.
                grdViewActivity.DataSource = svc.GetActivityLogEntries(ActionOption, SPContext.Current.Web.CurrentUser.LoginName);
                grdViewActivity.DataBind();
            }
        }

        /// <summary>
        /// Sets the same value BindData derives itself, then rebinds with the new filter.
        /// </summary>
        protected void ActionOption_CheckedChanged(object sender, EventArgs e)
        {
            if (rdbMyActions.Checked)
                ActionOption = "My Actions";
            else
                ActionOption = "All Actions";
            BindData();
        }

        /// <summary>
        /// UseSource lets a Source query parameter decide where the redirect goes.
        /// </summary>
        protected void ImageButton1_OnClick(object sender, EventArgs e)
        {
            SPUtility.Redirect(ApplicationConstants.RECYCLELOGAPPPAGE, SPRedirectFlags.Static | SPRedirectFlags.UseSource | SPRedirectFlags.Trusted, this.Context);
        }
    }

    #endregion
}
