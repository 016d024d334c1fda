/*
 * Code-behind for a SharePoint layouts page that browses the current web's content types in a
 * two-level tree of groups and content types. On the first request it runs license checks and
 * builds the tree, then selects the first group and binds its content types to SPGridView1.
 * Selecting a node later rebinds either that grid or SPGridView2, which lists the fields of one
 * content type. The delete, export and row-bound handlers read the selected node and the grids'
 * "Name" data keys. Definition, ctypeName and fldName carry per-row values from the delete loop
 * into its audit calls and catch blocks. Delete ends by redirecting back to this page, so the tree
 * is rebuilt through the first-request path.
 */
#region Namespace

using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using Microsoft.SharePoint.Taxonomy;
using Pelvera.Dornemex.Common;
using DORNEMEX.Service;
using SPOrganizer.Common.Model;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.WebPartPages;
using System.Web.UI.WebControls;
using Microsoft.SharePoint.Administration.Health;
using System.Text.RegularExpressions;
using System.Drawing;
using System.DirectoryServices;
using System.Web.UI;
using System.Data.SqlClient;

#endregion

namespace SPOrganizer.Layouts.sporganizer
{
    public partial class Viewer : SPOLayoutPageBase
    {
        #region Variable

        /// <summary>
        /// XML snapshot of the row being deleted. btnDelete_OnClick writes it and passes it to the
        /// audit action entry. btnExport_Click's failure audit reads it without setting it.
        /// </summary>
        public string Definition;
        /// <summary>
        /// Title of the field in the current delete row. It is kept at class level so the catch
        /// block can audit the same name. It starts empty, so a failure before any field row is
        /// read audits an empty name.
        /// </summary>
        public string fldName = string.Empty;
        /// <summary>
        /// Name of the content type in the current delete row. Its value carries over from the
        /// previous row, so a failure before it is reassigned is audited under the earlier name, or
        /// null if none has been set yet.
        /// </summary>
        public string ctypeName;

        #endregion

        #region Events

