/*
 * Builds an editable SharePoint grid where a user enters taxonomy group details (name,
 * description, term store, managers, contributors) row by row, then creates groups for the checked
 * rows in the chosen term stores. The grid's row count lives in view state under the MainRow key
 * as a one-column table. Each Add click copies every row's entries into a second view-state table,
 * appends one row, rebinds, and writes the copy back, so typed values survive the rebind. Each
 * row's store dropdown is filled with the site's term stores, using the store id as value and the
 * name as text. The create click runs inside a long operation, creates and commits one group per
 * checked row, records success or failure through the service proxy, then closes the dialog or
 * redirects.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Taxonomy;
using Microsoft.SharePoint.WebControls;
using DORNEMEX.Service;
using SPOrganizer.Common.Model;
using Pelvera.Dornemex.Common.Constants;

namespace SPOrganizer.Layouts.sporganizer
{
    public partial class AddTaxonomyGroups : SPOLayoutPageBase
    {
        #region Methods

        /// <summary>
        /// Hides the ribbon command UI, but only when the page was opened as a dialog, so that a
        /// full-page visit keeps its ribbon.
        /// </summary>
        private void HideRibbon()
        {
            if (IsModal())
            {
                SPRibbon ribbon = SPRibbon.GetCurrent(Page);
                // GetCurrent can return null when the page has no ribbon, so the null check avoids
                // an exception on such master pages.
                if (ribbon != null)
                    ribbon.CommandUIVisible = false;
            }
        }

        #endregion Methods

        #region Events

        /// <summary>
        /// Prerender runs after the click handlers, so the ribbon is hidden on the first load and
        /// on every postback alike.
        /// </summary>
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            HideRibbon();
        }

        /// <summary>
        /// Sets up the grid with a single empty entry row on the first request; postbacks skip this
        /// so the controls keep their posted values.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
                if (!Page.IsPostBack)
                {
                    SPWeb mySocialWeb = SPContext.Current.Web;

                    // The Title column only gives each grid row a data item; the add handler
                    // counts these rows to decide how many grid rows to render.
                    DataTable dt = new DataTable();
                    dt.Columns.Add(DornemexCoreConstants.Title);
                    DataRow dr = dt.NewRow();
                    dr[DornemexCoreConstants.Title] = SPContext.Current.Web.Title;
                    dt.Rows.Add(dr);
                    dt.AcceptChanges();
                    // Stored so the add handler can grow the row source by one without losing the
                    // existing row count.
                    ViewState[DornemexCoreConstants.MainRow] = dt;

                    SPGridView1.DataSource = dt.DefaultView;
                    SPGridView1.DataBind();

                    // With one bound row this loop runs once, refilling the dropdown that the
                    // row-data-bound handler has already filled during DataBind.
                    foreach (SPGridViewRow row in SPGridView1.Rows)
                    {
                        TaxonomySession session = new TaxonomySession(SPContext.Current.Site);
                        // Each store becomes a pair of its GUID as a string (the Key) and its
                        // display name (the Value); the create handler later parses that key back
                        // into a Guid.
                        IEnumerable<KeyValuePair<string, string>> taxStores =
                            session.TermStores.Cast<TermStore>().Select(
                                store => new KeyValuePair<string, string>(store.Id.ToString(), store.Name));
                        DropDownList ddlTaxonomyStore =
                            (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(DornemexCoreConstants.TaxonomyStoresDropDown);
                        ddlTaxonomyStore.DataSource = taxStores.ToList();
                        ddlTaxonomyStore.DataMember = DornemexCoreConstants.Key;
                        ddlTaxonomyStore.DataValueField = DornemexCoreConstants.Key;
                        ddlTaxonomyStore.DataTextField = DornemexCoreConstants.Value;
                        ddlTaxonomyStore.DataBind();
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure, such as no taxonomy service reachable, is logged by message only
                // and the page renders with whatever was bound.
                LoggingService.LogError(DornemexCoreConstants.SPOrganizer, ex.Message);
            }
        }

        /// <summary>
        /// Adds one more blank entry row to the grid while keeping what the user already typed in
        /// the existing rows.
        /// </summary>
        protected void btnAddNewRow_OnClick(object sender, EventArgs e)
        {
            try
            {
                // Columns are added by name only, so they are string columns and the numeric
                // dropdown index below is stored as its text form.
                DataTable dt = new DataTable();
                dt.Columns.Add(DornemexCoreConstants.GroupName);
                dt.Columns.Add(DornemexCoreConstants.GroupDescription);
                dt.Columns.Add(DornemexCoreConstants.TaxonomyStorePath);
                dt.Columns.Add(DornemexCoreConstants.TaxonomyManager);
                dt.Columns.Add(DornemexCoreConstants.TaxonomyContributors);

                // Reads each row on its own; a row whose controls cannot be found is logged and
                // left out of the copy, so later rows shift up by one when restored.
                foreach (SPGridViewRow row in SPGridView1.Rows)
                {
                    try
                    {
                        DataRow dr = dt.NewRow();
                        TextBox txtBox = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(DornemexCoreConstants.GroupName);
                        dr[DornemexCoreConstants.GroupName] = txtBox.Text;

                        TextBox txtBox1 = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(DornemexCoreConstants.GroupDescription);
                        dr[DornemexCoreConstants.GroupDescription] = txtBox1.Text;

                        DropDownList ddl =
                            (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(DornemexCoreConstants.TaxonomyStoresDropDown);
                        // Saves the selected position rather than the store id; AssignDataToGrid
                        // restores the choice by this index, e.g. a stored 2 reselects the third
                        // store in the list.
                        dr[DornemexCoreConstants.TaxonomyStorePath] = ddl.SelectedIndex;

                        TextBox txtBoxManager = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(DornemexCoreConstants.TaxonomyManagerName);
                        dr[DornemexCoreConstants.TaxonomyManager] = txtBoxManager.Text;

                        TextBox txtBoxContributors = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(DornemexCoreConstants.TaxonomyContributor);
                        dr[DornemexCoreConstants.TaxonomyContributors] = txtBoxContributors.Text;

                        dt.Rows.Add(dr);
                        dt.AcceptChanges();
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(DornemexCoreConstants.SPOrganizer, ex.Message);
                    }
                }

                // Kept in view state as well as passed along, because AssignDataToGrid reads the
                // copy from there rather than from a parameter.
                ViewState[DornemexCoreConstants.TaxonomyCollection] = dt;
                if (ViewState[DornemexCoreConstants.MainRow] != null)
                {
                    DataTable listDt = (DataTable)ViewState[DornemexCoreConstants.MainRow];

                    DataRow lisdDr = null;
                    if (listDt.Rows.Count > 0)
                    {
                        // Each pass overwrites lisdDr with a fresh row, and only the row left
                        // after the loop is added, so the row source grows by exactly one row per
                        // click.
                        for (int i = 1; i <= listDt.Rows.Count; i++)
                        {
                            try
                            {
                                lisdDr = listDt.NewRow();
                                lisdDr[DornemexCoreConstants.Title] = SPContext.Current.Web.Title;
                            }
                            catch (Exception ex)
                            {
                                LoggingService.LogError(DornemexCoreConstants.SPOrganizer, ex.Message);
                            }
                        }
                        // Adding the row after the loop means a source with N rows becomes N+1,
                        // giving one new blank grid row at the end.
                        listDt.Rows.Add(lisdDr);
                        ViewState[DornemexCoreConstants.MainRow] = listDt;
                        // Rebinding recreates all row controls empty, which is why the saved copy
                        // must be written back afterwards.
                        SPGridView1.DataSource = listDt;
                        SPGridView1.DataBind();

                        TaxonomySession session = new TaxonomySession(SPContext.Current.Site);
                        IEnumerable<KeyValuePair<string, string>> taxStores =
                            session.TermStores.Cast<TermStore>().Select(
                                store => new KeyValuePair<string, string>(store.Id.ToString(), store.Name));
                        // The last row is the newly added one; its dropdown is filled here as well
                        // as in the row-data-bound handler.
                        DropDownList ddlTaxonomyStore =
                            (DropDownList)SPGridView1.Rows[SPGridView1.Rows.Count - 1].FindControl(DornemexCoreConstants.TaxonomyStoresDropDown);
                        ddlTaxonomyStore.DataSource = taxStores.ToList();
                        ddlTaxonomyStore.DataMember = DornemexCoreConstants.Key;
                        ddlTaxonomyStore.DataValueField = DornemexCoreConstants.Key;
                        ddlTaxonomyStore.DataTextField = DornemexCoreConstants.Value;
                        ddlTaxonomyStore.DataBind();
                    }
                }

                // Must run after the rebind above, because it writes the saved values into the
                // newly created row controls by index.
                AssignDataToGrid();
            }
            catch (Exception ex)
            {
                LoggingService.LogError(DornemexCoreConstants.SPOrganizer, ex.Message);
            }
        }

        /// <summary>
        /// Fills the store dropdown for each data row as it is bound, so every rebind of the grid
        /// gets a populated list; header and footer rows are skipped.
        /// </summary>
        protected void SPGridView1_OnRowDataBound(object sender, GridViewRowEventArgs e)
        {
            try
            {
                SPSite site = SPContext.Current.Site;
                SPWeb mySocialWeb = SPContext.Current.Web;
                TaxonomySession session = new TaxonomySession(site);
                if (e.Row.RowType == DataControlRowType.DataRow)
                {
                    DropDownList ddlTaxonomyStore =
                      (DropDownList)e.Row.FindControl(DornemexCoreConstants.TaxonomyStoresDropDown);
                    IEnumerable<KeyValuePair<string, string>> taxStores =
                        session.TermStores.Cast<TermStore>().Select(
                            store => new KeyValuePair<string, string>(store.Id.ToString(), store.Name));
                    ddlTaxonomyStore.DataSource = taxStores.ToList();
                    ddlTaxonomyStore.DataMember = DornemexCoreConstants.Key;
                    ddlTaxonomyStore.DataValueField = DornemexCoreConstants.Key;
                    ddlTaxonomyStore.DataTextField = DornemexCoreConstants.Value;
                    ddlTaxonomyStore.DataBind();
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(DornemexCoreConstants.SPOrganizer, ex.Message);
            }
        }

        /// <summary>
        /// Copies the saved entries back into the grid rows in order, rebinding each row's store
        /// list before restoring the selection by index.
        /// </summary>
        private void AssignDataToGrid()
        {
            try
            {
                TaxonomySession session = new TaxonomySession(SPContext.Current.Site);
                int cnt = 0;
                SPWeb mySocialWeb = SPContext.Current.Web;
                // Without a saved copy, for instance if the add handler never reached that point,
                // nothing is restored and the rows stay blank.
                if (ViewState[DornemexCoreConstants.TaxonomyCollection] != null)
                {
                    DataTable dt = (DataTable)ViewState[DornemexCoreConstants.TaxonomyCollection];
                    if (dt.Rows.Count > 0)
                    {
                        // i counts saved rows from 1 while cnt is the grid row index; cnt advances
                        // only after a row is restored without an exception, so after a failure
                        // the next saved row lands in the same grid row.
                        for (int i = 1; i <= dt.Rows.Count; i++)
                        {
                            try
                            {
                                TextBox txtGroupName =
                                    (TextBox)SPGridView1.Rows[cnt].FindControl(DornemexCoreConstants.GroupName);
                                TextBox txtGroupDescription =
                                    (TextBox)SPGridView1.Rows[cnt].FindControl(DornemexCoreConstants.GroupDescription);
                                DropDownList ddlTaxStore =
                                    (DropDownList)SPGridView1.Rows[cnt].FindControl(DornemexCoreConstants.TaxonomyStoresDropDown);
                                TextBox txtTaxonomyManagerName =
                                    (TextBox)SPGridView1.Rows[cnt].FindControl(DornemexCoreConstants.TaxonomyManagerName);
                                TextBox txtTaxonomyContributorName =
                                    (TextBox)SPGridView1.Rows[cnt].FindControl(DornemexCoreConstants.TaxonomyContributor);

                                // The list is rebound here so that its items exist before the
                                // saved index is selected below.
                                IEnumerable<KeyValuePair<string, string>> taxStores =
                                    session.TermStores.Cast<TermStore>().Select(
                                        store => new KeyValuePair<string, string>(store.Id.ToString(), store.Name));
                                DropDownList ddlTaxonomyStore =
                                    (DropDownList)SPGridView1.Rows[cnt].FindControl(DornemexCoreConstants.TaxonomyStoresDropDown);
                                ddlTaxonomyStore.DataSource = taxStores.ToList();
                                ddlTaxonomyStore.DataMember = DornemexCoreConstants.Key;
                                ddlTaxonomyStore.DataValueField = DornemexCoreConstants.Key;
                                ddlTaxonomyStore.DataTextField = DornemexCoreConstants.Value;
                                ddlTaxonomyStore.DataBind();

                                txtGroupName.Text = dt.Rows[(i - 1)][DornemexCoreConstants.GroupName].ToString();
                                txtGroupDescription.Text = dt.Rows[(i - 1)][DornemexCoreConstants.GroupDescription].ToString();
                                ddlTaxStore.ClearSelection();
                                // If the store list has fewer entries than when the index was
                                // saved, the indexer throws, the row is logged, and its remaining
                                // fields stay blank.
                                ddlTaxStore.Items[int.Parse(dt.Rows[(i - 1)][DornemexCoreConstants.TaxonomyStorePath].ToString())].Selected = true;
                                txtTaxonomyManagerName.Text =
                                    dt.Rows[(i - 1)][DornemexCoreConstants.TaxonomyManager].ToString();
                                txtTaxonomyContributorName.Text =
                                    dt.Rows[(i - 1)][DornemexCoreConstants.TaxonomyContributors].ToString();
                                cnt = cnt + 1;
                            }
                            catch (Exception ex)
                            {
                                LoggingService.LogError(DornemexCoreConstants.SPOrganizer, ex.Message);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(DornemexCoreConstants.SPOrganizer, ex.Message);
            }
        }

        /// <summary>
        /// Service proxy used for action and audit entries; it is fetched when the page is built
        /// and fetched again at the start of each create click.
        /// </summary>
        DORNEMEXServiceApplicationProxy _proxy = DORNEMEXServiceClient.GetProxy();
        // Click event to create taxonomy groups from user entry.
        protected void btnCreateTaxGroup_OnClick(object sender, EventArgs e)
        {
            _proxy = DORNEMEXServiceClient.GetProxy();
            try
            {
                TaxonomySession session = new TaxonomySession(SPContext.Current.Site);
                TermStore taxstore = null;
                SPLongOperation.BeginOperation beginOperation = null;

                Group createdGroup = null;
                // The delegate runs under SPLongOperation, which shows a progress page while every
                // checked row is processed.
                beginOperation = new SPLongOperation.BeginOperation((longoperation) =>
                        {
                            foreach (SPGridViewRow row in SPGridView1.Rows)
                            {
                                try
                                {
                                    // Only rows whose select checkbox is ticked are processed;
                                    // other rows are skipped without any audit entry.
                                    CheckBox chk = ((Control)row).FindControl(DornemexCoreConstants.SelectColumn) as CheckBox;
                                    if (chk.Checked)
                                    {
                                        TextBox txtGroupName = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(DornemexCoreConstants.GroupName);
                                        TextBox txtGroupDesc = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(DornemexCoreConstants.GroupDescription);
                                        DropDownList ddl = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(DornemexCoreConstants.TaxonomyStoresDropDown);
                                        TextBox txtManager = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(DornemexCoreConstants.TaxonomyManagerName);
                                        TextBox txtContributors = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(DornemexCoreConstants.TaxonomyContributor);

                                        // taxstore is declared outside the row loop, so when no
                                        // store matches it keeps the previous row's store, or
                                        // stays null on the first row and makes CreateGroup throw
                                        // into the row-level catch.
                                        foreach (TermStore store in session.TermStores)
                                        {
                                            // new Guid throws a FormatException if the selected
                                            // value is not a GUID, e.g. when the dropdown is
                                            // empty, and that row is then recorded as failed.
                                            if (store.Id == new Guid(ddl.SelectedValue))
                                                taxstore = store;
                                        }

                                        // Group name and description are trimmed before use; the
                                        // group exists in the store only once CommitAll runs
                                        // below.
                                        createdGroup = taxstore.CreateGroup(txtGroupName.Text.Trim());
                                        createdGroup.Description = txtGroupDesc.Text.Trim();

                                        // Managers are optional; a blank or all-whitespace box
                                        // skips this step.
                                        if (txtManager.Text.Trim() != "")
                                        {
                                            try
                                            {
                                                // Entries are separated by semicolons and resolved
                                                // through the web's AllUsers collection, so each
                                                // entry must match a user already known to that web.
                                                string[] managerCollection = txtManager.Text.Trim().Split(';');
                                                foreach (SPUser managerUser in SPContext.Current.Web.AllUsers.GetCollection(managerCollection))
                                                {
                                                    try
                                                    {
                                                        createdGroup.AddGroupManager(managerUser.LoginName);
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        // A single manager that cannot be added is logged
                                                        // and audited with the Status value, and the loop
                                                        // moves on to the next manager.
                                                        LoggingService.LogError(DornemexCoreConstants.SPOrganizer, ex.Message);
                                                        _proxy.AddActionEntry(DornemexCoreConstants.TaxonomyGroups, string.Empty, SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, DornemexCoreConstants.Status, ex.Message);
                                                        _proxy.AddAuditObjectEntry(createdGroup.Name, createdGroup.TermStore.Name, DornemexCoreConstants.TaxonomyGroups, SPContext.Current.Site.Url);                                                        
                                                        _proxy.AddAuditDetailsEntry(DornemexCoreConstants.TaxonomyGroups, string.Empty, createdGroup.Name, DateTime.UtcNow, DornemexCoreConstants.Status, ex.Message);
                                                    }
                                                }
                                            }
                                            catch (Exception ex)
                                            {
                                                // A failure resolving the whole manager list is
                                                // audited the same way, but the group is still
                                                // committed below.
                                                LoggingService.LogError(DornemexCoreConstants.SPOrganizer, ex.Message);
                                                _proxy.AddActionEntry(DornemexCoreConstants.TaxonomyGroups, string.Empty, SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, DornemexCoreConstants.Status, ex.Message);
                                                _proxy.AddAuditObjectEntry(createdGroup.Name, createdGroup.TermStore.Name, DornemexCoreConstants.TaxonomyGroups, SPContext.Current.Site.Url);
                                                _proxy.AddAuditDetailsEntry(DornemexCoreConstants.TaxonomyGroups, string.Empty, createdGroup.Name, DateTime.UtcNow, DornemexCoreConstants.Status, ex.Message);
                                            }
                                        }

                                        // Contributors follow the same semicolon-separated,
                                        // per-user rules as managers.
                                        if (txtContributors.Text.Trim() != "")
                                        {
                                            try
                                            {
                                                string[] contributorsCollection = txtContributors.Text.Trim().Split(';');
                                                foreach (
                                                    SPUser contributorUser in
                                                        SPContext.Current.Web.AllUsers.GetCollection(contributorsCollection))
                                                {
                                                    try
                                                    {
                                                        createdGroup.AddContributor(contributorUser.LoginName);
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        LoggingService.LogError(DornemexCoreConstants.SPOrganizer, ex.Message);
                                                        _proxy.AddActionEntry(DornemexCoreConstants.TaxonomyGroups, string.Empty, SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, DornemexCoreConstants.Status, ex.Message);
                                                        _proxy.AddAuditObjectEntry(createdGroup.Name, createdGroup.TermStore.Name, DornemexCoreConstants.TaxonomyGroups, SPContext.Current.Site.Url);                                                        
                                                        _proxy.AddAuditDetailsEntry(DornemexCoreConstants.TaxonomyGroups, string.Empty, createdGroup.Name, DateTime.UtcNow, DornemexCoreConstants.Status, ex.Message);
                                                    }
                                                }
                                            }
                                            catch (Exception ex)
                                            {
                                                LoggingService.LogError(DornemexCoreConstants.SPOrganizer, ex.Message);
                                                _proxy.AddActionEntry(DornemexCoreConstants.TaxonomyGroups, string.Empty, SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, DornemexCoreConstants.Status, ex.Message);
                                                _proxy.AddAuditObjectEntry(txtGroupName.Text.Trim(), taxstore.Name, DornemexCoreConstants.TaxonomyGroups, SPContext.Current.Site.Url);                                                 
                                                _proxy.AddAuditDetailsEntry(DornemexCoreConstants.TaxonomyGroups, string.Empty, txtGroupName.Text.Trim(), DateTime.UtcNow, DornemexCoreConstants.Status, ex.Message);
                                            }
                                        }
                                        // Persists the new group, its description, managers and
                                        // contributors in one commit to the chosen store.
                                        taxstore.CommitAll();

                                        // Success entries are written after the commit, even when
                                        // some managers or contributors were only logged as
                                        // failures above.
                                        _proxy.AddActionEntry(DornemexCoreConstants.TaxonomyGroups, string.Empty, SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, DornemexCoreConstants.Success, DornemexCoreConstants.TaskCompleted);
                                        _proxy.AddAuditObjectEntry(txtGroupName.Text.Trim(), taxstore.Name, DornemexCoreConstants.TaxonomyGroups, SPContext.Current.Site.Url);
                                        _proxy.AddAuditDetailsEntry(DornemexCoreConstants.TaxonomyGroups, string.Empty, txtGroupName.Text.Trim(), DateTime.UtcNow, DornemexCoreConstants.Success, DornemexCoreConstants.TaskCompleted);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // The row's name box is looked up again because the one from
                                    // the try block is out of scope here.
                                    TextBox txtGroupName = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(DornemexCoreConstants.GroupName);
                                    LoggingService.LogError(DornemexCoreConstants.SPOrganizer, ex.Message);
                                    _proxy.AddActionEntry(DornemexCoreConstants.TaxonomyGroups, string.Empty, SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, DornemexCoreConstants.Status, ex.Message);
                                    // taxstore can still be null if the first row failed before a
                                    // store was found, so an empty store name is recorded then.
                                    _proxy.AddAuditObjectEntry(txtGroupName.Text.Trim(), taxstore != null ? taxstore.Name : string.Empty, DornemexCoreConstants.TaxonomyGroups, SPContext.Current.Site.Url);
                                    _proxy.AddAuditDetailsEntry(DornemexCoreConstants.TaxonomyGroups, string.Empty, txtGroupName.Text.Trim(), DateTime.UtcNow, DornemexCoreConstants.Status, ex.Message);
                                }
                            }

                            // Registers a script that closes the dialog, passing 1 for both the
                            // result and the return value.
                            Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "CloseWindow", "window.frameElement.commonModalDialogClose(1, 1);", true);
                            // If this is a modal, then redirect back to the shared services webapplication
                            if (IsModal())
                            {
                                // In modal mode the response is ended right here, so the redirect
                                // path below is used only for full-page visits.
                                RedirectToSSP();
                            }
                            else
                            {
                                // The redirect path is the current web's URL with the layouts path
                                // of the term store management page appended.
                                string path = SPContext.Current.Web.Url + "/_layouts/sporganizer/termstoremanagement.aspx";
                                longoperation.End(path);
                            }

                        });
                // Starts the long operation; exceptions raised inside the delegate are handled by
                // its own catches, not by the one below.
                SPLongOperation.Begin(beginOperation);
            }
            catch (Exception ex)
            {
                LoggingService.LogError(DornemexCoreConstants.SPOrganizer, ex.Message);
            }
        }

        /// <summary>
        /// Checks whether this page is a modal.
        /// </summary>
        /// <returns>
        /// Returns a boolean indicating if the page is a modal.
        /// </returns>
        private bool IsModal()
        {
            // The query-string key comes from the IsDlgCheck constant; any non-empty value counts
            // as modal, e.g. "1" gives true, while an absent or empty value gives false.
            string modalCheck = Request.QueryString[DornemexCoreConstants.IsDlgCheck];
            bool isModal = !string.IsNullOrEmpty(modalCheck);

            return isModal;
        }

        /// <summary>
        /// Redirect back to the shared services web application.
        /// </summary>
        private void RedirectToSSP()
        {
            // Writes a script that closes the surrounding dialog with result 1 and return value 1.
            Context.Response.Write("<script type='text/javascript'>window.frameElement.commonModalDialogClose(1, 1);</script>");
            Context.Response.Flush();
            // Ending the response stops all further page output, so nothing after this call
            // renders for this request.
            Context.Response.End();
        }

        #endregion Events
    }
}
