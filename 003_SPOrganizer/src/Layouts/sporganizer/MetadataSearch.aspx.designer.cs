namespace SPOrganizer.Layouts.sporganizer
{
    public partial class MetadataSearch
    {
        protected global::System.Web.UI.UserControl lictbar;
        protected global::Microsoft.SharePoint.WebControls.SPLinkButton licenseHyperLinkButton;
        protected global::System.Web.UI.UserControl tlbPageTitle;
        protected global::System.Web.UI.WebControls.Label lblPageTitle;
        protected global::System.Web.UI.WebControls.ImageButton ImageButton1;
        protected global::System.Web.UI.UserControl tldCtype;
        protected global::Microsoft.SharePoint.WebControls.SPLinkButton btnExport;
        protected global::System.Web.UI.WebControls.Panel ctypePanel;
        protected global::System.Web.UI.UserControl kwQuerySection;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral SearchDesc;
        protected global::System.Web.UI.UserControl lstctrlSection;
        protected global::System.Web.UI.WebControls.Literal litAll;
        protected global::System.Web.UI.WebControls.Literal litAny;
        protected global::System.Web.UI.WebControls.TextBox txtAllWords;
        protected global::System.Web.UI.WebControls.TextBox txtAnyWords;
        protected global::System.Web.UI.WebControls.Literal litExact;
        protected global::System.Web.UI.WebControls.Literal litNone;
        protected global::System.Web.UI.WebControls.TextBox txtExact;
        protected global::System.Web.UI.WebControls.TextBox txtNoneWords;
        protected global::System.Web.UI.WebControls.Literal litResHead;
        protected global::System.Web.UI.WebControls.DropDownList drpResultType;
        protected global::System.Web.UI.UserControl frmsec1;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral1;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral litNote;
        protected global::System.Web.UI.WebControls.BulletedList blist;
        protected global::System.Web.UI.UserControl FldnamesControl;
        protected global::System.Web.UI.UpdatePanel up1;
        protected global::System.Web.UI.WebControls.Panel pnl;
        protected global::System.Web.UI.UserControl Filter1;
        protected global::System.Web.UI.UserControl Filter2;
        protected global::System.Web.UI.UserControl Filter3;
        protected global::System.Web.UI.UserControl Filter4;
        protected global::System.Web.UI.UserControl Filter5;
        protected global::System.Web.UI.WebControls.LinkButton lnkBtnAddMoreColumn;
        protected global::System.Web.UI.WebControls.LinkButton lnkBtnHideColumn;
        protected global::System.Web.UI.UserControl btnSection;
        protected global::System.Web.UI.WebControls.Button btnOk;
        protected global::Microsoft.SharePoint.WebControls.SPGridView grdSearchResults;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral2;
        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow1;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral3;
        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow2;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral4;
    }
}
