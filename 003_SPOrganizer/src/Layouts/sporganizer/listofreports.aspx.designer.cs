namespace SPOrganizer.Layouts.sporganizer
{
    public partial class listofreports
    {
        protected global::Microsoft.SharePoint.WebControls.ScriptLink ScriptLink1;
        protected global::System.Web.UI.UserControl lictbar;
        protected global::Microsoft.SharePoint.WebControls.SPLinkButton licenseHyperLinkButton;
        protected global::System.Web.UI.UserControl ToolBar1;
        protected global::System.Web.UI.WebControls.Label lblPageTitle;
        protected global::System.Web.UI.WebControls.Panel pnlmain;
        protected global::System.Web.UI.UserControl LinkSection2;
        protected global::System.Web.UI.WebControls.HyperLink lnkMetadatatoExcel;
        protected global::System.Web.UI.WebControls.HyperLink newFieldlink;
        protected global::System.Web.UI.WebControls.HyperLink newlistlink;
        protected global::System.Web.UI.WebControls.Button Button1;
        protected global::System.Web.UI.UserControl LinkSection3;
        protected global::System.Web.UI.WebControls.HyperLink lnkViewer;
        protected global::System.Web.UI.WebControls.HyperLink lnkImportMetadata;
        protected global::System.Web.UI.WebControls.HyperLink lnkUpdateMetadata;
        protected global::System.Web.UI.UserControl lnlCopyMerge;
        protected global::System.Web.UI.WebControls.HyperLink lnkMerge;
        protected global::System.Web.UI.WebControls.HyperLink copysites;
        protected global::System.Web.UI.UserControl lnktaxmgt;
        protected global::System.Web.UI.WebControls.HyperLink lnkCreateObjects;
        protected global::System.Web.UI.UserControl LinkSection6;
        protected global::System.Web.UI.WebControls.HyperLink lnkContentTypeSearch;
        protected global::System.Web.UI.WebControls.HyperLink lnkMetadataSearch;
        protected global::System.Web.UI.UserControl LinkSection1;
        protected global::System.Web.UI.WebControls.HyperLink lnkSiteDelete;
        protected global::System.Web.UI.WebControls.HyperLink lnkListQueryBuilder;
        protected global::System.Web.UI.WebControls.HyperLink lnkItemQueryBuilder;
        protected global::System.Web.UI.UserControl LinkSection7;
        protected global::System.Web.UI.WebControls.HyperLink lnkUserDelete;
        protected global::System.Web.UI.WebControls.HyperLink lnkUserMigration;
        protected global::System.Web.UI.UserControl LinkSection4;
        protected global::System.Web.UI.WebControls.HyperLink lnkfeature;
        protected global::System.Web.UI.UserControl LinkSection5;
        protected global::System.Web.UI.WebControls.HyperLink lnkRecyledItemsLog;
        protected global::System.Web.UI.WebControls.HyperLink lnkDeleteItemsLog;
        protected global::System.Web.UI.WebControls.HyperLink lnkActivityLog;
        protected global::System.Web.UI.UserControl helpsection;
        protected global::System.Web.UI.WebControls.HyperLink lnkAbout;
        protected global::System.Web.UI.WebControls.HyperLink lnkOnlineHelp;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral2;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral1;
        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow1;
        protected global::Microsoft.SharePoint.WebControls.UIVersionedContent UIVersionedContent1;
        protected global::System.Web.UI.WebControls.SiteMapPath ContentMap;
        protected global::Microsoft.SharePoint.WebControls.UIVersionedContent UIVersionedContent2;
    }
}