        /// <summary>
        /// Handles the Load event of the Page control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void Page_Load(object sender, EventArgs e)
        {
            // Only on URLs containing "/dornemex.aspx", the literal controls directly under the
            // form get their upgrade notices rewritten. Controls nested deeper inside the form are
            // not scanned.
            if (Page.Request.Url.AbsoluteUri.Contains("/dornemex.aspx"))
            {
                foreach (Control cnl in Page.Form.Controls)
                {
                    if (cnl is LiteralControl)
                    {
                        LiteralControl ltrlCnl = cnl as LiteralControl;

                        // The whole sentence is matched and replaced, so only a literal holding
                        // this exact text gets the alternate product wording.
                        if (ltrlCnl.Text.Contains("This page is not supported with older versions of SharePoint Information Organizer. Please upgrade to the latest SharePoint Information Organizer version to use this page."))
                            ltrlCnl.Text = ltrlCnl.Text.Replace("This page is not supported with older versions of SharePoint Information Organizer. Please upgrade to the latest SharePoint Information Organizer version to use this page.", "This page is not supported with older versions of SharePoint Metadata Assistant. Please upgrade to the latest SharePoint Metadata Assistant version to use this page.");

                        // Appends a contact line to the upgrade notice. The search text ends with
                        // a space, and it must match exactly for the replacement to happen.
                        if (ltrlCnl.Text.Contains("This page requires an upgrade. Please contact your administrator "))
                            ltrlCnl.Text = ltrlCnl.Text.Replace("This page requires an upgrade. Please contact your administrator ", "This page requires an upgrade. Please contact your administrator or notify support@mail.example  ");
                    }
                }
            }

            // A timeout goes straight to the error page, while any other exception is logged
            // first. Response.Redirect with false does not end the request, so the rest of the
            // page lifecycle still runs.
            try
            {
                // Everything below runs only on the first request. Postbacks rely on the controls'
                // retained state and on the selection handler.
                if (!Page.IsPostBack)
                {
                    // The first request starts with a group selected, so the column buttons are
                    // hidden and update is shown, matching the depth-0 branch of the selection
                    // handler.
                    btnAddColumn.Visible = false;
                    btnAddNewColumn.Visible = false;
                    btnUpdate.Visible = true;

                    ZalvaVik.Fennodex_LicWebEvaluation objEval = new ZalvaVik.Fennodex_LicWebEvaluation();
                    Common.Model.EvalChecker ec = new Common.Model.EvalChecker();
                    // The branches below read Product's properties rather than this return value.
                    bool checkEval =ec.CheckEval(false, false);

                    // An expired evaluation is sent to registration before any tree or grid is
                    // built.
                    if (Product.EvalType == Product.EvalTypeEnum.Expired)
                    {
                        SPUtility.Redirect("/_layouts/sporganizer/registration.aspx", SPRedirectFlags.Trusted, Context);
                    }
                    else
                    {
                        // The link text places the current day and the total period between three
                        // message constants, for example day 5 of a 30-day period.
                        licenseHyperLinkButton.Text = ConstantParm.LICENSE_MESSAGE1 + objEval.GetNthDay() + ConstantParm.LICENSE_MESSAGE2 + objEval.GetTotalPeriod() + ConstantParm.LICENSE_MESSAGE3;

                        #region For Shared licensing

                        if (Product.EvalType == Product.EvalTypeEnum.Eval)
                        {
                            // For an evaluation shared as an app web or a web, access depends on
                            // the license details returned by the service proxy.
                            if (Product.SharingType == Product.SharingTypeEnum.ShareSPAppWeb || Product.SharingType == Product.SharingTypeEnum.Share_Web)
                            {
                                licenseHyperLinkButton.NavigateUrl = SPContext.Current.Web.Url + "/_layouts/sporganizer/registration.aspx";

                                /// Shared Licensing
                                /// Variables for Proxy
                                DORNEMEXServiceApplicationProxy proxy = DORNEMEXServiceClient.GetProxy();
                                List<string> licDetails = proxy.LicenseDetails();
                                // The fifth entry of the license details is taken as the portal
                                // URL. A list shorter than five entries makes this index throw,
                                // which the generic catch logs before redirecting to the error
                                // page.
                                string portalurl = licDetails[4];

                                ///Sharing Type = Web
                                if (!string.Equals(SPContext.Current.Site.Url, portalurl))
                                {
                                    SPUtility.Redirect("/_layouts/sporganizer/registration.aspx", SPRedirectFlags.Trusted, Context);
                                }
                                // A stored value of exactly "Evaluation" also sends the user to
                                // registration.
                                if (string.Equals(portalurl, "Evaluation"))
                                {
                                    SPUtility.Redirect("/_layouts/sporganizer/registration.aspx", SPRedirectFlags.Trusted, Context);
                                }
                            }
                        }
                        // Not-for-resale licenses get a registration link with the same day and
                        // period text.
                        if (Product.EvalType == Product.EvalTypeEnum.NFRLicense)
                        {
                            licenseHyperLinkButton.NavigateUrl = SPContext.Current.Web.Url + "/_layouts/sporganizer/registration.aspx";
                            licenseHyperLinkButton.Text = ConstantParm.LICENSE_MESSAGE1 + objEval.GetNthDay() + ConstantParm.LICENSE_MESSAGE2 + objEval.GetTotalPeriod() + ConstantParm.LICENSE_MESSAGE3;
                        }
                        #endregion

                        // Standard and enterprise licenses hide both the license bar and the link.
                        if (Product.LicenseType == ConstantParm.STANDARD || Product.LicenseType == ConstantParm.ENTERPRISE)
                        {
                            lictbar.Visible = false;
                            licenseHyperLinkButton.Visible = false;
                        }
                        // Consulting licenses are redirected only after their evaluation period
                        // has expired.
                        if (Product.EvalType == Product.EvalTypeEnum.Consulting)
                        {
                            if (Product.isEvalPeriodExpired)
                            {
                                SPUtility.Redirect("/_layouts/sporganizer/registration.aspx", SPRedirectFlags.Trusted, Context);
                            }
                        }
                        
                    }

                    TreeView2.CollapseImageUrl = "/_layouts/sporganizer/images/expand_down_15.png";
                    TreeView2.ExpandImageUrl = "/_layouts/sporganizer/images/expand_right_15.png";
                    fldsection.Visible = true;

                    var site = SPContext.Current.Site;
                    var web = SPContext.Current.Web;
                    SPContentTypeCollection ctypeCollection = web.ContentTypes;
                    // Builds the tree. A content type's group is added as a root node if it is not
                    // already present and is not "hidden" (checked case-insensitively). Then the
                    // whole collection is walked again to attach each content type under the group
                    // node whose text equals its Group. Root order follows each group's first
                    // appearance. The final pass runs after every group exists, and duplicates are
                    // skipped, so the result matches a single pass.
                    foreach (SPContentType ctype in ctypeCollection)
                    {
                        TreeNode node = new TreeNode(ctype.Group);
                        bool flag = false;
                        foreach (TreeNode cnode in TreeView2.Nodes)
                        {
                            if (cnode.Text == node.Text)
                            {
                                flag = true;
                            }
                        }
                        // Content types in the "hidden" group get no root node, so they never
                        // appear in the tree.
                        if (flag == false && node.Text.ToLower() != "hidden")
                        {
                            TreeView2.Nodes.Add(node);
                        }
                        TreeNodeCollection GrNodeCollection = TreeView2.Nodes;

                        foreach (SPContentType ctypetemp in ctypeCollection)
                        {
                            foreach (TreeNode GrNode in GrNodeCollection)
                            {
                                if (ctypetemp.Group == GrNode.Text)
                                {
                                    TreeNode ctNode = new TreeNode(ctypetemp.Name);
                                    bool flag1 = false;
                                    foreach (TreeNode cnode in GrNode.ChildNodes)
                                    {
                                        if (ctNode.Text == cnode.Text)
                                        {
                                            flag1 = true;
                                        }
                                    }
                                    if (flag1 == false)
                                    {
                                        GrNode.ChildNodes.Add(ctNode);
                                    }

                                    var ct_content = web.ContentTypes[ctNode.Text];

                                }
                            }
                        }
                    }
                    // With at least one content type, the first root is selected and its group is
                    // bound. If every content type is in the hidden group, Nodes[0] throws; the
                    // exception is logged and the user is redirected to the error page.
                    if (ctypeCollection.Count > 0)
                    {
                        // An expand depth of 0 shows only the collapsed group nodes.
                        TreeView2.ExpandDepth = 0;
                        SPGridView1.Visible = true;
                        SPGridView2.Visible = false;

                        var treeviewNodeText = TreeView2.Nodes[0].Text;
                        var node = TreeView2.Nodes[0];
                        // This marks the first group as selected, so handlers that later read
                        // SelectedNode see it.
                        node.Select();

                        site = SPContext.Current.Site;
                        web = SPContext.Current.Web;
                        SPContentTypeCollection ctCollection = web.ContentTypes;

                        // The "Name" column feeds the data key that the row-bound, delete and
                        // export paths read back. This table mirrors the depth-0 branch of the
                        // selection handler.
                        using (DataTable dataTable = new DataTable())
                        {
                            dataTable.Columns.Add("Name");
                            dataTable.Columns.Add("Description");
                            dataTable.Columns.Add("Parent");
                            dataTable.Columns.Add("ParentWeb");
                            dataTable.Columns.Add("ReadOnly");
                            dataTable.Columns.Add("Version");
                            foreach (SPContentType ct in ctCollection)
                            {
                                if (ct.Group == treeviewNodeText)
                                {
                                    DataRow dr = dataTable.NewRow();
                                    dr["Name"] = ct.Name;
                                    dr["Description"] = ct.Description;
                                    dr["Parent"] = ct.Parent.Name;
                                    dr["ParentWeb"] = ct.ParentWeb;
                                    dr["ReadOnly"] = ct.ReadOnly;
                                    dr["Version"] = ct.Version;
                                    dataTable.Rows.Add(dr);
                                    dataTable.AcceptChanges();
                                }
                            }
                            SPGridView1.DataSource = dataTable.DefaultView;
                            SPGridView1.DataBind();
                        }
                    }
                    else
                    {
                        // With no content types at all, only the empty-grid and empty-tree
                        // messages are shown.
                        emptygridview.Visible = true;
                        emptytreeliteral.Visible = true;
                    }
                }
            }
            catch (System.TimeoutException)
            {
                // Timeouts redirect without logging.
                Response.Redirect(ConstantParm.ERROR_PAGE_PATH, false);
            }
            catch (Exception exc)
            {
                // Only the exception message is logged; the stack trace is not.
                LoggingService.LogError(ConstantParm.LOGGINGSERVICENAME, exc.Message);
                Response.Redirect(ConstantParm.ERROR_PAGE_PATH, false);
            }
        }

