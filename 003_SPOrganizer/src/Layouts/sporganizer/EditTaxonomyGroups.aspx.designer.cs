namespace SPOrganizer.Layouts.sporganizer
{
    public partial class EditTaxonomyGroups
    {
        protected global::Microsoft.SharePoint.WebControls.SPGridView SPGridView1;

        protected global::System.Web.UI.UserControl btnUpdateSection;

        protected global::System.Web.UI.WebControls.Button btnEditGroup;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral1;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral pEncodedLiteral1;

        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow1;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral pEncodedLiteral2;

        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow2;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral2;
    }
}
