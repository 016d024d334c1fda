namespace SPOrganizer.Layouts.sporganizer
{
    public partial class userremoval
    {
        protected global::System.Web.UI.UserControl lictbar;
        protected global::Microsoft.SharePoint.WebControls.SPLinkButton licenseHyperLinkButton;
        protected global::System.Web.UI.UserControl tlbPageTitle;
        protected global::System.Web.UI.WebControls.Label lblPageTitle;
        protected global::System.Web.UI.WebControls.ImageButton ImageButton1;
        protected global::System.Web.UI.WebControls.Panel pnlnoexception;
        protected global::Microsoft.SharePoint.WebControls.SPLinkButton btnRemoveuser;
        protected global::Microsoft.SharePoint.WebControls.SPLinkButton CancelLink;
        protected global::Microsoft.SharePoint.WebControls.SPGridView grdUsers;
        protected global::System.Web.UI.WebControls.Panel pnlexception;
    }
}
