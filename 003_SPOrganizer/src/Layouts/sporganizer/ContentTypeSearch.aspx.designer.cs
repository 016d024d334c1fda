namespace SPOrganizer.Layouts.sporganizer
{
    public partial class ContentTypeSearch
    {
        protected global::System.Web.UI.UserControl lictbar;

        protected global::Microsoft.SharePoint.WebControls.SPLinkButton licenseHyperLinkButton;

        protected global::System.Web.UI.UserControl tlbPageTitle;

        protected global::System.Web.UI.WebControls.Label lblPageTitle;

        protected global::System.Web.UI.WebControls.ImageButton ImageButton1;

        protected global::System.Web.UI.WebControls.Panel ctypePanel;

        protected global::System.Web.UI.UserControl tldCtype;

        protected global::Microsoft.SharePoint.WebControls.SPLinkButton btnExport;

        protected global::System.Web.UI.WebControls.Label lblCtype;

        protected global::System.Web.UI.WebControls.DropDownList drpCtype;

        protected global::Microsoft.SharePoint.WebControls.SPGridView grdCtype;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral1;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral settingPageTitleLiteral;

        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow Arrow1;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral2;

        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow arrow2;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral pageTitleLiteral;
    }
}
