/*
 * Lets a user fill a grid with one row per new content type and sends the checked rows to a
 * service application proxy, which does the creation. On first load, Page_Load stores a one-row
 * table in ViewState under GRUP_GORUNUM and binds the grid. SPGridView1_OnRowDataBound fills each
 * row's two group dropdowns from the web's available content types. The parent content type
 * dropdown is then filled from whichever group is selected. Adding a row snapshots every row's
 * entries into a second ViewState table, rebinds the grid with one extra row, and then
 * GetNewTypeList writes the snapshot back into the new controls. btnCreateCtype_OnClick gathers
 * the checked rows into parallel lists, calls the proxy, and then either closes the hosting dialog
 * or redirects, depending on the ISCHROMELESS query value.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.Utilities;

using DORNEMEX.Service;
using SPOrganizer.Common;
using SPOrganizer.Common.Model;

namespace SPOrganizer.Layouts.sporganizer
{
    /// <summary>
    /// Grid state survives postbacks through ViewState, not through the list fields below, which
    /// are refilled from the grid on every create click.
    /// </summary>
    public class ContentTypeCreator : SPOLayoutPageBase 
    {
        #region Variables

        /// <summary>
        /// These protected fields are wired by ASP.NET to the server controls with the same IDs in
        /// the page markup.
        /// </summary>
        protected SPGridView SPGridView1;
        protected UserControl btnUpdateSection;
        protected Button btnAddNewRow;
        protected Button btnCreateCtype;

        /// <summary>
        /// These are parallel lists filled by btnCreateCtype_OnClick. Index n of CtypeName,
        /// CtypeDesc, ParentGrup, ParentCtype, CtypeGrup and NewgrupName all describe the same
        /// checked grid row.
        /// </summary>
        private List<string> ctypeName;
        private List<string> ctypeDesc;
        private List<string> parentGrup;
        private List<string> parentCtype;
        private List<string> ctypeGrup;
        private List<bool>   newGrup;
        private List<string> newgrupName;

        public List<string> CtypeName
        {
            get { return ctypeName; }
            set { ctypeName = value;}
        }

        public List<string> CtypeDesc
        {
            get { return ctypeDesc; }
            set { ctypeDesc = value; }
        }

        public List<string> ParentGrup
        {
            get { return parentGrup; }
            set { parentGrup = value; }
        }

        public List<string> ParentCtype
        {
            get { return parentCtype; }
            set { parentCtype = value; }
        }

        public List<string> CtypeGrup
        {
            get { return ctypeGrup; }
            set { ctypeGrup = value; }
        }

        public List<bool> NewGrup
        {
            get { return newGrup; }
            set { newGrup = value; }
        }

        public List<string> NewgrupName
        {
            get { return newgrupName; }
            set { newgrupName = value; }
        }
        
        #endregion

        #region CustomMethods

        /// <summary>
        /// Turns the ribbon off only when the ISCHROMELESS query value is present and the page
        /// actually has a ribbon.
        /// </summary>
        private void HideCommandUI()
        {
            if (QueryStringPresent())
            {
                SPRibbon ribbon = SPRibbon.GetCurrent(Page);
                if (ribbon != null)
                {
                    ribbon.CommandUIVisible = false;
                }
            }
        }

        /// <summary>
        /// Running this in PreRender means the ribbon setting is applied after every postback event
        /// handler has finished.
        /// </summary>
        protected override void OnPreRender(EventArgs e)
        {
          base.OnPreRender(e);

          this.HideCommandUI();
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            // Only the first request builds the table. On postbacks the grid restores itself from
            // view state, and rebuilding here would wipe what the user typed.
            if (!Page.IsPostBack)
            {
                SPWeb web = SPContext.Current.Web;
                // The number of rows in this table sets the number of grid rows. Each row holds
                // the current web title under YENI_GRUP.
                DataTable dtgroup = new DataTable();
                dtgroup.Columns.Add(Constants.YENI_GRUP);

                DataRow newRow = dtgroup.NewRow();
                newRow[Constants.YENI_GRUP] = SPContext.Current.Web.Title;
                dtgroup.Rows.Add(newRow);
                dtgroup.AcceptChanges();

                // The table is kept in ViewState so that btnAddNewRow_OnClick can grow it by one
                // row on a later postback.
                this.ViewState[Constants.GRUP_GORUNUM] = dtgroup;

                this.SPGridView1.DataSource = dtgroup.DefaultView;
                // DataBind raises SPGridView1_OnRowDataBound for each row. That fills the group
                // dropdowns before the loop below reads their selection.
                this.SPGridView1.DataBind();

                foreach (SPGridViewRow row in SPGridView1.Rows)
                {   
                     // A freshly bound dropdown selects its first item, so the parent list starts
                     // with the content types of the first group listed.
                     string GroupName = ((DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.DROPDOWN_GROUP)).SelectedItem.Text;

                     List<string> ctypes = new List<string>();

                     foreach (SPContentType ct in web.AvailableContentTypes)
                     {
                         // Skips groups whose lowercased name equals HIDDEN, keeps the first
                         // occurrence of each name, and matches the group exactly. If the group
                         // holds A, B and a second A, the list becomes A, B.
                         if (ct.Group.ToLower() != Constants.HIDDEN && !ctypes.Contains(ct.Name) && ct.Group == GroupName)
                             ctypes.Add(ct.Name);
                     }

                     DropDownList drpParentCtype = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.PARENT_CTYPE);
                     drpParentCtype.DataSource = ctypes;
                     drpParentCtype.DataBind();
                }
            }
        }

        /// <summary>
        /// Runs once per row during DataBind and ignores header and footer rows. Both dropdowns
        /// receive the same group names, in collection order, with no repeats.
        /// </summary>
        protected void SPGridView1_OnRowDataBound(object sender,GridViewRowEventArgs e)
        {
            SPSite site = SPContext.Current.Site;
            SPWeb web = SPContext.Current.Web;
            if (e.Row.RowType == DataControlRowType.DataRow)
            { 
                DropDownList drpParentGroup = (DropDownList)e.Row.FindControl(Constants.DROPDOWN_GROUP);
                DropDownList drpGroup = (DropDownList)e.Row.FindControl(Constants.TXT_NEW_GROUP);
                SPContentTypeCollection contentTypes = web.AvailableContentTypes;

                List<string> GList = new List<string>();
                List<string> GList2 = new List<string>();

                foreach (SPContentType ct in contentTypes)
                {
                    string CTGroupName = ct.Group;
                    // The HIDDEN test lowercases the name first, so any casing of that group is
                    // dropped. The repeat check is case-sensitive, so two groups that differ only
                    // in case both appear.
                    if (!GList.Contains(CTGroupName) && CTGroupName.ToLower() != Constants.HIDDEN)
                    {
                        GList.Add(CTGroupName);
                        GList2.Add(CTGroupName);
                    }
                }
                
                drpParentGroup.DataSource = GList;
                drpParentGroup.DataBind();
                drpGroup.DataSource = GList2;
                drpGroup.DataBind();
            }
        }

        /// <summary>
        /// The sender's Parent.Parent is taken as the grid row, meaning the cell and then the row.
        /// Index 0 shows the existing-group dropdown; any other index shows the new-group text box.
        /// </summary>
        protected void RadioButtonList1_OnSelectedIndexChanged(object sender, EventArgs e)
        {
            RadioButtonList rbl = (RadioButtonList)sender;
            SPGridViewRow row = (SPGridViewRow)(rbl.Parent.Parent);
            RadioButtonList rbl2 = (RadioButtonList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.NEW_GROUP);
            DropDownList drpgroup = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.TXT_NEW_GROUP);
            TextBox newgroup = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(Constants.NEWGROUPNAMECRE);
            if (rbl2.SelectedIndex == 0)
            {
                drpgroup.Visible = true;
                newgroup.Visible = false;
            }
            else
            {
                drpgroup.Visible = false;
                newgroup.Visible = true;
            }
        }

        /// <summary>
        /// Rebinds the parent content type list of the row whose group changed, using the same
        /// filter as Page_Load. Any earlier parent selection in that row is lost.
        /// </summary>
        protected void drpParentGroup_OnSelectedIndexChanged(object sender, EventArgs e)
        {
            SPWeb web = SPContext.Current.Web;

            DropDownList drp = (DropDownList)sender;
            SPGridViewRow row = (SPGridViewRow)(drp.Parent.Parent);

            string GroupName = ((DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.DROPDOWN_GROUP)).SelectedItem.Text;

            List<string> ctypes = new List<string>();

            foreach (SPContentType ct in web.AvailableContentTypes)
            {
                if (ct.Group.ToLower() != Constants.HIDDEN && !ctypes.Contains(ct.Name) && ct.Group == GroupName)
                    ctypes.Add(ct.Name);
            }

            DropDownList drpParentCtype = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.PARENT_CTYPE);
            drpParentCtype.DataSource = ctypes;
            drpParentCtype.DataBind();
        }

        /// <summary>
        /// The order here matters. Entries must be captured before DataBind recreates the row
        /// controls empty, and GetNewTypeList must run after the rebind to put them back.
        /// </summary>
        protected void btnAddNewRow_OnClick(object sender,EventArgs e)
        {
            SPWeb web = SPContext.Current.Web;

            TextBox barName   =(TextBox) SPGridView1.Rows[0].Cells[1].FindControl(Constants.TXT_NEW_CONTENTTYPE);
            string barname=barName.Text;

            // Each column is named after the control ID it is read from, so a column and its
            // control share one constant.
            DataTable dt = new DataTable();
            dt.Columns.Add(Constants.TXT_NEW_CONTENTTYPE);
            dt.Columns.Add(Constants.TXT_NEW_CONTENTTYPE_DESC);
            dt.Columns.Add(Constants.DROPDOWN_GROUP);
            dt.Columns.Add(Constants.PARENT_CTYPE);
            dt.Columns.Add(Constants.NEW_GROUP);
            dt.Columns.Add(Constants.TXT_NEW_GROUP);
            dt.Columns.Add(Constants.NEWGROUPNAMECRE);
            
            foreach (SPGridViewRow row in SPGridView1.Rows)
            {   
                DataRow dr = dt.NewRow();
                TextBox newContentType = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(Constants.TXT_NEW_CONTENTTYPE);
                dr[Constants.TXT_NEW_CONTENTTYPE] = newContentType.Text;
                TextBox newContentTypeDesc = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(Constants.TXT_NEW_CONTENTTYPE_DESC);
                dr[Constants.TXT_NEW_CONTENTTYPE_DESC] = newContentTypeDesc.Text;
                DropDownList drpGroup = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.DROPDOWN_GROUP);
                // Dropdowns and the radio list are stored as SelectedIndex, not as text.
                // GetNewTypeList parses the index back and selects Items[index], so a stored 2
                // reselects the third item. This relies on the item lists being rebuilt in the
                // same order.
                dr[Constants.DROPDOWN_GROUP] = drpGroup.SelectedIndex;
                DropDownList drpParentCtype = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.PARENT_CTYPE);
                dr[Constants.PARENT_CTYPE] = drpParentCtype.SelectedIndex;
                RadioButtonList rbl2 = (RadioButtonList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.NEW_GROUP);
                dr[Constants.NEW_GROUP] = rbl2.SelectedIndex;
                DropDownList drp = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.TXT_NEW_GROUP);
                dr[Constants.TXT_NEW_GROUP] = drp.SelectedIndex;
                TextBox newgroupname = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(Constants.NEWGROUPNAMECRE);
                dr[Constants.NEWGROUPNAMECRE] = newgroupname.Text;
                dt.Rows.Add(dr);
                dt.AcceptChanges();
            }

            // The snapshot goes under CTYPECREATION and is read only by GetNewTypeList.
            this.ViewState[Constants.CTYPECREATION] = dt;

            // If the GRUP_GORUNUM table is absent, the INVALID_VIEWSTATE text is written to the
            // response and the grid is left unchanged.
            if (this.ViewState[Constants.GRUP_GORUNUM] != null)
            {
                DataTable dtgroup = (DataTable)this.ViewState[Constants.GRUP_GORUNUM];
                DataRow newRow = null;
                if (dtgroup.Rows.Count > 0)
                {
                    for (int i = 1; i <= dtgroup.Rows.Count; i++)
                    {
                        newRow = dtgroup.NewRow();
                        newRow[Constants.YENI_GRUP] = SPContext.Current.Web.Title;
                    }

                    // A single new row is appended on each click, so a grid of n rows becomes n+1.
                    dtgroup.Rows.Add(newRow);
                    this.ViewState[Constants.GRUP_GORUNUM] = dtgroup;
                    this.SPGridView1.DataSource = dtgroup;
                    this.SPGridView1.DataBind();
                    // Only the new last row's parent list is filled here, from the first group
                    // that RowDataBound selected. Earlier rows are refilled by GetNewTypeList.
                    string GroupName = ((DropDownList)SPGridView1.Rows[SPGridView1.Rows.Count - 1].FindControl(Constants.DROPDOWN_GROUP)).SelectedItem.Text;

                    List<string> ctypes = new List<string>();

                    foreach (SPContentType ct in web.AvailableContentTypes)
                    {
                        if (ct.Group.ToLower() != Constants.HIDDEN && !ctypes.Contains(ct.Name) && ct.Group == GroupName)
                            ctypes.Add(ct.Name);
                    }

                    DropDownList drpParentCtype = (DropDownList)SPGridView1.Rows[SPGridView1.Rows.Count - 1].FindControl(Constants.PARENT_CTYPE);
                    drpParentCtype = (DropDownList)SPGridView1.Rows[SPGridView1.Rows.Count - 1].FindControl(Constants.PARENT_CTYPE);
                    drpParentCtype.DataSource = ctypes;
                    drpParentCtype.DataBind();
                }
            }
            else
                Response.Write(Constants.INVALID_VIEWSTATE);

            // Must follow the rebind above, because it writes into the controls that DataBind just
            // created.
            this.GetNewTypeList();
        }

        /// <summary>
        /// Grid row k receives snapshot row k, where rowcount equals i-1. The newly appended last
        /// row has no snapshot row, so it keeps its defaults. An absent or empty snapshot leaves
        /// the grid untouched.
        /// </summary>
        private void GetNewTypeList()
        {
            int rowcount=0;
            SPWeb web = SPContext.Current.Web;
            if (this.ViewState[Constants.CTYPECREATION] != null)
            {
                DataTable prevdt = (DataTable)this.ViewState[Constants.CTYPECREATION];
                if (prevdt.Rows.Count > 0)
                {
                    for (int i = 1; i <= prevdt.Rows.Count; i++)
                    {
                       
                        TextBox newcontenttypetyped = (TextBox)SPGridView1.Rows[rowcount].FindControl(Constants.TXT_NEW_CONTENTTYPE);
                        TextBox newcontenttypedesctyped = (TextBox)SPGridView1.Rows[rowcount].FindControl(Constants.TXT_NEW_CONTENTTYPE_DESC);
                        DropDownList drpgrouptyped = (DropDownList)SPGridView1.Rows[rowcount].FindControl(Constants.DROPDOWN_GROUP);
                        DropDownList drpparentctypetyped = (DropDownList)SPGridView1.Rows[rowcount].FindControl(Constants.PARENT_CTYPE);
                        RadioButtonList rbl2typed = (RadioButtonList)SPGridView1.Rows[rowcount].FindControl(Constants.NEW_GROUP);
                        DropDownList drptyped = (DropDownList)SPGridView1.Rows[rowcount].FindControl(Constants.TXT_NEW_GROUP);
                        TextBox newgroupnametyped = (TextBox)SPGridView1.Rows[rowcount].FindControl(Constants.NEWGROUPNAMECRE);

                        // Turns the stored group index back into a group name, for example "1"
                        // becomes Items[1].Text, so that the parent list can be rebuilt for that
                        // group.
                        string GroupName = drpgrouptyped.Items[int.Parse(prevdt.Rows[i - 1][Constants.DROPDOWN_GROUP].ToString())].Text;

                        List<string> ctypes = new List<string>();

                        foreach (SPContentType ct in web.AvailableContentTypes)
                        {
                            if (ct.Group.ToLower() != Constants.HIDDEN && !ctypes.Contains(ct.Name) && ct.Group == GroupName)
                                ctypes.Add(ct.Name);
                        }

                        DropDownList drpParentCtype = (DropDownList)SPGridView1.Rows[rowcount].FindControl(Constants.PARENT_CTYPE);
                        drpParentCtype.DataSource = ctypes;
                        // The parent list is rebound before the stored parent index is selected
                        // below; otherwise that index would point into the default first group's
                        // list.
                        drpParentCtype.DataBind();
                        

                        newcontenttypetyped.Text = prevdt.Rows[i-1][Constants.TXT_NEW_CONTENTTYPE].ToString();
                        newcontenttypedesctyped.Text = prevdt.Rows[i - 1][Constants.TXT_NEW_CONTENTTYPE_DESC].ToString();
                        // ClearSelection comes first because a DropDownList may have only one
                        // selected item. Setting Selected on a second item without clearing causes
                        // an error at render time.
                        drpgrouptyped.ClearSelection();
                        drpgrouptyped.Items[int.Parse(prevdt.Rows[i - 1][Constants.DROPDOWN_GROUP].ToString())].Selected = true;
                        drpparentctypetyped.ClearSelection();
                        drpparentctypetyped.Items[int.Parse(prevdt.Rows[i - 1][Constants.PARENT_CTYPE].ToString())].Selected = true;
                        rbl2typed.ClearSelection();
                        rbl2typed.Items[int.Parse(prevdt.Rows[i - 1][Constants.NEW_GROUP].ToString())].Selected = true;
                        drptyped.ClearSelection();
                        drptyped.Items[int.Parse(prevdt.Rows[i - 1][Constants.TXT_NEW_GROUP].ToString())].Selected = true;

                        // Index 1 means a new group, matching the test in btnCreateCtype_OnClick.
                        // The typed name is restored only in that case.
                        if (rbl2typed.SelectedIndex == 1)
                        {
                            newgroupnametyped.Text = prevdt.Rows[i-1][Constants.NEWGROUPNAMECRE].ToString();
                            newgroupnametyped.Visible = true;
                            drptyped.Visible = false;
                        }
                        else
                        {
                            newgroupnametyped.Visible = false;
                            drptyped.Visible = true;
                        }

                        rowcount++; 
                    }
                }
            }          
        }

        /// <summary>
        /// Returns true only for a non-empty ISCHROMELESS value. Both ribbon hiding and dialog
        /// closing depend on this.
        /// </summary>
        private bool QueryStringPresent()
        {
            string isChromeless = Request.QueryString[Constants.ISCHROMELESS];
            return !String.IsNullOrEmpty(isChromeless);
        }

        #region Ctype Creation Methods

        /// <summary>
        /// Only rows with their CTYPENAMECHK box checked are sent. CtypeGrup always gets the group
        /// dropdown's text. NewgrupName gets the typed name when radio index 1 is chosen, and
        /// otherwise the dropdown text, so a row with "Custom" selected and "Contracts" typed sends
        /// "Custom" and "Contracts".
        /// </summary>
        protected void btnCreateCtype_OnClick(object sender,EventArgs e)
        {
            try
            {
                // Everything below runs inside the long-operation page, so the grid is read while
                // that page is shown. A failure is logged and shown on the error page.
                SPLongOperation.Begin(delegate(SPLongOperation longOperation)
                {

                SPWeb web = SPContext.Current.Web;
                
                // Fresh lists on each click keep rows from an earlier click from being sent again.
                this.CtypeName = new List< string>();
                this.CtypeDesc = new List<string>();
                this.ParentGrup = new List<string>();
                this.ParentCtype = new List<string>();
                this.CtypeGrup = new List<string>();
                this.NewGrup = new List<bool>();
                this.NewgrupName = new List<string>();

                foreach (SPGridViewRow row in SPGridView1.Rows)
                {
                    CheckBox chk = row.FindControl(Constants.CTYPENAMECHK) as CheckBox;

                    if (chk.Checked)
                    {
                        TextBox newcontenttype = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(Constants.TXT_NEW_CONTENTTYPE);
                        this.CtypeName.Add(newcontenttype.Text);

                        TextBox newcontenttypedesc = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(Constants.TXT_NEW_CONTENTTYPE_DESC);
                        this.CtypeDesc.Add(newcontenttypedesc.Text);

                        DropDownList drpParentGrup = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.DROPDOWN_GROUP);
                        this.ParentGrup.Add(drpParentGrup.SelectedItem.Text);

                        DropDownList drpParentCtype = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.PARENT_CTYPE);
                        this.ParentCtype.Add(drpParentCtype.SelectedItem.Text);

                        DropDownList drpctypeGrup = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.TXT_NEW_GROUP);
                        TextBox newgroupname = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(Constants.NEWGROUPNAMECRE);
                        RadioButtonList newgroup = (RadioButtonList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.NEW_GROUP);
                        this.CtypeGrup.Add(drpctypeGrup.SelectedItem.Text);
                        if (newgroup.SelectedIndex == 1)   //New Group
                            this.NewgrupName.Add(newgroupname.Text);
                        else
                            this.NewgrupName.Add(drpctypeGrup.SelectedItem.Text);
                    }
                }

                // The content types are created by the service application, which receives the
                // site ID, web ID and current user's login along with the row lists.
                DORNEMEXServiceApplicationProxy proxy = DORNEMEXServiceClient.GetProxy();

                proxy.ContentTypeCreate(SPContext.Current.Site.ID, SPContext.Current.Web.ID, SPContext.Current.Web.CurrentUser.LoginName, CtypeName, CtypeDesc, ParentGrup, ParentCtype, CtypeGrup, NewgrupName);

                // Registering under the PANELCHANGE key means a second registration with the same
                // type and key is ignored.
                Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), Constants.PANELCHANGE, Constants.SCRIPTOP, true);

                // In dialog mode the page closes itself. Otherwise the long operation ends with a
                // redirect to SITESETTINGSEARCH, and UseSource lets a Source query value take
                // precedence.
                if (QueryStringPresent())
                {
                    this.CloseDialog();
                }
                else
                    longOperation.End(Constants.SITESETTINGSEARCH, SPRedirectFlags.Static | SPRedirectFlags.UseSource, Context, "");
                });
            }
            catch (System.Threading.ThreadAbortException)
            {
                // Response.End and the long operation's redirect both end the request by aborting
                // the thread. Rethrowing keeps that normal finish from being logged and shown as
                // an error.
                throw;
            }
            catch (Exception ex)
            {
                // Only the exception message is logged, under the CTYPECREATION category, before
                // the user is sent to the SharePoint error page.
                LoggingService.LogError(Constants.CTYPECREATION, ex.Message);
                SPUtility.TransferToErrorPage(ex.Message);
            }
        }

        /// <summary>
        /// Writes script that closes the hosting modal dialog with result 1 and resets the frame's
        /// src, then flushes and ends the response. Nothing after a call to this method runs.
        /// </summary>
        private void CloseDialog()
        {
            string responsestring = "<script> window.frameElement.commonModalDialogClose(null,1);";
            responsestring += "window.frameElement.setAttribute(\"src\", window.frameElement.src)</script>";
            Context.Response.Write(responsestring);
            Context.Response.Flush();
            Context.Response.End();
        }

        #endregion
        #endregion
    }
}
