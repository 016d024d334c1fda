/*
 * Code-behind for the license page. On first load it refreshes the shared license state and shows
 * its display name. Both buttons return to the first site of the local Central Administration web
 * application, and Activate first sends the entered key to the service.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Microsoft.SharePoint;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.WebPartPages;
using Microsoft.SharePoint.Administration;


namespace DORNEMEX.Service.Layouts.DORNEMEX.Service
{
    public partial class Manage : LayoutsPageBase
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            if (!Page.IsPostBack)
            {
                ZalvaVik.Fennodex_LicWebEvaluation eval = new ZalvaVik.Fennodex_LicWebEvaluation();
                global::DORNEMEX.Service.Metadata.EvalChecker evalchecker = new global::DORNEMEX.Service.Metadata.EvalChecker();
                // CheckEval fills the static Product fields that the next line reads.
                evalchecker.CheckEval(false, false);
                // Concatenating a null display name leaves just "License Type: ".
                typeLiteral.Text = "License Type: " + global::DORNEMEX.Service.Metadata.Product.LicenseDisplayName;
            }

        }
        protected void btnActivate_Click(object sender, EventArgs e)
        {
            var proxy = DORNEMEXServiceClient.GetProxy();
            // The key is trimmed before it goes to the service proxy.
            proxy.ProductActivate(txtkey.Text.Trim());
            SPAdministrationWebApplication ProgramSite = SPAdministrationWebApplication.Local;
            // Passing false does not end the response, so the rest of the page lifecycle still
            // runs.
            Response.Redirect(ProgramSite.Sites[0].Url, false);
            
        }
        protected void btnCancel_Click(object sender, EventArgs e)
        {
            SPAdministrationWebApplication ProgramSite = SPAdministrationWebApplication.Local;
            
            Response.Redirect(ProgramSite.Sites[0].Url, false);
            
        }
    }
}
