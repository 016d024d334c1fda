namespace SPOrganizer.Layouts.sporganizer
{
    public partial class sitedeletion
    {
        protected global::System.Web.UI.UserControl lictbar;

        protected global::Microsoft.SharePoint.WebControls.SPLinkButton licenseHyperLinkButton;

        protected global::System.Web.UI.UserControl tlbPageTitle;

        protected global::System.Web.UI.WebControls.Label lblPageTitle;

        protected global::System.Web.UI.WebControls.ImageButton ImageButton1;

        protected global::System.Web.UI.UserControl tbar;

        protected global::Microsoft.SharePoint.WebControls.SPLinkButton btnLinkDelete;

        protected global::Microsoft.SharePoint.WebControls.SPLinkButton CancelLink;

        protected global::Microsoft.SharePoint.WebControls.SPGridView grdWebRemove;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral settingTitleLiteral;

        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow Arrow1;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral spmTitleLiteral;

        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow Arrow2;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral pageTitle;

        protected global::Microsoft.SharePoint.WebControls.UIVersionedContent UIVersionedContent1;

        protected global::System.Web.UI.WebControls.SiteMapPath ContentMap;

        protected global::Microsoft.SharePoint.WebControls.UIVersionedContent UIVersionedContent2;
    }
}