        /// <summary>
        /// Handles the SelectedNodeChanged event of the TreeView1 control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void TreeView1_SelectedNodeChanged(object sender, EventArgs e)
        {
            // Wired to TreeView2. Depth 0 is a group node, and any deeper node is a content type.
            TreeView2.SelectedNodeStyle.BorderColor = Color.Aqua;
            string groupname = TreeView2.SelectedNode.Text;
            // For a group, its content types are bound to SPGridView1 and update and export are
            // offered. For a content type, its fields are bound to SPGridView2 and the column
            // buttons are shown.
            if (TreeView2.SelectedNode.Depth == 0)
            {
                btnAddColumn.Visible = false;
                btnAddNewColumn.Visible = false;
                btnUpdate.Visible = true;
                btnExport.Visible = true;
                SPGridView1.Visible = true;
                SPGridView2.Visible = false;

                var site = SPContext.Current.Site;
                var web = SPContext.Current.Web;
                SPContentTypeCollection ctCollection = web.ContentTypes;
                using (DataTable dataTable = new DataTable())
                {
                    dataTable.Columns.Add("Name");
                    dataTable.Columns.Add("Description");
                    dataTable.Columns.Add("Parent");
                    dataTable.Columns.Add("ParentWeb");
                    dataTable.Columns.Add("ReadOnly");
                    dataTable.Columns.Add("Version");
                    foreach (SPContentType ct in ctCollection)
                    {
                        if (ct.Group == groupname)
                        {
                            DataRow dr = dataTable.NewRow();
                            dr["Name"] = ct.Name;
                            dr["Description"] = ct.Description;
                            dr["Parent"] = ct.Parent.Name;
                            dr["ParentWeb"] = ct.ParentWeb;
                            dr["ReadOnly"] = ct.ReadOnly;
                            dr["Version"] = ct.Version;
                            dataTable.Rows.Add(dr);
                            dataTable.AcceptChanges();
                        }
                    }
                    SPGridView1.DataSource = dataTable.DefaultView;
                    SPGridView1.DataBind();
                }
            }
            else
            {
                btnUpdate.Visible = false;
                btnExport.Visible = false;
                btnAddColumn.Visible = true;
                btnAddNewColumn.Visible = true;
                SPGridView1.Visible = false;
                SPGridView2.Visible = true;    

                var web = SPContext.Current.Web;
                // At this depth, the node text is a content type name, looked up by name in the
                // web's content types.
                var contentType = web.ContentTypes[groupname];
                using (DataTable dataTable = new DataTable())
                {
                    dataTable.Columns.Add("Name");
                    dataTable.Columns.Add("Type");
                    dataTable.Columns.Add("Group");
                    dataTable.Columns.Add("DefaultValue");
                    dataTable.Columns.Add("Required");
                    dataTable.Columns.Add("Hidden");
                    dataTable.Columns.Add("EnforceUnique");
                    dataTable.Columns.Add("Description");
                    // Each field becomes one row. Its Title fills the "Name" key that the delete
                    // handler uses to find the field again.
                    foreach (SPField fld in contentType.Fields)
                    {
                        DataRow dr = dataTable.NewRow();
                        dr["Name"] = fld.Title;
                        dr["Type"] = fld.Type;
                        dr["Group"] = fld.Group;
                        dr["DefaultValue"] = fld.DefaultValue;
                        dr["Required"] = fld.Required;
                        dr["Hidden"] = fld.Hidden;
                        dr["EnforceUnique"] = fld.EnforceUniqueValues;
                        dr["Description"] = fld.Description;
                        dataTable.Rows.Add(dr);
                        dataTable.AcceptChanges();
                    }
                    SPGridView2.DataSource = dataTable.DefaultView;
                    SPGridView2.DataBind();
                }
            }
        }

