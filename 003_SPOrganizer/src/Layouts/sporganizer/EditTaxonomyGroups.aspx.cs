/*
 * Lets a user edit the name, description, group managers and contributors of managed metadata term
 * groups in one term store. On the first GET, Page_Load finds the store whose Id is the first
 * entry of the MMSGroupTypeFirstSelected query parameter. It then adds one grid row per editable
 * group and fills that row's controls. Each added row rebinds the whole grid, so
 * BindEditedProperty refills the earlier rows from a DataTable kept in ViewState. On postback,
 * btnEdit_OnClick runs inside a long operation, writes each checked row back to its group, commits
 * the store and records audit entries through the proxy field. A non-empty IsBackGroundMode query
 * parameter hides the ribbon and ends the operation by writing a text response instead of
 * redirecting.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.SharePoint;
using Microsoft.SharePoint.WebControls;
using System.Data;
using System.DirectoryServices;
using Microsoft.SharePoint.Taxonomy;
using SPOrganizer.Common.Model;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.Administration.Claims;
using System.Web.Security;
using System.Web.UI.HtmlControls;
using DORNEMEX.Service;

namespace SPOrganizer.Layouts.sporganizer
{
    public partial class EditTaxonomyGroups : SPOLayoutPageBase
    {
        #region variables

        /// <summary>
        /// Service proxy obtained once per page instance. btnEdit_OnClick uses it to write action,
        /// audit-object and audit-detail entries for each edited group, on success as well as on
        /// each caught failure.
        /// </summary>
        DORNEMEXServiceApplicationProxy proxy = DORNEMEXServiceClient.GetProxy();

        #endregion

        #region methods

        /// <summary>
        /// Hides the ribbon's command UI only in background mode. It is called from OnPreRender, so
        /// it runs on every request, postbacks included.
        /// </summary>
        private void ChangeSPOrganizerRibbonVisibility()
        {
            if (IsBackGroundMode())
            {
                var spRibbon = SPRibbon.GetCurrent(Page);

                // SPRibbon.GetCurrent returns null when the page has no ribbon, and the check
                // keeps that case from throwing.
                if (spRibbon != null)
                {
                    spRibbon.CommandUIVisible = false;
                }
            }
        }

        /// <summary>
        /// Any non-empty value turns background mode on. For example, IsBackGroundMode=false still
        /// returns true. Only a missing or empty parameter returns false.
        /// </summary>
        private bool IsBackGroundMode()
        {
            string strIsBackGroundMode = Page.Request.QueryString["IsBackGroundMode"];
            return !string.IsNullOrEmpty(strIsBackGroundMode);
        }

        #endregion
        
        #region events

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);

            // Runs after the base pre-render on every request, so the ribbon stays hidden after
            // the edit button posts back as well.
            ChangeSPOrganizerRibbonVisibility();
        }

        /// <summary>
        /// Builds the edit grid only on the first request. On postback the grid keeps what the user
        /// typed, and btnEdit_OnClick reads it from there. Any exception that escapes the inner
        /// handlers, such as a missing query parameter, ends in the outer catch and is only logged.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
                if (!Page.IsPostBack)
                {
                    string MMSGroupTypeFirstSelectedId = Page.Request.QueryString["MMSGroupTypeFirstSelected"];
                    // The parameter may hold a comma-separated list, but only its first entry is
                    // used, as a term store Id. Empty entries are dropped, so "a,,b" splits into
                    // two entries. If the parameter is absent, Split is called on null, throws,
                    // and the outer catch logs it.
                    string[] MMSGroupTypeFirstSelectedIds = MMSGroupTypeFirstSelectedId.Split(new string[] { "," },StringSplitOptions.RemoveEmptyEntries);

                    // A taxonomy session opened on the current site collection lists the term
                    // stores connected to it.
                    TaxonomySession session = new TaxonomySession(SPContext.Current.Site);
                    TermStore termStore = null;

                    // A malformed Id makes the Guid constructor throw. That exception is logged
                    // once per store, the loop still finishes, and termStore stays null.
                    foreach (TermStore store in session.TermStores)
                    {
                        try
                        {
                            if (store.Id == new Guid(MMSGroupTypeFirstSelectedIds[0]))
                            {
                                termStore = store;
                            }
                        }
                        catch(Exception ex)
                        {
                            LoggingService.LogError("Edit MMS", ex.Message);
                        }
                    }

                    // A store with no groups, or whose single group is the system group, has
                    // nothing to edit, so the request is transferred to the SharePoint error page.
                    // If termStore is still null here, this access throws into the outer catch.
                    if (termStore.Groups.Count == 0)
                        SPUtility.TransferToErrorPage("You have not selected a managed metadata service application group.");
                    else if (termStore.Groups.Count == 1 && termStore.Groups[0].IsSystemGroup)
                        SPUtility.TransferToErrorPage("You have not selected a managed metadata service application group.");
                    else
                    {
                        // rowId is the grid row that belongs to the group being processed. It
                        // advances only when a group's row has been set up without an exception.
                        int rowId = 0;
                        // dt is the grid's data source, with one row per editable group.
                        // btnEdit_OnClick reads the group Id back through the grid's data keys
                        // under the name MMSGroupId.
                        DataTable dt = new DataTable();

                        dt.Columns.Add("MMSGroupName");
                        dt.Columns.Add("MMSGroupId");

                        // dtEditMembers mirrors what was written into each grid row's controls, so
                        // those rows can be refilled after the grid is rebound. Its TermStoreId
                        // column holds the drop-down's selected index, not a store Id.
                        DataTable dtEditMembers = new DataTable();
                        dtEditMembers.Columns.Add("GroupName");
                        dtEditMembers.Columns.Add("GroupDescription");
                        dtEditMembers.Columns.Add("TermStoreId");
                        dtEditMembers.Columns.Add("Members");
                        dtEditMembers.Columns.Add("Contributors");

                        foreach (Group group in termStore.Groups)
                        {
                            try
                            {
                                // Each group is handled by at most one of the two branches. This
                                // one takes groups that are neither system nor site-collection
                                // groups. The later branch takes site-collection groups whose
                                // access list includes the current site collection.
                                if (!group.IsSystemGroup && !group.IsSiteCollectionGroup)
                                {
                                    SPWeb web = SPContext.Current.Web;

                                    DataRow drEditCategories = dt.NewRow();

                                    // The MMSGroupName column receives the current web's title,
                                    // not the group's name. The group's name goes into the
                                    // txtGroupName box below.
                                    drEditCategories["MMSGroupName"] = SPContext.Current.Web.Title;
                                    drEditCategories["MMSGroupId"] = group.Id.ToString();

                                    dt.Rows.Add(drEditCategories);
                                    dt.AcceptChanges();

                                    // Rebinding recreates every row's controls empty, so
                                    // BindEditedProperty runs straight after it to restore the
                                    // rows already filled. Example with two groups: on the second
                                    // pass the grid binds two rows, BindEditedProperty refills row
                                    // 0 from dtEditMembers, and the code below fills row 1.
                                    ViewState["SelectedItems"] = dt;
                                    SPGridView1.DataSource = dt.DefaultView;
                                    SPGridView1.DataBind();
                                    BindEditedProperty();

                                    TextBox txtGroupName = (TextBox)SPGridView1.Rows[rowId].FindControl("txtGroupName");
                                    TextBox txtGroupDescription = (TextBox)SPGridView1.Rows[rowId].FindControl("txtGroupDescription");
                                    DropDownList ddlMMSList = (DropDownList)SPGridView1.Rows[rowId].FindControl("ddlMMSList");

                                    TextBox txtMembers = (TextBox)SPGridView1.Rows[rowId].FindControl("txtMembers");
                                    TextBox txtContributors = (TextBox)SPGridView1.Rows[rowId].FindControl("txtContributors");

                                    txtGroupName.Text = group.Name;
                                    txtGroupDescription.Text = group.Description;
                                    // The new row's drop-down receives the selected store as its
                                    // single item. The restored rows get theirs from
                                    // BindEditedProperty, so each row ends up with one item at
                                    // index 0.
                                    ListItem item = new ListItem();
                                    item.Text = termStore.Name;
                                    item.Value = termStore.Id.ToString();
                                    ddlMMSList.Items.Add(item);

                                    // EnsureUser can add a user to the web during this GET
                                    // request, which SharePoint allows only while unsafe updates
                                    // are enabled.
                                    web.AllowUnsafeUpdates = true;

                                    // Each group manager's display name has one fixed domain
                                    // prefix replaced by another and is resolved to a site user.
                                    // The login name is then appended to the Members box followed
                                    // by ';', the separator btnEdit_OnClick splits on. A name that
                                    // cannot be resolved is logged and skipped.
                                    foreach (SPAce<TaxonomyRights> group1 in group.GroupManagers)
                                    {
                                        try
                                        {
                                            string groupname = group1.DisplayName.Replace("ADFVYAPIN\\", "Vyapinlab\\");

                                            SPUser user = web.EnsureUser(groupname);

                                            txtMembers.Text += (user.LoginName + ";");
                                        }
                                        catch (Exception exception)
                                        {
                                            LoggingService.LogError("Edit MMS", exception.Message);
                                        }
                                    }
                                    // Contributors are resolved the same way and collected in the
                                    // Contributors box, again separated by ';'.
                                    foreach (SPAce<TaxonomyRights> group1 in group.Contributors)
                                    {
                                        try
                                        {
                                            string groupname1 =
                                                group1.DisplayName.Replace("ADFVYAPIN\\", "Vyapinlab\\");

                                            SPUser user = web.EnsureUser(groupname1);

                                            txtContributors.Text += (user.LoginName + ";");
                                        }
                                        catch (Exception exception)
                                        {
                                            LoggingService.LogError("Edit MMS", exception.Message);
                                        }
                                    }

                                    // Copies the values just written into the row's controls into
                                    // a dtEditMembers row. The stored selected index is 0, because
                                    // the new drop-down has one item. Contributors come from the
                                    // txtContributors variable found earlier rather than a fresh
                                    // lookup.
                                    try
                                    {
                                        DataRow dtEditMembersRow = dtEditMembers.NewRow();
                                        TextBox groupNameText =  (TextBox) SPGridView1.Rows[rowId].FindControl("txtGroupName");
                                        dtEditMembersRow["GroupName"] = groupNameText.Text;
                                        TextBox groupDescriptionText =  (TextBox) SPGridView1.Rows[rowId].FindControl("txtGroupDescription");
                                        dtEditMembersRow["GroupDescription"] = groupDescriptionText.Text;
                                        DropDownList termStoreList =  (DropDownList) SPGridView1.Rows[rowId].FindControl("ddlMMSList");
                                        dtEditMembersRow["TermStoreId"] = termStoreList.SelectedIndex;
                                        TextBox membersText = (TextBox)SPGridView1.Rows[rowId].FindControl("txtMembers");
                                        dtEditMembersRow["Members"] = membersText.Text;
                                        dtEditMembersRow["Contributors"] = txtContributors.Text;
                        
                                        dtEditMembers.Rows.Add(dtEditMembersRow);
                                        dtEditMembers.AcceptChanges();
                                    }
                                    catch (Exception exception)
    					            {
                                        LoggingService.LogError("Edit MMS", exception.Message);
    					            }

                                    // The table is saved after every group, so the next group's
                                    // BindEditedProperty call sees all rows filled so far. The
                                    // next group then uses the following grid row.
                                    ViewState["SelectedEditGroupItems"] = dtEditMembers;
                                    rowId++;
                                }
                            }
                            catch (Exception exception)
                            {
                                LoggingService.LogError("Edit MMS", exception.Message);
                            }

                            #region Added for Bug Fix ID 8974

                            // A site-collection group is listed only when the current site
                            // collection is among its access Ids, so such groups from other site
                            // collections are left out. The steps below repeat the first branch
                            // for this kind of group.
                            if (group.IsSiteCollectionGroup && group.SiteCollectionAccessIds.Contains(SPContext.Current.Site.ID))
                            {
                                try
                                {
                                    SPWeb web = SPContext.Current.Web;

                                    DataRow drEditCategories = dt.NewRow();

                                    drEditCategories["MMSGroupName"] = SPContext.Current.Web.Title;
                                    drEditCategories["MMSGroupId"] = group.Id.ToString();

                                    dt.Rows.Add(drEditCategories);
                                    dt.AcceptChanges();

                                    // As in the first branch, the rebind wipes all rows, and
                                    // BindEditedProperty restores the rows before rowId before
                                    // this group's row is filled.
                                    ViewState["SelectedItems"] = dt;
                                    SPGridView1.DataSource = dt.DefaultView;
                                    SPGridView1.DataBind();
                                    BindEditedProperty();

                                    TextBox txtGroupName = (TextBox)SPGridView1.Rows[rowId].FindControl("txtGroupName");
                                    TextBox txtGroupDescription = (TextBox)SPGridView1.Rows[rowId].FindControl("txtGroupDescription");
                                    DropDownList ddlMMSList = (DropDownList)SPGridView1.Rows[rowId].FindControl("ddlMMSList");

                                    TextBox txtMembers = (TextBox)SPGridView1.Rows[rowId].FindControl("txtMembers");
                                    TextBox txtContributors = (TextBox)SPGridView1.Rows[rowId].FindControl("txtContributors");

                                    txtGroupName.Text = group.Name;
                                    txtGroupDescription.Text = group.Description;
                                    ListItem item = new ListItem();
                                    item.Text = termStore.Name;
                                    item.Value = termStore.Id.ToString();
                                    ddlMMSList.Items.Add(item);

                                    web.AllowUnsafeUpdates = true;

                                    foreach (SPAce<TaxonomyRights> group1 in group.GroupManagers)
                                    {
                                        try
                                        {
                                            string groupname = group1.DisplayName.Replace("ADFVYAPIN\\", "Vyapinlab\\");

                                            SPUser user = web.EnsureUser(groupname);

                                            txtMembers.Text += (user.LoginName + ";");
                                        }
                                        catch (Exception exception)
                                        {
                                            LoggingService.LogError("Edit MMS", exception.Message);
                                        }
                                    }
                                    foreach (SPAce<TaxonomyRights> group1 in group.Contributors)
                                    {
                                        try
                                        {
                                            string groupname1 =
                                                group1.DisplayName.Replace("ADFVYAPIN\\", "Vyapinlab\\");

                                            SPUser user = web.EnsureUser(groupname1);

                                            txtContributors.Text += (user.LoginName + ";");
                                        }
                                        catch (Exception exception)
                                        {
                                            LoggingService.LogError("Edit MMS", exception.Message);
                                        }
                                    }

                                    try
                                    {
                                        DataRow dtEditMembersRow = dtEditMembers.NewRow();
                                        TextBox groupNameText = (TextBox)SPGridView1.Rows[rowId].FindControl("txtGroupName");
                                        dtEditMembersRow["GroupName"] = groupNameText.Text;
                                        TextBox groupDescriptionText = (TextBox)SPGridView1.Rows[rowId].FindControl("txtGroupDescription");
                                        dtEditMembersRow["GroupDescription"] = groupDescriptionText.Text;
                                        DropDownList termStoreList = (DropDownList)SPGridView1.Rows[rowId].FindControl("ddlMMSList");
                                        dtEditMembersRow["TermStoreId"] = termStoreList.SelectedIndex;
                                        TextBox membersText = (TextBox)SPGridView1.Rows[rowId].FindControl("txtMembers");
                                        dtEditMembersRow["Members"] = membersText.Text;
                                        dtEditMembersRow["Contributors"] = txtContributors.Text;

                                        dtEditMembers.Rows.Add(dtEditMembersRow);
                                        dtEditMembers.AcceptChanges();
                                    }
                                    catch (Exception exception)
                                    {
                                        LoggingService.LogError("Edit MMS", exception.Message);
                                    }

                                    ViewState["SelectedEditGroupItems"] = dtEditMembers;
                                    // Advancing here makes a following group, of either kind, fill
                                    // the next grid row.
                                    rowId++;
                                }
                                catch (Exception exception)
                                {
                                    LoggingService.LogError("Edit MMS", exception.Message);
                                }
                            }

                            #endregion Added for Bug Fix ID 8974
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError("Edit MMS", ex.Message);
            }

        }

        /// <summary>
        /// Restores every grid row recorded in ViewState's SelectedEditGroupItems after a rebind.
        /// It reads the store from the query string again so each restored row's drop-down gets its
        /// single item. The grid row Page_Load has just added has no table row yet, so this method
        /// leaves it alone.
        /// </summary>
        private void BindEditedProperty()
        {
            try
            {
                TaxonomySession session = new TaxonomySession(SPContext.Current.Site);

                string MMSGroupTypeFirstSelectedId = Page.Request.QueryString["MMSGroupTypeFirstSelected"];
                string[] MMSGroupTypeFirstSelectedIds = MMSGroupTypeFirstSelectedId.Split(new string[] { "," }, StringSplitOptions.RemoveEmptyEntries);
                TermStore termStore = null;


                foreach (TermStore store in session.TermStores)
                {
                    try
                    {
                        if (store.Id == new Guid(MMSGroupTypeFirstSelectedIds[0]))
                        {
                            termStore = store;
                        }
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError("Edit MMS", ex.Message);
                    }
                }

                int rowid = 0;

                // When the first group is processed, the table is not yet in ViewState, so nothing
                // is restored.
                if (ViewState["SelectedEditGroupItems"] != null)
                {
                    DataTable dtEditMembers = (DataTable)ViewState["SelectedEditGroupItems"];
                    if (dtEditMembers.Rows.Count > 0)
                    {
                        // i runs from 1 to Count and reads Rows[i - 1], while rowid tracks the
                        // grid row. A row whose restore throws is logged, and rowid does not
                        // advance for it.
                        for (int i = 1; i <= dtEditMembers.Rows.Count; i++)
                        {
                            try
                            {

                                TextBox txtGroupName = (TextBox)SPGridView1.Rows[rowid].FindControl("txtGroupName");

                                TextBox txtGroupDescription = (TextBox)SPGridView1.Rows[rowid].FindControl("txtGroupDescription");
                            
                                DropDownList ddlMMSList = (DropDownList)SPGridView1.Rows[rowid].FindControl("ddlMMSList");
                            
                                TextBox txtMembers = (TextBox)SPGridView1.Rows[rowid].FindControl("txtMembers");
                              
                                TextBox txtContributors = (TextBox)SPGridView1.Rows[rowid].FindControl("txtContributors");

                                ListItem item = new ListItem();
                                item.Text = termStore.Name;
                                item.Value = termStore.Id.ToString();
                                ddlMMSList.Items.Add(item);
                                txtGroupName.Text = dtEditMembers.Rows[i - 1]["GroupName"].ToString();
                                txtGroupDescription.Text = dtEditMembers.Rows[i - 1]["GroupDescription"].ToString();
                                // ClearSelection comes first so only one item ends up selected,
                                // because a DropDownList throws when several items are selected. A
                                // stored "0" selects the item added just above.
                                ddlMMSList.ClearSelection();
                                ddlMMSList.Items[int.Parse(dtEditMembers.Rows[i-1]["TermStoreId"].ToString())].Selected = true;
                                txtMembers.Text = dtEditMembers.Rows[i - 1]["Members"].ToString();
                                txtContributors.Text = dtEditMembers.Rows[i - 1]["Contributors"].ToString();
                               
                                rowid++;
                            }
                            catch (Exception exception)
                            {
                                LoggingService.LogError("Edit MMS", exception.Message);
                            }
                        }
                    }

                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError("Edit MMS", ex.Message);
            }
        }


        /// <summary>
        /// BugID 7888
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void btnEdit_OnClick(object sender, EventArgs e)
        {
            // SPLongOperation shows SharePoint's progress page while the delegate runs. End later
            // redirects the browser to the given URL.
            SPLongOperation.Begin(delegate(SPLongOperation longoperation)
            {
                TaxonomySession session = new TaxonomySession(SPContext.Current.Site);
                
                Group group = null;

                // Only checked rows are written back. Each row has its own try, so a failing row
                // is logged and the rest are still processed. A failure before CommitAll leaves
                // that row's changes uncommitted, with no success entries.
                foreach (SPGridViewRow row in SPGridView1.Rows)
                {
                    try
                    {
                        CheckBox cb = row.FindControl("cbSelectTermToEditGroups") as CheckBox;

                        if (cb.Checked)
                        {
                            TextBox txtGroupName = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl("txtGroupName");
                            TextBox txtGroupDescription = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl("txtGroupDescription");
                            DropDownList ddlMMSList = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl("ddlMMSList");
                            TextBox GrantUser = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl("txtMembers");
                            TextBox DenyUser = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl("txtContributors");

                            TermStore termstore = null;

                            // The drop-down's value is the store Id that Page_Load put there. If
                            // no store matches, termstore stays null, and GetGroup throws into the
                            // row's catch.
                            foreach (TermStore store in session.TermStores)
                            {
                                if (store.Id == new Guid(ddlMMSList.SelectedValue))
                                {
                                    termstore = store;
                                }
                            }

                            // The group Id comes from the grid's data keys, which survive the
                            // postback. The group is then looked up in the chosen store.
                            string groupId = SPGridView1.DataKeys[row.RowIndex].Values["MMSGroupId"].ToString();

                            group = termstore.GetGroup(new Guid(groupId));

                            // Name and description are set from the boxes whether or not the user
                            // changed them.
                            group.Name = txtGroupName.Text;
                            group.Description = txtGroupDescription.Text;

                            // Members text such as "a;b;" splits into two login names.
                            // GetCollection looks them up among the web's users, and each user
                            // returned becomes a group manager. This code only adds managers and
                            // never removes ones missing from the text.
                            if (GrantUser.Text.Trim() != "")
                            {
                                try
                                {
                                    string[] PermissionCollectionGrant = GrantUser.Text.Trim().Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries);

                                    SPUserCollection SPUserCollectionGrant = SPContext.Current.Web.AllUsers.GetCollection(PermissionCollectionGrant);

                                    foreach (SPUser users in SPUserCollectionGrant)
                                    {

                                        try
                                        {

                                            group.AddGroupManager(users.LoginName);
                                        }
                                        catch (Exception ex)
                                        {
                                            LoggingService.LogError("Edit MMS", ex.Message);
                                            // A failure on one user is logged and recorded as an
                                            // action entry under the current user. It also gets
                                            // audit object and detail entries naming the group and
                                            // its store. The loop then goes on with the next user.
                                            proxy.AddActionEntry("Edit MMS", "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, "Error occured while Editing", ex.Message);
                                            proxy.AddAuditObjectEntry(group.Name, group.TermStore.Name, "Edit MMS", SPContext.Current.Site.Url);
                                            proxy.AddAuditDetailsEntry("Edit MMS", "", group.Name, DateTime.UtcNow, "Error occured while Editing", ex.Message);

                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // This catch covers splitting the text and looking up the
                                    // users. The audit entries name the group by its new name,
                                    // which was assigned above.
                                    LoggingService.LogError("Edit MMS", ex.Message);
                                    proxy.AddActionEntry("Edit MMS", "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, "Error occured while Editing", ex.Message);
                                    proxy.AddAuditObjectEntry(group.Name, group.TermStore.Name, "Edit MMS", SPContext.Current.Site.Url);
                                    proxy.AddAuditDetailsEntry("Edit MMS", "", group.Name, DateTime.UtcNow, "Error occured while Editing", ex.Message);
                                }
                            }


                            // The Contributors box is handled the same way, except that each user
                            // is added through AddContributor.
                            if (DenyUser.Text.Trim() != "")
                            {
                                try
                                {
                                    string[] PermissionCollectionDeny = DenyUser.Text.Trim().Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries);

                                    SPUserCollection SPUserCollectionDeny = SPContext.Current.Web.AllUsers.GetCollection(PermissionCollectionDeny);

                                    foreach (SPUser users in SPUserCollectionDeny)
                                    {
                                        try
                                        {

                                            group.AddContributor(users.LoginName);
                                        }
                                        catch (Exception ex)
                                        {
                                            LoggingService.LogError("Edit MMS", ex.Message);
                                            proxy.AddActionEntry("Edit MMS", "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, "Error occured while Editing", ex.Message);
                                            proxy.AddAuditObjectEntry(group.Name, group.TermStore.Name, "Edit MMS", SPContext.Current.Site.Url);
                                            proxy.AddAuditDetailsEntry("Edit MMS", "", group.Name, DateTime.UtcNow, "Error occured while Editing", ex.Message);

                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    LoggingService.LogError("Edit MMS", ex.Message);
                                    proxy.AddActionEntry("Edit MMS", "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, "Error occured while Editing", ex.Message);
                                    proxy.AddAuditObjectEntry(group.Name, group.TermStore.Name, "Edit MMS", SPContext.Current.Site.Url);
                                    proxy.AddAuditDetailsEntry("Edit MMS", "", group.Name, DateTime.UtcNow, "Error occured while Editing", ex.Message);
                                }
                            }

                            // CommitAll saves this group's name, description and permission
                            // changes together. Only after it returns are the success entries
                            // written, naming the group by its new name.
                            termstore.CommitAll();
                            proxy.AddActionEntry("Edit MMS", "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, "Successfull operation.", "MMS has been edited.");
                            proxy.AddAuditObjectEntry(group.Name, group.TermStore.Name, "Edit MMS", SPContext.Current.Site.Url);
                            proxy.AddAuditDetailsEntry("Edit MMS", "", group.Name, DateTime.UtcNow, "Successfull operation.", "MMS has been edited.");

                        }
                    }
                    catch (Exception exception)
                    {
                        LoggingService.LogError("Edit MMS", exception.Message);
                    }
                }
                // Registers script that closes the hosting modal dialog with result 1. This runs
                // once, after all rows, whatever happened to individual rows.
                Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "refreshScript", "window.frameElement.commonModalDialogClose(1,1);", true);
                // Background mode ends by writing a fixed text as the response. Otherwise the long
                // operation redirects to the administration page under the current web's URL.
                if (IsBackGroundMode())
                {
                    EndBackGroundMode();
                }
                else
                {
                    string url = (SPContext.Current.Web.Url + AppFabricEvent.ADMINISTRATION_PAGE);
                    longoperation.End(url);
                }
            });
        }

        /// <summary>
        /// Writes the Layout.ADMINISTRATION_PAGE value as the whole response body, flushes it and
        /// ends the response. Response.End stops further processing of the request by throwing a
        /// ThreadAbortException.
        /// </summary>
        private void EndBackGroundMode()
        {
            string responseText = Layout.ADMINISTRATION_PAGE;

            Context.Response.Write(responseText);
            Context.Response.Flush();
            Context.Response.End();
        }

        #endregion
    }
}
