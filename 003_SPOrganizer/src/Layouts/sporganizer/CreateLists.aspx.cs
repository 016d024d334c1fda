/*
 * Serves a layouts page where a user fills in one grid row per new list (name, description,
 * template and quick launch choice) and creates the checked rows in the current web. On first load
 * it checks the product's license state, which can redirect to the registration page, and binds a
 * one-row grid. Each row's template drop-down lists eleven built-in names followed by the site's
 * custom list templates. The add-more handler saves the entered values to view state, grows the
 * grid by a row, rebinds it and puts the values back through SetPreviousData. The create handler
 * runs inside a long operation, adds each list, writes audit entries through the service proxy and
 * then redirects to the reports page.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.WebControls;
using DORNEMEX.Service;

using SPOrganizer.Common.Model;
namespace SPOrganizer.Layouts.sporganizer
{
    public class CreateLists : SPOLayoutPageBase
    {
        protected UserControl lictbar;
        protected SPLinkButton licenseHyperLinkButton;
        protected UserControl ToolBar1;
        protected Label lblPageTitle;
        protected ImageButton ImageButton1;
        protected Panel BulkPanel;
        protected UserControl fldsection;
        protected EncodedLiteral litname;
        protected UserControl lstctrlSection;
        protected SPGridView SPGridView1;
        protected ImageButton ImgBtnAddMore;
        protected UserControl btnUpdateSection;
        protected Button btnImportList;
        protected Button btnCreateList;
        protected EncodedLiteral EncodedLiteral1;
        protected EncodedLiteral pEncodedLiteral1;
        protected ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow1;
        protected EncodedLiteral pEncodedLiteral2;
        protected ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow2;
        protected EncodedLiteral EncodedLiteral2;

        /// <summary>
        /// Proxy created when the page object is constructed; btnCreateList_OnClick fetches a fresh
        /// one before using it.
        /// </summary>
        DORNEMEXServiceApplicationProxy objwcfProxy = DORNEMEXServiceClient.GetProxy();
        protected void Page_Load(object sender, EventArgs e)
        {
            // License checks and the first grid binding run only on the initial GET; on postbacks
            // the grid is rebuilt from view state and the posted control values.
            if (!Page.IsPostBack)
            {
                ZalvaVik.Fennodex_LicWebEvaluation objEvalApp = new ZalvaVik.Fennodex_LicWebEvaluation();
                
                EvalChecker EvalCheck = new EvalChecker(); bool IsValidOwner = EvalCheck.CheckEval(false, false);
                // An expired license sends the user to the registration page before any grid is
                // built.
                if (Product.EvalType == Product.EvalTypeEnum.Expired)
                {
                    SPUtility.Redirect("sporganizer/registration.aspx", SPRedirectFlags.UseSource | SPRedirectFlags.RelativeToLayoutsPage | SPRedirectFlags.CheckUrl, this.Context);
                }


                if (Product.EvalType == Product.EvalTypeEnum.Eval)
                {
                    // The link text is built from the evaluation object's current day and total
                    // period, e.g. "Free Trial version. 5 days out of 30 days left."
                    licenseHyperLinkButton.Text = "Free Trial version. " + objEvalApp.GetNthDay().ToString() + " days out of " + objEvalApp.GetTotalPeriod().ToString() + " days left.";
                    licenseHyperLinkButton.NavigateUrl = SPContext.Current.Web.Url + "/_layouts/15/sporganizer/registration.aspx";


                    // Element 4 of the license details is treated as the site URL the trial was
                    // registered for; any other site collection URL redirects to registration.
                    List<string> LicDetail = DORNEMEXServiceClient.GetProxy().LicenseDetails();
                    string SharePointSite = LicDetail[4];
                    if (!string.Equals(SPContext.Current.Site.Url, SharePointSite))
                    {
                        SPUtility.Redirect("sporganizer/registration.aspx", SPRedirectFlags.UseSource | SPRedirectFlags.RelativeToLayoutsPage | SPRedirectFlags.CheckUrl, this.Context);
                    }
                    if (string.Equals(SharePointSite, "http://"))
                    {
                        SPUtility.Redirect("sporganizer/registration.aspx", SPRedirectFlags.UseSource | SPRedirectFlags.RelativeToLayoutsPage | SPRedirectFlags.CheckUrl, this.Context);
                    }
                    
                }
                

                if (Product.EvalType == Product.EvalTypeEnum.NFRLicense)
                {
                    licenseHyperLinkButton.Text = "Free Trial version. " + objEvalApp.GetNthDay().ToString() + " days out of " + objEvalApp.GetTotalPeriod().ToString() + " days left.";

                }

                // Enterprise and site licenses hide the license bar and its link entirely.
                if (Product.LicenseType == "Enterprise License" || Product.LicenseType == "Site License")
                {


                    lictbar.Visible = false;
                    licenseHyperLinkButton.Visible = false;
                }

                // Consulting licenses redirect only once Product reports the evaluation period as
                // expired.
                if (Product.EvalType == Product.EvalTypeEnum.Consulting)
                {
                    if (Product.isEvalPeriodExpired)
                    {
                        SPUtility.Redirect("sporganizer/registration.aspx", SPRedirectFlags.UseSource | SPRedirectFlags.RelativeToLayoutsPage | SPRedirectFlags.CheckUrl, this.Context);
                    }
                }
                // Seeds the grid with one data row; CurrentData in view state is the table that
                // lnkBtnAddMoreColumn_Click later extends one row at a time.
                DataTable Dt = new DataTable();
                Dt.Columns.Add("Checkbox");
                DataRow Dr;
                Dr = Dt.NewRow();
                Dr["Checkbox"] = SPContext.Current.Web.Title;
                Dt.Rows.Add(Dr);
                Dt.AcceptChanges();
                ViewState["CurrentData"] = Dt;
                SPGridView1.DataSource = Dt.DefaultView;
                SPGridView1.DataBind();
                // The same name list feeds every row's drop-down, so a given position means the
                // same template in every row.
                List<string> typelist = new List<string>();
                typelist = typelist_Custom(typelist, SPContext.Current.Web);
                // Runs after DataBind, so it fills drop-downs that already exist in the bound
                // rows.
                foreach (SPGridViewRow rowitem in SPGridView1.Rows)
                {
                    DropDownList Drpdwnlstlisttemplate = (DropDownList)SPGridView1.Rows[rowitem.RowIndex].FindControl("drplisttemplate");
                    Drpdwnlstlisttemplate.DataSource = typelist;

                    Drpdwnlstlisttemplate.DataBind();

                }
            }

        }

        protected void ImageButton1_OnClick(object sender, EventArgs e)
        {
            // Redirect target is relative to the layouts folder and keeps the Source query
            // parameter.
            SPUtility.Redirect("sporganizer/listofreports.aspx", SPRedirectFlags.UseSource | SPRedirectFlags.RelativeToLayoutsPage | SPRedirectFlags.CheckUrl, this.Context);
        }
        

        /// <summary>
        /// Fires for each row during any DataBind on the grid, including the rebind in
        /// lnkBtnAddMoreColumn_Click, so newly added rows also get a filled template drop-down.
        /// </summary>
        protected void SPGridView1_OnRowDataBound(object sender, GridViewRowEventArgs e)
        {
            // The list is rebuilt on every call, which queries the site's custom list templates
            // once per bound row.
            List<string> typelist = new List<string>();
            typelist = typelist_Custom(typelist, SPContext.Current.Web);            
            // Header and footer rows are skipped because only data rows contain drplisttemplate.
            if (e.Row.RowType == DataControlRowType.DataRow)
            {
                DropDownList Drpdwnlstlisttemplate = (DropDownList)e.Row.FindControl("drplisttemplate");
                Drpdwnlstlisttemplate.DataSource = typelist;
                Drpdwnlstlisttemplate.DataBind();

            }
        }

        protected void btnCreateList_OnClick(object sender, EventArgs e)
        {
            try
            {
                objwcfProxy = DORNEMEXServiceClient.GetProxy();
                string listname = string.Empty;

                // The work runs inside a SPLongOperation, so the user sees a progress page until
                // End redirects.
                SPLongOperation.Begin(delegate(SPLongOperation longOperation)
                {
                    SPWeb web = SPContext.Current.Web;
                    // Rows are read from the posted grid controls, not from view state, so unsaved
                    // edits are used as they stand.
                    foreach (SPGridViewRow rowitem in SPGridView1.Rows)
                    {
                        // Each row has its own try block, so a failure on one row is logged and
                        // audited while the remaining rows are still processed.
                        try
                        {
                            CheckBox CheckBox_SPGridView1 = rowitem.FindControl("CheckBox_SPGridView1") as CheckBox;
                            // Only checked rows are handled; the audit entries below are written
                            // for every checked row, even when the name box is blank and no list
                            // is added.
                            if (CheckBox_SPGridView1.Checked)
                            {
                                TextBox TextBox1 = (TextBox)SPGridView1.Rows[rowitem.RowIndex].FindControl("TextBox1");
                                listname = TextBox1.Text;
                                DropDownList Drpdwnlstlisttemplate = (DropDownList)SPGridView1.Rows[rowitem.RowIndex].FindControl("drplisttemplate");
                                TextBox TextBox2 = (TextBox)SPGridView1.Rows[rowitem.RowIndex].FindControl("TextBox2");
                                RadioButtonList RadioButtonList1 = (RadioButtonList)SPGridView1.Rows[rowitem.RowIndex].FindControl("RadioButtonList1");
                                Guid g = new Guid();
                                // A blank or whitespace-only name skips creating the list.
                                if (TextBox1.Text.Trim() != "")
                                {
                                    // Indexes 0 to 10 are the eleven built-in names that
                                    // typelist_Custom adds first, so index 11 and higher are
                                    // custom templates. For example, index 11 is the first custom
                                    // template, which is looked up by its display name in the
                                    // site's custom template collection.
                                    if (Drpdwnlstlisttemplate.SelectedIndex > 10)
                                    {
                                        g = web.Lists.Add(TextBox1.Text.Trim(), TextBox2.Text.Trim(), typelist_Custom(Drpdwnlstlisttemplate.SelectedItem.Text, SPContext.Current.Web));
                                    }
                                    else
                                    { 
                                        // Built-in choices are turned into an SPListTemplateType
                                        // by matching the displayed text in templateType.
                                        g = web.Lists.Add(TextBox1.Text.Trim(), TextBox2.Text.Trim(), templateType(Drpdwnlstlisttemplate.SelectedItem.Text));
                                    }
                                    SPList splist = Web.Lists[g];

                                    // Radio index 0 puts the new list on the quick launch; any
                                    // other index, including -1 when nothing is selected, leaves
                                    // it off.
                                    if (RadioButtonList1.SelectedIndex == 0)
                                    {
                                        splist.OnQuickLaunch = true;
                                    }
                                    else
                                    {
                                        splist.OnQuickLaunch = false;
                                    }
                                    // Update is needed to save the OnQuickLaunch change made after
                                    // the list was created.
                                    splist.Update();
                                }


                                // Three entries are written in this order, recording the action,
                                // the affected list in this web, and the detail record.
                                objwcfProxy.AddActionEntry(Entitis.ActionType.SPOLists, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Entitis.Events.SPOListEvent, Entitis.Operation.List_Creation);
                                objwcfProxy.AddAuditObjectEntry(listname, web.Title, Entitis.Event_Object_Types.List, web.Url);
                                objwcfProxy.AddAuditDetailsEntry(Entitis.ActionType.SPOLists, "", "", DateTime.UtcNow, Entitis.Events.SPOListEvent, Entitis.Operation.List_Creation);
                            }
                        }
                        catch (System.Exception dbexception)
                        {
                            // listname is declared outside the loop, so the error audit carries
                            // the name read from this row's text box. If the failure happened
                            // before that read, it carries the previous row's name.
                            LoggingService.LogError("CreateLists.aspx.cs", dbexception.Message);
                            objwcfProxy.AddActionEntry(Entitis.ActionType.SPOLists, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, dbexception.Message, Entitis.Data_ACL.ERROR);
                            objwcfProxy.AddAuditObjectEntry(listname, web.Title, Entitis.Event_Object_Types.List, web.Url);
                            objwcfProxy.AddAuditDetailsEntry(Entitis.ActionType.SPOLists, "", "", DateTime.UtcNow, dbexception.Message, Entitis.Data_ACL.ERROR);
                        }
                    }
                    // Ends the long operation and redirects to the reports page after all rows,
                    // whatever their outcome.
                    longOperation.End("sporganizer/listofreports.aspx", SPRedirectFlags.RelativeToLayoutsPage | SPRedirectFlags.CheckUrl, Context, "");
                });
            }
            catch (Exception ex)
            {

                // Catches failures while setting up or running the long operation itself; per-row
                // errors are handled inside the loop.
                LoggingService.LogError("CreateLists.aspx.cs", ex.Message);

            }
            
            



        }

        /// <summary>
        /// Adds one empty row to the grid while keeping what the user has already typed: snapshot
        /// the current values, append to CurrentData, rebind, then restore.
        /// </summary>
        protected void lnkBtnAddMoreColumn_Click(object sender, EventArgs e)
        {
            try
            {
                SPWeb web = SPContext.Current.Web;

                // The snapshot columns have no type given, so they default to string; stored
                // indexes are parsed back with int.Parse in SetPreviousData. Despite their names,
                // "Checkbox" holds the list name, "listname" holds the description and "desc"
                // holds the quick launch radio index.
                DataTable Dt = new DataTable();
                Dt.Columns.Add("Checkbox");
                Dt.Columns.Add("selectedTemplateIndex");
                Dt.Columns.Add("listname");
                Dt.Columns.Add("desc");

                foreach (SPGridViewRow rowitem in SPGridView1.Rows)
                {
                    try
                    {
                        DataRow Dr;
                        Dr = Dt.NewRow();
                        TextBox Textbox_SPGridView1 = (TextBox)SPGridView1.Rows[rowitem.RowIndex].FindControl("TextBox1");
                        Dr["Checkbox"] = Textbox_SPGridView1.Text.Trim();

                        DropDownList DropDownList_SPGridView1 = (DropDownList)SPGridView1.Rows[rowitem.RowIndex].FindControl("drplisttemplate");
                        // SelectedIndex is stored rather than the text, so restoring depends on
                        // each drop-down keeping the same item order.
                        Dr["selectedTemplateIndex"] = DropDownList_SPGridView1.SelectedIndex;

                        TextBox txtbx = (TextBox)SPGridView1.Rows[rowitem.RowIndex].FindControl("TextBox2");
                        Dr["listname"] = txtbx.Text.Trim();

                        RadioButtonList RadioButtonList1 = (RadioButtonList)SPGridView1.Rows[rowitem.RowIndex].FindControl("RadioButtonList1");
                        Dr["desc"] = RadioButtonList1.SelectedIndex;

                        Dt.Rows.Add(Dr);
                        // AcceptChanges marks rows as unchanged; each snapshot row is independent,
                        // so a row that fails only logs and is left out.
                        Dt.AcceptChanges();
                    }
                    catch (Exception dbexception)
                    {
                        LoggingService.LogError("CreateLists.aspx.cs", dbexception.Message);

                    }
                }

                // Stored in view state so SetPreviousData can read it after the grid is rebound
                // with new, empty controls.
                ViewState["templatelists"] = Dt;
                // CurrentData is set only on the first load, so it is missing if view state was
                // lost or disabled.
                if (ViewState["CurrentData"] != null)
                {
                    DataTable dt = (DataTable)ViewState["CurrentData"];
                    DataRow dr = null;

                    if (dt.Rows.Count > 0)
                    {
                        for (int i = 1; i <= dt.Rows.Count; i++)
                        {
                            try
                            {
                                dr = dt.NewRow();
                                dr["Checkbox"] = SPContext.Current.Web.Title;

                            }
                            catch (Exception dbexception)
                            {
                                LoggingService.LogError("CreateLists.aspx.cs", dbexception.Message);

                            }
                        }
                        // One new row goes into CurrentData per click; its Checkbox value is the
                        // web title, like the seed row.
                        dt.Rows.Add(dr);
                        ViewState["CurrentData"] = dt;

                        SPGridView1.DataSource = dt;
                        // DataBind recreates all rows with empty inputs and raises
                        // SPGridView1_OnRowDataBound to refill each drop-down.
                        SPGridView1.DataBind();
                    }
                }
                else
                {
                   
                    Response.Write("Viewstate is null");
                }
                // Must run after the rebind so the restored values land on the new controls.
                SetPreviousData();
            }
            catch (Exception ex)
            {
                LoggingService.LogError("CreateLists.aspx.cs", ex.Message);

            }

        }

        /// <summary>
        /// Copies the templatelists snapshot back into the first rows of the rebound grid, matching
        /// snapshot row i-1 to grid row rowIndex.
        /// </summary>
        private void SetPreviousData()
        {
            // rowIndex goes up only after a row is restored without error.
            int rowIndex = 0;
            try
            {
                SPWeb web = SPContext.Current.Web;
                if (ViewState["templatelists"] != null)
                {


                    DataTable dt = (DataTable)ViewState["templatelists"];
                    if (dt.Rows.Count > 0)
                    {
                        for (int i = 1; i <= dt.Rows.Count; i++)
                        {
                            try
                            {
                                TextBox Textbox_SPGridView1 = (TextBox)SPGridView1.Rows[rowIndex].FindControl("TextBox1");
                                DropDownList DropDownList_SPGridView1 = (DropDownList)SPGridView1.Rows[rowIndex].FindControl("drplisttemplate");
                                foreach (SPListTemplate ListTemplate in SPContext.Current.Web.ListTemplates)
                                {
                                    if (ListTemplate.IsCustomTemplate)
                                    {
                                        // Custom templates are added here with "True" as their
                                        // value, on top of the items bound in
                                        // SPGridView1_OnRowDataBound.
                                        DropDownList_SPGridView1.Items.Add(new ListItem(ListTemplate.Name, ListTemplate.IsCustomTemplate.ToString()));
                                    }
                                }
                                TextBox txtbx = (TextBox)SPGridView1.Rows[rowIndex].FindControl("TextBox2");
                                RadioButtonList RadioButtonList1 = (RadioButtonList)SPGridView1.Rows[rowIndex].FindControl("RadioButtonList1");
                                Textbox_SPGridView1.Text = dt.Rows[i - 1]["Checkbox"].ToString();
                                DropDownList_SPGridView1.ClearSelection();
                                // A stored -1 (no selection) is skipped so Items is not indexed
                                // with a negative value.
                                int templateIndex = int.Parse(dt.Rows[i - 1]["selectedTemplateIndex"].ToString());
                                if (templateIndex >= 0)
                                {
                                    DropDownList_SPGridView1.Items[templateIndex].Selected = true;
                                }
                                txtbx.Text = dt.Rows[i - 1]["listname"].ToString();
                                RadioButtonList1.ClearSelection();
                                // Same rule as the template index: -1 means no radio button was
                                // chosen and the list is left cleared.
                                int quickLaunchIndex = int.Parse(dt.Rows[i - 1]["desc"].ToString());
                                if (quickLaunchIndex >= 0)
                                {
                                    RadioButtonList1.Items[quickLaunchIndex].Selected = true;
                                }
                                rowIndex++;
                            }
                            catch (Exception dbexception)
                            {
                                LoggingService.LogError("CreateLists.aspx.cs", dbexception.Message);

                            }
                        }
                    }
                }

            }
            catch (Exception ex)
            {

                LoggingService.LogError("CreateLists.aspx.cs", ex.Message);

            }
        }
        /// <summary>
        /// Maps a drop-down display name to a built-in list template type. Several names share a
        /// type, e.g. "Calendar" and "Events" both give Events, and "Asset Library" gives
        /// PictureLibrary.
        /// </summary>
        public SPListTemplateType templateType(string drplisttemplate)
        {

            SPListTemplateType val = SPListTemplateType.NoListTemplate;
            try
            {
                switch (drplisttemplate)
                {
                    case "Custom List":
                        val = SPListTemplateType.GenericList;
                        break;

                    case "Custom List in Datasheet View":
                        val = SPListTemplateType.GenericList;
                        break;

                    case "Document Library":
                        val = SPListTemplateType.DocumentLibrary;
                        break;

                    case "Web Page Library":
                        val = SPListTemplateType.DocumentLibrary;
                        break;

                    case "Survey":
                        val = SPListTemplateType.Survey;
                        break;

                    case "Links":
                        val = SPListTemplateType.Links;
                        break;

                    case "Announcements":
                        val = SPListTemplateType.Announcements;
                        break;

                    case "Contacts":
                        val = SPListTemplateType.Contacts;
                        break;

                    case "Events":
                        val = SPListTemplateType.Events;
                        break;

                    case "Calendar":
                        val = SPListTemplateType.Events;
                        break;

                    case "Tasks":
                        val = SPListTemplateType.Tasks;
                        break;

                    case "Discussion Board":
                        val = SPListTemplateType.DiscussionBoard;
                        break;

                    case "Team Discussion":
                        val = SPListTemplateType.DiscussionBoard;
                        break;

                    case "Picture Library":
                        val = SPListTemplateType.PictureLibrary;
                        break;

                    case "Asset Library":
                        val = SPListTemplateType.PictureLibrary;
                        break;

                    case "Issue Tracking":
                        val = SPListTemplateType.IssueTracking;
                        break;

                    case "Issues":
                        val = SPListTemplateType.IssueTracking;
                        break;

                    default:
                        // Any name not listed, including custom template names, falls back to
                        // GenericList.
                        val = SPListTemplateType.GenericList;
                        break;
                }

            }
            catch (Exception dbexception)
            {
                LoggingService.LogError("CreateLists.aspx.cs", dbexception.Message);

            }
            return val;
        }
        /// <summary>
        /// Finds a site custom list template by display name; if the lookup throws, the error is
        /// logged and null is returned.
        /// </summary>
        private SPListTemplate typelist_Custom(string Listname, SPWeb Web)
        {
            SPListTemplate Template = null;
            try
            {
                // GetCustomListTemplates returns the custom templates available to the given web,
                // and the string indexer selects one by name.
                Template = Web.Site.GetCustomListTemplates(Web)[Listname];
            }
            catch (Exception l)
            {
                LoggingService.LogError("CreateLists.aspx.cs", l.Message);

            }
            return Template;
        }

        /// <summary>
        /// Fills the given list with the drop-down entries and returns that same list instance:
        /// eleven fixed built-in names first, then every custom template name for the web.
        /// </summary>
        private List<string> typelist_Custom(List<string> Listname, SPWeb Web)
        {
            // Clearing first means the caller's list never keeps entries from an earlier call, so
            // positions 0 to 10 are always the built-in names that btnCreateList_OnClick relies
            // on.
            Listname.Clear();
            Listname.Add("Custom List");
            Listname.Add("Document Library");
            Listname.Add("Survey");
            Listname.Add("Links");
            Listname.Add("Announcements");
            Listname.Add("Contacts");
            Listname.Add("Calendar");
            Listname.Add("Tasks");
            Listname.Add("Discussion Board");
            Listname.Add("Picture Library");
            Listname.Add("Issue Tracking");
            // Custom template names are appended in collection order, after index 10.
            SPListTemplateCollection propertyValuae = Web.Site.GetCustomListTemplates(Web);
            foreach (SPListTemplate aTemplate in propertyValuae)
            {
                Listname.Add(aTemplate.Name);
            }

            return Listname;


        }
    }


}