        /// <summary>
        /// Handles the Click event of the btnDelete control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void btnDelete_OnClick(object sender, EventArgs e)
        {
            // Deletes the checked rows of whichever grid matches the selected node's depth. Each
            // row has its own try block, so one failure is audited and the loop continues. The
            // closing redirect reloads the page.
            var web = SPContext.Current.Web;

            var proxy = DORNEMEXServiceClient.GetProxy();
            if (TreeView2.SelectedNode.Depth == 0)
            {
                foreach (GridViewRow gridRow in SPGridView1.Rows)
                {
                    try
                    {
                        CheckBox chkBx = gridRow.FindControl("chkRow") as CheckBox;

                        if (chkBx.Checked )
                        {
                            // The content type name comes from the grid's data key, not from the
                            // cell text.
                            ctypeName = SPGridView1.DataKeys[gridRow.RowIndex].Values["Name"].ToString();
                            var selContentType = web.ContentTypes[ctypeName];

                            ///To write XML to a variable
                            StringWriter swriter = new StringWriter();
                            // This one-row table of web and content type name is serialised with
                            // WriteXml into Definition for the audit action entry.
                            DataTable dt = new DataTable(ConstantParm.DORNEMEX_DATATABLE);
                            dt.Columns.Add(ConstantParm.DORNEMEX_URL);
                            dt.Columns.Add(ConstantParm.DORNEMEX_CONTENTTYPE);
                            DataRow drow = dt.NewRow();
                            drow[ConstantParm.DORNEMEX_URL] = SPContext.Current.Web;
                            drow[ConstantParm.DORNEMEX_CONTENTTYPE] = selContentType.Name;
                            dt.Rows.Add(drow);
                            dt.WriteXml(swriter);
                            Definition = swriter.ToString();


                            if (selContentType != null)
                            {
                                // Any usage blocks deletion, and each usage is logged instead.
                                // Only a content type with zero usages is deleted, and web.Update
                                // persists that.
                                IList<SPContentTypeUsage> usages = SPContentTypeUsage.GetUsages(selContentType);
                                if (usages.Count > 0)
                                {
                                    foreach (SPContentTypeUsage usage in usages)
                                    {
                                        // Three-way message choice: a list usage other than the
                                        // custom field page, a non-list usage other than that
                                        // page, or that page itself regardless of kind.
                                        if (usage.IsUrlToList && usage.Url != ConstantParm.PATH_TO_CUSTOMFIELD_PAGE)
                                        {
                                            LoggingService.LogMessage(ConstantParm.LOGGINGSERVICENAME, ConstantParm.DORNEMEX_LB_014 + selContentType.Name + ConstantParm.DORNEMEX_ERR_MSG + usage.Url);
                                        }
                                        else if (!usage.IsUrlToList && usage.Url != ConstantParm.PATH_TO_CUSTOMFIELD_PAGE)
                                        {
                                            LoggingService.LogMessage(ConstantParm.LOGGINGSERVICENAME, ConstantParm.DORNEMEX_LB_014 + selContentType.Name + ConstantParm.DORNEMEX_ERR_MSG1 + usage.Url);
                                        }
                                        else if (usage.Url == ConstantParm.PATH_TO_CUSTOMFIELD_PAGE)
                                        {
                                            LoggingService.LogMessage(ConstantParm.LOGGINGSERVICENAME, ConstantParm.DORNEMEX_LB_014 + selContentType.Name + ConstantParm.DORNEMEX_ERR_MSG2);
                                        }
                                    }
                                }
                                else
                                {
                                    web.ContentTypes.Delete(selContentType.Id);
                                    web.Update();
                                }
                            }

                            /// Audit Log trail
                            proxy.AddActionEntry(ConstantParm.DORNEMEX_DATATABLE, Definition, SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, ConstantParm.DORNEMEX_AUDIT_PASS, ConstantParm.DORNEMEX_AUDIT_MODIFY);
                            proxy.AddAuditObjectEntry(selContentType.Name, SPContext.Current.Web.Title, ConstantParm.DORNEMEX_AUDIT_TYPE, SPContext.Current.Web.Url);
                            proxy.AddAuditDetailsEntry(selContentType.Name, "", "", DateTime.UtcNow, ConstantParm.DORNEMEX_AUDIT_PASS, ConstantParm.DORNEMEX_AUDIT_MODIFY);
                            //End here
                        }
                    }
                    catch (Exception ex)
                    {
                        // The failure audit records the exception message and the current
                        // ctypeName, with an empty definition.
                        LoggingService.LogError(ConstantParm.LOG_SERVICENAME, ex.Message);
                        proxy.AddActionEntry(ConstantParm.DORNEMEX_DATATABLE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, ex.Message, ConstantParm.DORNEMEX_AUDIT_FAIL);
                        proxy.AddAuditObjectEntry(ctypeName, SPContext.Current.Web.Title, ConstantParm.DORNEMEX_AUDIT_TYPE, SPContext.Current.Web.Url);
                        proxy.AddAuditDetailsEntry(ConstantParm.DORNEMEX_DATATABLE, "", "", DateTime.UtcNow, ex.Message, ConstantParm.DORNEMEX_AUDIT_FAIL);
                    }
                }
            }
            else
            {
                // At content type level, each checked field is unlinked from the selected content
                // type.
                foreach (GridViewRow gridRow in SPGridView2.Rows)
                {
                    try
                    {
                        CheckBox chkBx = gridRow.FindControl("chkRow") as CheckBox;
                        if (chkBx.Checked)
                        {
                            // Here the selected node text is the content type name, and the field
                            // title comes from SPGridView2's data key.
                            ctypeName = TreeView2.SelectedNode.Text;
                            fldName = SPGridView2.DataKeys[gridRow.RowIndex].Values["Name"].ToString();
                            var selContentType = web.ContentTypes[ctypeName];

                            ///To write XML to a variable
                            StringWriter swriter = new StringWriter();
                            // Same audit snapshot as above, with an extra field column.
                            DataTable dt = new DataTable(ConstantParm.DORNEMEX_DATATABLE);
                            dt.Columns.Add(ConstantParm.DORNEMEX_URL);
                            dt.Columns.Add(ConstantParm.DORNEMEX_CONTENTTYPE);
                            dt.Columns.Add(ConstantParm.DORNEMEX_FIELD);
                            DataRow drow = dt.NewRow();
                            drow[ConstantParm.DORNEMEX_URL] = SPContext.Current.Web;
                            drow[ConstantParm.DORNEMEX_CONTENTTYPE] = selContentType.Name;
                            drow[ConstantParm.DORNEMEX_FIELD] = fldName;
                            dt.Rows.Add(drow);
                            dt.WriteXml(swriter);
                            Definition = swriter.ToString();

                            // The field is found by the title shown in the grid. An SPFieldLink
                            // built from it carries the field's Id, and FieldLinks.Delete removes
                            // the link by that Id before Update persists the change.
                            var fld_val = selContentType.Fields[fldName];
                            SPFieldLink SPCT_fld = new SPFieldLink(fld_val);
                            if (selContentType != null)
                            {
                                selContentType.FieldLinks.Delete(SPCT_fld.Id);
                                selContentType.Update();
                            }

                            /// Audit Log trail
                            proxy.AddActionEntry(ConstantParm.TABLENAME, Definition, SPContext.Current.Web.CurrentUser.LoginName,
                                             DateTime.UtcNow, ConstantParm.DORNEMEX_AUDIT_PASS, ConstantParm.DORNEMEX_AUDIT_MODIFY);
                            proxy.AddAuditObjectEntry(fldName, selContentType.Name, "Information column Updated",
                                                  SPContext.Current.Web.Url);
                            proxy.AddAuditDetailsEntry(fldName, "", "", DateTime.UtcNow, ConstantParm.DORNEMEX_AUDIT_PASS,
                                                 ConstantParm.DORNEMEX_AUDIT_MODIFY);
                            //End here

                        }
                    }
                    catch (Exception ex)
                    {
                        // The failure audit reuses the field and content type names last assigned,
                        // together with the exception message.
                        LoggingService.LogError(ConstantParm.LOG_SERVICENAME, ex.Message);
                        proxy.AddActionEntry(ConstantParm.TABLENAME, Definition, SPContext.Current.Web.CurrentUser.LoginName,
                                             DateTime.UtcNow, ex.Message, ConstantParm.DORNEMEX_AUDIT_FAIL);
                        proxy.AddAuditObjectEntry(fldName, ctypeName, "Information column Updated", SPContext.Current.Web.Url);
                        proxy.AddAuditDetailsEntry(fldName, "", "", DateTime.UtcNow, ex.Message, ConstantParm.DORNEMEX_AUDIT_FAIL);
                    }
                }
            }
            // The redirect is a fresh GET, so Page_Load's first-request branch rebuilds the tree
            // and selects the first group again.
            SPUtility.Redirect("/_layouts/sporganizer/Viewer.aspx", SPRedirectFlags.Trusted, Context);
        }

