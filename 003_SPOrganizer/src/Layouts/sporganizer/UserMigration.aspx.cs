/*
 * Copies or moves selected users from one site group to another in the current site collection
 * through the service proxy. On first load it checks the product's evaluation and license state,
 * redirecting to license pages when needed. It then fills both group drop-downs with every site
 * group name and lists the users of the first group. Changing the source group reloads the user
 * check boxes. OK sends the checked login names to the proxy's move or copy call and redirects to
 * the admin page.
 */
using System;
using System.Linq;
using System.Web.UI;
using SPOrganizer.Common.Model;
using ZalvaVik;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.WebControls;
using System.Collections.Generic;
using System.Web.UI.WebControls;
using DORNEMEX.Service;

namespace SPOrganizer.Layouts.sporganizer
{
    public class UserMigration : SPOLayoutPageBase
   {
        #region Events
        protected global::System.Web.UI.UserControl lictbar;

        protected global::Microsoft.SharePoint.WebControls.SPLinkButton licenseHyperLinkButton;

        protected global::System.Web.UI.UserControl tlbPageTitle;

        protected global::System.Web.UI.WebControls.Label lblPageTitle;

        protected global::System.Web.UI.WebControls.ImageButton ImageButton1;

        protected global::System.Web.UI.WebControls.Panel migratepanel;

        protected global::System.Web.UI.UserControl grupselectsection;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral1;

        protected global::System.Web.UI.UserControl grupctrlsection;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral srcgrupliteral;

        protected global::System.Web.UI.WebControls.DropDownList drpsrcgrup;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral5;

        protected global::System.Web.UI.WebControls.DropDownList drpdestgrup;

        protected global::System.Web.UI.UserControl userctrlsection;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral userselectionliteral;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral litNote;

        protected global::System.Web.UI.WebControls.BulletedList blist;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral usertitle;

        protected global::Microsoft.SharePoint.WebControls.InputFormCheckBoxList chkboxusers;

        protected global::System.Web.UI.WebControls.CheckBox chkselectall;

        protected global::System.Web.UI.WebControls.RadioButton rdbmove;

        protected global::System.Web.UI.WebControls.RadioButton rdbcopy;

        protected global::System.Web.UI.UserControl btnsection;

        protected global::System.Web.UI.WebControls.Button btnOK;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral ReportsTitle;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral2;

        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow1;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral3;

        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow2;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral4;

        protected void Page_Load(object sender, EventArgs e)
        {
            // License checks and list filling happen only on the first request; postbacks keep the
            // lists from view state.
            if (!IsPostBack)
            {
                Fennodex_LicWebEvaluation rsvk = new Fennodex_LicWebEvaluation();
                EvalChecker ec = new EvalChecker();
                bool issuccess = ec.CheckEval(false, false);
                // Any expired evaluation sends the user to the license-key page.
                if (Product.EvalType == Product.EvalTypeEnum.Expired)
                {
                    SPUtility.Redirect(Constants.Page_Licensekeynotset, SPRedirectFlags.Default | SPRedirectFlags.UseSource | SPRedirectFlags.RelativeToLayoutsPage, Context);
                }
                if (Product.EvalType == Product.EvalTypeEnum.Eval)
                {
                    // Shows the evaluation progress as the eval text, the current day, the out-of
                    // text, the total period and the days text.
                    licenseHyperLinkButton.Text = Constants.ProductName_EvalText + rsvk.GetNthDay() + Constants.OutOf + rsvk.GetTotalPeriod() + Constants.Days;
                    licenseHyperLinkButton.NavigateUrl = SPContext.Current.Web.Url + Constants.LicenseURL;
                    var proxy = DORNEMEXServiceClient.GetProxy();
                    var lic = proxy.LicenseDetails();
                    // The fifth entry of the license details must equal the site collection URL;
                    // any other value redirects to the license-key page.
                    string encodedString = lic[4];
                    if (!string.Equals(SPContext.Current.Site.Url, encodedString))
                    {
                        SPUtility.Redirect(Constants.Page_Licensekeynotset, SPRedirectFlags.Default | SPRedirectFlags.UseSource | SPRedirectFlags.RelativeToLayoutsPage, Context);
                    }
                    // A value equal to BPSKey leads to the license validation page instead.
                    if (string.Equals(encodedString, Constants.BPSKey))
                    {
                        SPUtility.Redirect(Constants.Page_Licensevalidate, SPRedirectFlags.Default | SPRedirectFlags.UseSource | SPRedirectFlags.RelativeToLayoutsPage, Context);
                    }
                    
                }
                if (Product.EvalType == Product.EvalTypeEnum.NFRLicense)
                {
                    // NFR licenses show the license type, the number-of-sites text and the
                    // valid-until date.
                    licenseHyperLinkButton.Text = Product.LicenseType + Constants.NumberOfSites + Product.ValidUntilDate;
                }
                // DEMO and STORE licenses hide the license bar and link, whatever text was set
                // above.
                if (Product.LicenseType == Constants.DEMO || Product.LicenseType == Constants.STORE)
                {
                    this.lictbar.Visible = false;
                    this.licenseHyperLinkButton.Visible = false;
                }
                // Same target as the first expired check, but this one also requires
                // isEvalPeriodExpired.
                if (Product.EvalType == Product.EvalTypeEnum.Expired)
                {
                    if (Product.isEvalPeriodExpired)
                    {
                        //Redirect to Licence Key Page
                        SPUtility.Redirect(Constants.Page_Licensekeynotset,
                                           SPRedirectFlags.Default | SPRedirectFlags.UseSource |
                                           SPRedirectFlags.RelativeToLayoutsPage, Context);
                    }
                    
                }

                SPWeb mySite = SPContext.Current.Web;
                SPGroupCollection groupCol = mySite.SiteGroups;
                // Both lists get the same names in collection order; later handlers look groups up
                // by this name.
                foreach (SPGroup group in groupCol)
                {
                    drpsrcgrup.Items.Add(group.Name);
                    drpdestgrup.Items.Add(group.Name);
                }
                
                // The default destination is the second group when at least two site groups
                // exist.
                if (drpdestgrup.Items.Count > 1)
                {
                    // Index 1 is chosen so that source and destination do not start on the same
                    // group.
                    drpdestgrup.SelectedIndex = 1;
                }
                chkboxusers.Items.Clear();
                // Matches the source drop-down's default index 0, so the check boxes show that
                // group's users.
                var sgroup = mySite.SiteGroups[0];
                foreach(SPUser user in sgroup.Users)
                {
                    chkboxusers.Items.Add(user.LoginName);
                }
            }
            
        }

