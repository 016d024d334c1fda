namespace SPOrganizer.Layouts.sporganizer
{
    public partial class selectdomainmodified
    {
        protected global::System.Web.UI.UserControl lictbar;
        protected global::Microsoft.SharePoint.WebControls.SPLinkButton licenseHyperLinkButton;
        protected global::System.Web.UI.UserControl tlbPageTitle;
        protected global::System.Web.UI.WebControls.Label lblPageTitle;
        protected global::System.Web.UI.WebControls.ImageButton ImageButton1;
        protected global::System.Web.UI.WebControls.TextBox txtDCName;
        protected global::System.Web.UI.WebControls.CheckBox chkCurrentlyLogon;
        protected global::Microsoft.SharePoint.WebControls.InputFormTextBox txtUserName;
        protected global::Microsoft.SharePoint.WebControls.InputFormTextBox txtPassword;
        protected global::System.Web.UI.WebControls.RadioButton rdballuser;
        protected global::System.Web.UI.WebControls.RadioButton rdbdisableduser;
        protected global::System.Web.UI.WebControls.RadioButton rdbDeleteduser;
        protected global::System.Web.UI.WebControls.RadioButton rdblastlogonuser;
        protected global::System.Web.UI.WebControls.TextBox txtdays;
        protected global::System.Web.UI.WebControls.RadioButton rdbUseraccexpire;
        protected global::System.Web.UI.WebControls.TextBox txtfrmdate;
        protected global::System.Web.UI.WebControls.TextBox txttodate;
        protected global::System.Web.UI.WebControls.Button btnOK;
        protected global::System.Web.UI.WebControls.Button btnCancel;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral1;
    }
}
