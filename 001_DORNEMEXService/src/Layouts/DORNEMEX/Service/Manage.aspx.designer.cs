namespace DORNEMEX.Service.Layouts.DORNEMEX.Service
{
    public partial class Manage
    {
        protected global::System.Web.UI.WebControls.Panel Panel1;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral activateLiteral;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral typeLiteral;

        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral toactivateLiteral;

        protected global::System.Web.UI.WebControls.Panel Panel2;

        protected global::System.Web.UI.WebControls.Panel Panel3;

        protected global::Microsoft.SharePoint.WebControls.InputFormTextBox txtkey;

        protected global::System.Web.UI.UserControl btnAddSection;

        protected global::System.Web.UI.WebControls.Button btnActivate;

        protected global::System.Web.UI.WebControls.Button btnCancel;
    }
}
