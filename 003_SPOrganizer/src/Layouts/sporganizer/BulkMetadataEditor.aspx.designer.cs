namespace SPOrganizer.Layouts.sporganizer
{
    public partial class BulkMetadataEditor
    {
        protected global::System.Web.UI.UserControl lictbar;
        protected global::Microsoft.SharePoint.WebControls.SPLinkButton licenseHyperLinkButton;
        protected global::System.Web.UI.UserControl tlbPageTitle;
        protected global::System.Web.UI.WebControls.Label lblPageTitle;
        protected global::System.Web.UI.WebControls.ImageButton ImageButton1;
        protected global::System.Web.UI.WebControls.Panel BulkPanel;
        protected global::System.Web.UI.UserControl fldsection;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral3;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral litNote;
        protected global::System.Web.UI.WebControls.BulletedList blist;
        protected global::System.Web.UI.UserControl ColumnNamesControl;
        protected global::Microsoft.SharePoint.WebControls.InputFormCheckBoxList lstCheckBoxs;
        protected global::Microsoft.SharePoint.WebControls.SPGridView grdUpdateDetails;
        protected global::System.Web.UI.UserControl btnSection;
        protected global::System.Web.UI.WebControls.Button btnOk;
        protected global::System.Web.UI.UserControl btnUpdateSection;
        protected global::System.Web.UI.WebControls.Button btnUpdate;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral1;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral settingPageTitleLiteral;
        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow Arrow1;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral2;
        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow arrow2;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral pageTitleLiteral;
    }
}