        /// <summary>
        /// Handles the RowDataBound event of the SPGridView1 control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.Web.UI.WebControls.GridViewRowEventArgs"/> instance containing the event data.</param>
        protected void SPGridView1_OnRowDataBound(object sender, GridViewRowEventArgs e)
        { 
            // For each content type row, two dropdowns list where that content type is used: list
            // URLs and content types in webs of the site collection.
            var site = SPContext.Current.Site;
            var web = SPContext.Current.Web; 
            if (e.Row.RowType == DataControlRowType.DataRow)
            {
                var dl_ctype = (DropDownList)e.Row.FindControl("dlctype");
                var dl_list = (DropDownList)e.Row.FindControl("dllist");

                List<string> pathList = new List<string>();
                List<string> ctList = new List<string>();
                string ctname = SPGridView1.DataKeys[e.Row.RowIndex].Values["Name"].ToString();
                SPContentType selctype = web.ContentTypes[ctname];
                // With no usages, the content type dropdown is hidden here, and the list dropdown
                // is hidden below because pathList stays empty.
                IList<SPContentTypeUsage> usages = SPContentTypeUsage.GetUsages(selctype);
                if (usages.Count == 0)
                {
                    dl_ctype.Visible = false;
                }
                else
                {
                    foreach (SPContentTypeUsage usage in usages)
                    {
                        // Usages with IsUrlToList go to the list dropdown by URL.
                        if (usage.IsUrlToList)
                        {
                            pathList.Add(usage.Url);
                        }
                        else
                        {
                            // Other usages are matched by server-relative URL against every web in
                            // the site collection, and the content type with the usage Id is read
                            // from the matching web. The using block disposes each web that
                            // AllWebs opens.
                            foreach (SPWeb web1 in site.AllWebs)
                            {
                                using (web1)
                                {
                                    if (web1.ServerRelativeUrl == usage.Url)
                                    {
                                        var ss = web1.ContentTypes[usage.Id];
                                        ctList.Add(ss.Name);
                                    }
                                }
                            }
                        }
                    }
                    dl_ctype.DataSource = ctList;
                    dl_ctype.DataBind();
                    dl_list.DataSource = pathList;
                    dl_list.DataBind();
                }
                // Each dropdown is hidden when its list ended up empty, even if the other one has
                // entries.
                if (pathList.Count == 0)
                {
                    dl_list.Visible = false;
                }
                if (ctList.Count == 0)
                {
                    dl_ctype.Visible = false;
                }
            }
        }

