namespace SPOrganizer.Layouts.sporganizer
{
    public partial class ImportListCreation
    {
        protected global::System.Web.UI.WebControls.Panel importpanel;

        protected global::System.Web.UI.UserControl lstSelectSection;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral1;

        protected global::System.Web.UI.WebControls.HyperLink lnkSampleImport;

        protected global::System.Web.UI.UserControl lstctrlSection;

        protected global::System.Web.UI.WebControls.FileUpload importsheet;

        protected global::System.Web.UI.UserControl btnsection;

        protected global::System.Web.UI.WebControls.Button btnImport;
    }
}
