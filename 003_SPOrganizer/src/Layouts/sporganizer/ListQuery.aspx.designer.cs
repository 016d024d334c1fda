namespace SPOrganizer.Layouts.sporganizer
{
    public partial class ListQuery
    {
        protected global::System.Web.UI.UserControl lictbar;
        protected global::Microsoft.SharePoint.WebControls.SPLinkButton licenseHyperLinkButton;
        protected global::System.Web.UI.UserControl tlbPageTitle;
        protected global::System.Web.UI.WebControls.Label lblPageTitle;
        protected global::System.Web.UI.WebControls.ImageButton ImageButton1;
        protected global::System.Web.UI.WebControls.Panel noerrorpanel;
        protected global::System.Web.UI.UserControl inSection1;
        protected global::System.Web.UI.UserControl insectionfrmctrl1;
        protected global::System.Web.UI.WebControls.DropDownList drplist;
        protected global::System.Web.UI.UserControl isSection2;
        protected global::System.Web.UI.UserControl frmctrl2;
        protected global::System.Web.UI.WebControls.RadioButton rdbApplicationYes;
        protected global::System.Web.UI.WebControls.RadioButton rdbApplicationNo;
        protected global::System.Web.UI.UserControl rootLevelSection;
        protected global::System.Web.UI.UserControl rootLevelFrmCtrl;
        protected global::System.Web.UI.WebControls.RadioButton rdbInclueAllWebYes;
        protected global::System.Web.UI.WebControls.RadioButton rdbIncludeAllWebNo;
        protected global::System.Web.UI.UserControl btnSection;
        protected global::System.Web.UI.WebControls.Button btnOK;
        protected global::System.Web.UI.WebControls.Panel errorpanel;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral errormsg;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral1;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral settingPageTitleLiteral;
        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow Arrow1;
        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow arrow2;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral pageTitleLiteral;
        protected global::Microsoft.SharePoint.WebControls.UIVersionedContent UIVersionedContent1;
        protected global::System.Web.UI.WebControls.SiteMapPath ContentMap;
        protected global::Microsoft.SharePoint.WebControls.UIVersionedContent UIVersionedContent2;
    }
}