        /// <summary>
        /// Handles the Click event of the btnExport control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void btnExport_Click(object sender, EventArgs e)
        {
            //Code to Audit Log Trail
            var proxy = DORNEMEXServiceClient.GetProxy();
            //End

            var site = SPContext.Current.Site;
            // Exports the content type names of the selected group as a downloadable file.
            var web = SPContext.Current.Web;
            SPContentTypeCollection ctCollection = web.ContentTypes;
            // With no content types in the web, the click does nothing.
            if (ctCollection.Count > 0)
            {
                try
                {
                    ViewerExport exportobj = new ViewerExport();
                    // The selected node is taken as a group. The selection handler hides this
                    // button at content type level.
                    string groupname = TreeView2.SelectedNode.Text;
                    List<string> list = new List<string>();
                    foreach (SPContentType ct in ctCollection)
                    {
                        if (ct.Group == groupname)
                        {
                            list.Add(ct.Name);
                        }
                    }
                    // The names are passed in collection order, and the handler then expects a
                    // file at exportobj.FilePath.
                    exportobj.CtypesList(list);
                    FileInfo fileInfo = new FileInfo(exportobj.FilePath);
                    // If no file exists at that path, nothing is sent and nothing is audited.
                    if (fileInfo.Exists)
                    {
                        using (MemoryStream ms = new MemoryStream())
                        {
                            using (FileStream fs = System.IO.File.OpenRead(fileInfo.FullName))
                            {
                                ms.SetLength(fs.Length);
                                fs.Read(ms.GetBuffer(), 0, (int)fs.Length);
                                ms.Flush();
                            }
                            string fileExtension = ConstantParm.DORNEMEX_FILEEXT;
                            // The download name is formatted from the group name, the local date
                            // as eight digits (year first), and the extension constant.
                            string fileName = string.Format(ConstantParm.DORNEMEX_ASSIGN_VIEWER_FILENAME, TreeView2.SelectedNode.Text, DateTime.Now.ToString("yyyyMMdd"), fileExtension);
                            Response.AddHeader(ConstantParm.DORNEMEX_HEADER_CONTENT, ConstantParm.DORNEMEX_HEADER_ATTACHFILENAME + fileName);
                            // Content-Length is taken from the file's size on disk.
                            Response.AddHeader(ConstantParm.DORNEMEX_HEADER_CONTENTLENGTH, fileInfo.Length.ToString());
                            Response.ContentType = ConstantParm.DORNEMEX_CONTENTTYPEHEADER;
                            // TransmitFile writes the file, Flush sends it before it is deleted,
                            // and Response.End ends the request.
                            Response.TransmitFile(exportobj.FilePath);
                            Response.Flush();
                            fileInfo.Delete();
                            Response.End();
                        }
                    }
                }
                catch (System.Threading.ThreadAbortException)
                {
                }
                catch (Exception exc)
                {
                    // Other failures are logged, and a failed audit entry is added without object
                    // names.
                    LoggingService.LogError(ConstantParm.LOG_SERVICENAME, exc.Message);
                    proxy.AddActionEntry(ConstantParm.DORNEMEX_DATATABLE, Definition, SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, exc.Message, ConstantParm.DORNEMEX_AUDIT_FAIL);
                    proxy.AddAuditObjectEntry("", "", "Information column Updated", SPContext.Current.Web.Url);
                    proxy.AddAuditDetailsEntry("", "", "", DateTime.UtcNow, exc.Message, ConstantParm.DORNEMEX_AUDIT_FAIL);
                }
            }
        }

        /// <summary>
        /// Handles the Click event of the ImageButton1 control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void ImageButton1_OnClick(object sender, EventArgs e)
        {
            // Sends the user to the reports list page.
            Microsoft.SharePoint.Utilities.SPUtility.Redirect("/_layouts/sporganizer/listofreports.aspx", SPRedirectFlags.Trusted, Context);
        }        

        #endregion
    }
}
