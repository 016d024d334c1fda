namespace SPOrganizer.Layouts.sporganizer
{
    public partial class Viewer
    {
        protected global::System.Web.UI.UserControl lictbar;

        protected global::Microsoft.SharePoint.WebControls.SPLinkButton licenseHyperLinkButton;

        protected global::System.Web.UI.UserControl tlbPageTitle;

        protected global::System.Web.UI.WebControls.Label lblPageTitle;

        protected global::System.Web.UI.WebControls.ImageButton ImageButton1;

        protected global::System.Web.UI.WebControls.Panel BulkPanel;

        protected global::System.Web.UI.UserControl fldsection;

        protected global::System.Web.UI.WebControls.Label Label1;

        protected global::System.Web.UI.WebControls.TreeView TreeView2;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral emptytreeliteral;

        protected global::System.Web.UI.UserControl ColumnNamesControl;

        protected global::Microsoft.SharePoint.WebControls.SPGridView SPGridView1;

        protected global::Microsoft.SharePoint.WebControls.SPGridView SPGridView2;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral emptygridview;

        protected global::System.Web.UI.UserControl btnUpdateSection;

        protected global::System.Web.UI.WebControls.Button btnUpdate;

        protected global::System.Web.UI.WebControls.Button btnExport;

        protected global::System.Web.UI.WebControls.Button btnAddColumn;

        protected global::System.Web.UI.WebControls.Button btnAddNewColumn;

        protected global::System.Web.UI.WebControls.Button btnDelete;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral1;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral pEncodedLiteral1;

        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow1;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral pEncodedLiteral2;

        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow2;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral2;
    }
}