        /// <summary>
        /// Reloads the check boxes for the newly chosen source group and clears select-all, since
        /// earlier selections no longer apply.
        /// </summary>
        protected void drpsrcgrup_CheckedChanged(object sender, EventArgs e)
        {
            chkselectall.Checked = false;
            chkboxusers.Items.Clear();
            SPWeb mySite = SPContext.Current.Web;
            var grp = mySite.SiteGroups[drpsrcgrup.SelectedItem.Text];
            foreach (SPUser user in grp.Users)
            {
                chkboxusers.Items.Add(user.LoginName);
            }
        }
        protected void btnMigrate_Click(object sender, EventArgs e)
        {
            // Move is used only when its radio button is checked; otherwise, including when
            // neither is checked, the users are copied.
            if (rdbmove.Checked)
            {
                List<string> migrateusers = new List<string>();
                // The item text holds each user's login name, so only names are sent to the
                // service; an empty selection still produces a call.
                var items = chkboxusers.Items.Cast<ListItem>().Where(item => item.Selected).ToList();
                foreach (var item1 in items)
                {
                    var user = item1;
                    migrateusers.Add(user.Text);
                }
                var proxy = DORNEMEXServiceClient.GetProxy();
                // Site, web and caller are passed by ID and login so the service can act on the
                // same site collection.
                proxy.UserMigrateMove(SPContext.Current.Site.ID, SPContext.Current.Web.ID, SPContext.Current.Web.CurrentUser.LoginName, drpsrcgrup.SelectedItem.Text, drpdestgrup.SelectedItem.Text, migrateusers);
            }
            else
            {
                List<string> migrateusers = new List<string>();
                var itemsa = chkboxusers.Items.Cast<ListItem>().Where(item => item.Selected).ToList();
                foreach (var item1 in itemsa)
                {
                    var user = item1;
                    migrateusers.Add(user.Text);
                }
                var proxy = DORNEMEXServiceClient.GetProxy();
                proxy.UserMigrateCopy(SPContext.Current.Site.ID, SPContext.Current.Web.ID, SPContext.Current.Web.CurrentUser.LoginName, drpsrcgrup.SelectedItem.Text, drpdestgrup.SelectedItem.Text, migrateusers);
            }
            
            // Both branches end on the same admin page once the proxy call returns.
            SPUtility.Redirect(Constants.Page_UMAdmin, SPRedirectFlags.UseSource, Context);

        }
        protected void ImageButton1_OnClick(object sender, EventArgs e)
        {
            // The image button leaves the page without migrating anyone.
            SPUtility.Redirect(Constants.Page_UMAdmin, SPRedirectFlags.Default | SPRedirectFlags.UseSource | SPRedirectFlags.RelativeToLayoutsPage, Context);
        }
        #endregion
    }

}
