namespace SPOrganizer.Layouts.sporganizer
{
    public partial class AddTaxonomyGroups
    {
        protected global::Microsoft.SharePoint.WebControls.SPGridView SPGridView1;

        protected global::System.Web.UI.UserControl btnUpdateSection;

        protected global::System.Web.UI.WebControls.Button btnAddNewRow;

        protected global::System.Web.UI.WebControls.Button btnCreateTaxGroup;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral1;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral pEncodedLiteral1;

        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow1;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral pEncodedLiteral2;

        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow2;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral2;
    }
}
