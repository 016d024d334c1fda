/*
 * Builds a SharePoint application page where a user fills a grid of rows, each describing a term
 * set to create in the managed metadata service, and then creates the checked rows as real term
 * sets. A one-column DataTable kept in ViewState sets how many grid rows exist. Adding a row
 * snapshots every row's entries into a second ViewState table, rebinds the grid one row longer,
 * and writes the snapshot back, because rebinding recreates the row controls empty. Each row's
 * term store list comes from a new TaxonomySession, and its group list holds ordinary groups plus
 * the site-collection groups this site collection may use. Creation runs inside an
 * SPLongOperation, commits each selected row on its own, writes success or error audit entries,
 * and ends by closing the dialog or redirecting.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Taxonomy;

using System.Data;
using System.Linq;
using Microsoft.Office.Server.Search.Administration;
using Pelvera.Common.Service;
using Microsoft.SharePoint.Administration;
using System.Security.Policy;
using System.Web.Security;
using System.Web.UI.WebControls.WebParts;
using System.Web;
using SPOrganizer.Common.Model;

namespace SPOrganizer.Layouts.sporganizer

{
    /// <summary>
    /// Represents the AddTaxonomyTermSets
    /// </summary>
    public partial class AddTaxonomyTermSets : SPOLayoutPageBase
    {
        #region Protected methods

        /// <summary>
        /// Hides the ribbon, if the form is opened in modal dialog window
        /// </summary>
        private void hideRibbon()
        {
            // Runs only when the request carries the dialog query-string parameter, so pages
            // opened normally keep their ribbon.
            if (isDialog())
            {
                var ribbon = SPRibbon.GetCurrent(this.Page);
                // GetCurrent returns null when the page has no ribbon, hence the check before
                // hiding it.
                if (ribbon != null)
                {
                    ribbon.CommandUIVisible = false;
                }
            }
        }

        /// <summary>
        /// Raises the <see cref="E:System.Web.UI.Control.PreRender"></see> event.
        /// </summary>
        /// <param name="e">The <see cref="T:System.EventArgs"></see> object that contains the event data.</param>
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            // The ribbon is hidden at pre-render, after load and postback handlers have run, so
            // the setting applies just before rendering whichever handler ran.
            hideRibbon();
        }

        #endregion

        #region Events

        /// <summary>
        /// Handles the Load event of the Page control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void Page_Load(Object sender, EventArgs e)
        {
            try
            {
                // Only the first request builds the grid; on postbacks the grid rows come back
                // from ViewState and the handlers below rebuild only what they change, so
                // rebinding here would discard the user's entries.
                if (!Page.IsPostBack)
                {
                    #region initializing
                    var web = SPContext.Current.Web;



                    //DataTable
                    DataTable relationDT = new DataTable();
                    // The table has a single column and only decides how many grid rows exist; the
                    // values users type live in the row controls, not in this table.
                    relationDT.Columns.Add(AppConstants.FIELD_TERM_STORE);
                    DataRow topRow = relationDT.NewRow();
                    // Every row holds the current web's title, so the value is the same for each
                    // row and only the row count matters.
                    topRow[AppConstants.FIELD_TERM_STORE] = SPContext.Current.Web.Title;
                    relationDT.Rows.Add(topRow);
                    relationDT.AcceptChanges();
                    // Kept in ViewState so btnAddNewRow_OnClick can grow the same table on later
                    // postbacks; a DataTable stored this way must stay serializable.
                    this.ViewState[IConstants.KEYRELATIONDT] = relationDT;
                    SPGridView1.DataSource = relationDT.DefaultView;
                    // Binding creates one grid row per table row, here exactly one.
                    SPGridView1.DataBind();

                    //Initializing dropdownlist
                    foreach (SPGridViewRow row in SPGridView1.Rows)
                    {
                        try
                        {

                            var sessionTmp = new TaxonomySession(SPContext.Current.Site);

                            // Projects each term store to its GUID string and name; the GUID
                            // string becomes the item value that later lookups compare against
                            // TermStore.Id.ToString().
                            var storesFromSession = from st in sessionTmp.TermStores.Cast<TermStore>() select new
                                {
                                   ID = st.Id.ToString(), Name = st.Name
                                };

                            var drpTermStoreName = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(AppConstants.CONTROL_DRPTERMSTORENAME);

                            var drpTermGroup = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(AppConstants.CONTROL_DRPGROUPNAME);

                            //Term store name dropdownlist
                            drpTermStoreName.DataSource = storesFromSession.ToList();
                            // DataMember only matters for sources holding several tables; with a
                            // plain list the value and text fields alone decide item values and
                            // captions.
                            drpTermStoreName.DataMember = "ID";
                            drpTermStoreName.DataValueField = "ID";
                            drpTermStoreName.DataTextField = "Name";
                            // DataBind replaces the items, and with no selection made the first
                            // item counts as selected, which is why the lookup below can use
                            // Items[0].
                            drpTermStoreName.DataBind();

                            
                            //Term store
                            TermStore store = null;
                            // Scans every store with no early exit, so store ends as the one whose
                            // GUID equals the first item's value. Example: with stores A and B,
                            // Items[0] holds A's GUID and store becomes A.
                            foreach (TermStore storeTmp in sessionTmp.TermStores)
                            {
                                try
                                {
                                    //taxstore function
                                    if (storeTmp.Id.ToString() == drpTermStoreName.Items[0].Value)
                                    {
                                        store = storeTmp;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
                                }
                            }
                            
                            //Term store groups
                            foreach (Group group in store.Groups)
                            {
                                try
                                {
                                    // Ordinary groups are those that are neither system groups nor
                                    // tied to a site collection; a system group is never listed by
                                    // this branch.
                                    if (!group.IsSystemGroup && !group.IsSiteCollectionGroup)
                                    {
                                        // Item text is the group name and the value is the group
                                        // GUID; btnCreateTermSet_OnClick turns that value back
                                        // into a Guid to fetch the group.
                                        ListItem groupItem = new ListItem(group.Name, group.Id.ToString());
                                        drpTermGroup.Items.Add(groupItem);
                                    }

                                    // Site-collection groups are listed only if this site
                                    // collection's ID is among their access IDs, so groups of
                                    // other site collections stay hidden. The two conditions
                                    // exclude each other, so no group is added twice.
                                    if (group.IsSiteCollectionGroup && group.SiteCollectionAccessIds.Contains(SPContext.Current.Site.ID))
                                    {
                                        ListItem groupItem = new ListItem(group.Name, group.Id.ToString());
                                        drpTermGroup.Items.Add(groupItem);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failure for one row is logged and the loop goes on; if no store
                            // matched, reading store.Groups throws and lands here, leaving that
                            // row's group list empty.
                            LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
                        }
                    }
                    #endregion
                }
            }
            catch (Exception ex)
            {
                // Errors outside the row loop are only logged, and the page still renders.
                LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
            }
        }

        /// <summary>
        /// Handles the OnSelectedIndexChanged event of the TermStoreName control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void drpTermStoreName_OnSelectedIndexChanged(Object sender, EventArgs e)
        {
            // Runs on the postback raised when one row's store selection changes; only that row's
            // group list is rebuilt.
            try
            {
                var session = new TaxonomySession(SPContext.Current.Site);
                var drpTermStoreName = (DropDownList)sender;
                // The dropdown sits in a table cell inside the grid row, so two Parent steps reach
                // the SPGridViewRow; moving the dropdown into another container would break this
                // cast.
                SPGridViewRow row = (SPGridViewRow)drpTermStoreName.Parent.Parent;
                var drpTermGroup = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(AppConstants.CONTROL_DRPGROUPNAME);

                // Clearing first is needed because groups are appended below; without it the
                // previous store's groups would stay in the list.
                drpTermGroup.Items.Clear();

                TermStore taxstore = null;

                foreach (TermStore storeTemp in session.TermStores)
                {
                    try
                    {
                        // Here the user's current choice, not the first item, decides the store.
                        if (storeTemp.Id.ToString() == drpTermStoreName.SelectedItem.Value)
                        {
                            taxstore = storeTemp;
                        }
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
                    }
                }

                // If the selected value matches no store, taxstore stays null and this throws to
                // the outer catch, leaving the group list empty after the clear above.
                foreach (Group group in taxstore.Groups)
                {
                    try
                    {
                        if (!group.IsSystemGroup && !group.IsSiteCollectionGroup)
                        {
                            ListItem groupItem = new ListItem(group.Name, group.Id.ToString());
                            drpTermGroup.Items.Add(groupItem);
                        }

                        if (group.IsSiteCollectionGroup && group.SiteCollectionAccessIds.Contains(SPContext.Current.Site.ID))
                        {
                            ListItem groupItem = new ListItem(group.Name, group.Id.ToString());
                            drpTermGroup.Items.Add(groupItem);
                        }

                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
                    }
                }

                
            }
            catch (Exception ex)
            {
                LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
            }
        }

        /// <summary>
        /// Handles the OnRowDataBound event of the SPGridView1 control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.Web.UI.WebControls.GridViewRowEventArgs"/> instance containing the event data.</param>
        protected void SPGridView1_OnRowDataBound(Object sender, GridViewRowEventArgs e)
        {
            try
            {
                var site = SPContext.Current.Site;
                var web = SPContext.Current.Web;

                // The session is created for every row event, including header and footer rows
                // that then do not use it.
                var session = new TaxonomySession(site);

                // Only data rows hold the store and group dropdowns, so header and footer rows are
                // skipped.
                if (e.Row.RowType == DataControlRowType.DataRow)
                {
                    //Term Store  namer dropdownlist
                    var drpTermStoreName = (DropDownList)e.Row.FindControl(AppConstants.CONTROL_DRPTERMSTORENAME);

                    var storesFromSession = from store in session.TermStores.Cast<TermStore>() select new
                        {
                          ID = store.Id.ToString(), Name = store.Name
                        };

                    drpTermStoreName.DataSource = storesFromSession.ToList();
                    drpTermStoreName.DataMember = "ID";
                    drpTermStoreName.DataValueField = "ID";
                    drpTermStoreName.DataTextField = "Name";
                    // After binding, the first store is the selected one, so the group list below
                    // starts with that store's groups.
                    drpTermStoreName.DataBind();


                    TermStore taxstore = null;

                    foreach (TermStore storeTemp in session.TermStores)
                    {
                        try
                        {
                            // Right after DataBind the selected item is the first item, so this
                            // matches the first store in the list.
                            if (storeTemp.Id.ToString() == drpTermStoreName.SelectedItem.Value)
                            {
                                taxstore = storeTemp;
                            }
                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
                        }
                    }

                    //Term store groups
                    var drpTermGroup = (DropDownList)e.Row.FindControl(AppConstants.CONTROL_DRPGROUPNAME);

                    foreach (Group group in taxstore.Groups)
                    {
                        try
                        {
                            // Same filter as on first load: ordinary groups, plus site-collection
                            // groups granted to the current site collection.
                            if (!group.IsSystemGroup && !group.IsSiteCollectionGroup)
                            {
                                ListItem groupItem = new ListItem(group.Name, group.Id.ToString());
                                drpTermGroup.Items.Add(groupItem);
                            }

                            if (group.IsSiteCollectionGroup && group.SiteCollectionAccessIds.Contains(SPContext.Current.Site.ID))
                            {
                                ListItem groupItem = new ListItem(group.Name, group.Id.ToString());
                                drpTermGroup.Items.Add(groupItem);
                            }

                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
                        }
                    }

                   
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
            }
        }

        /// <summary>
        /// Handles the OnClick event of the AddNewRow control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void btnAddNewRow_OnClick(Object sender, EventArgs e)
        {
            try
            {
                #region Update data in columns1

                // Snapshot of every row's entries, taken before the grid is rebound, because
                // DataBind recreates the row controls and would drop what the user typed. The
                // columns are untyped strings, so an index 2 is stored as "2" and true as "True";
                // bindUpdateData parses them back.
                DataTable updateDT = new DataTable();
                updateDT.Columns.Add(AppConstants.FIELD_TERMSETNAME);
                updateDT.Columns.Add(AppConstants.FIELD_TERMSTORENAME);
                updateDT.Columns.Add(AppConstants.FIELD_GROUPNAME);
                updateDT.Columns.Add(AppConstants.FIELD_DESCRIPTION);
                updateDT.Columns.Add(AppConstants.FIELD_OWNERS);
                updateDT.Columns.Add(AppConstants.FIELD_STAKEHOLDERS);
                updateDT.Columns.Add(AppConstants.FIELD_CREATETERMSANDLABELS);
                updateDT.Columns.Add(AppConstants.FIELD_AVAILABLEFORTAGGING);

                // Rows are read in grid order, so snapshot row k holds grid row k as long as every
                // row is read without error.
                foreach (SPGridViewRow row in SPGridView1.Rows)
                {
                    try
                    {
                        DataRow dtNewRow = updateDT.NewRow();

                        //Term Set Name
                        var txtTermSetName = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(AppConstants.CONTROL_TXTTERMSETNAME);
                        dtNewRow[AppConstants.FIELD_TERMSETNAME] = txtTermSetName.Text;

                        //Term Store Name
                        var drpTermStoreName = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(AppConstants.CONTROL_DRPTERMSTORENAME);
                        // The position in the store list is stored, not the store GUID;
                        // bindUpdateData selects by that position, which points at the same store
                        // only while the store list keeps its order between the click and the
                        // rebuild.
                        dtNewRow[AppConstants.FIELD_TERMSTORENAME] = drpTermStoreName.SelectedIndex;

                        //Group Name
                        var drpTermGroup = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(AppConstants.CONTROL_DRPGROUPNAME);
                        // A group position is stored the same way; it stays meaningful only if the
                        // selected store's groups are listed again in the same order and count.
                        dtNewRow[AppConstants.FIELD_GROUPNAME] = drpTermGroup.SelectedIndex;

                        //Description
                        var txtDescription = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(AppConstants.CONTROL_TXTDES);
                        dtNewRow[AppConstants.FIELD_DESCRIPTION] = txtDescription.Text;

                        //Owners
                        var txtOwners = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(AppConstants.CONTROL_TXTOWNERS);
                        dtNewRow[AppConstants.FIELD_OWNERS] = txtOwners.Text;

                        //Stakeholders
                        var txtStakeholders = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(AppConstants.CONTROL_TXTSTAKEHOLDERS);
                        dtNewRow[AppConstants.FIELD_STAKEHOLDERS] = txtStakeholders.Text;

                        //Create Terms And Labels
                        var rbTermsSet = (RadioButtonList)SPGridView1.Rows[row.RowIndex].FindControl(AppConstants.CONTROL_RBTERMSET);
                        // SelectedIndex is -1 when no option is chosen; bindUpdateData would then
                        // index Items[-1], which throws and is logged, so that row's later fields
                        // are not restored.
                        dtNewRow[AppConstants.FIELD_CREATETERMSANDLABELS] = rbTermsSet.SelectedIndex;

                        //Available For Tagging

                        var chkAvailableTag = (CheckBox)SPGridView1.Rows[row.RowIndex].FindControl(AppConstants.CONTROL_CHKTAKEAVILABEL);
                        // Stored as a bool and turned into the text True or False by the string
                        // column.
                        dtNewRow[AppConstants.FIELD_AVAILABLEFORTAGGING] = chkAvailableTag.Checked;

                        updateDT.Rows.Add(dtNewRow);
                        updateDT.AcceptChanges();
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
                    }
                }

                // Saved in ViewState so bindUpdateData, called at the end of this handler, reads
                // this same snapshot.
                this.ViewState[IConstants.KEYUPDATEDT] = updateDT;

                #endregion


                #region Add new rows to section 1

                // If the row-count table is absent from ViewState no row is added, but
                // bindUpdateData still runs against the unchanged grid.
                if (this.ViewState[IConstants.KEYRELATIONDT] != null)
                {
                    DataTable relationDT = (DataTable)this.ViewState[IConstants.KEYRELATIONDT];
                    DataRow topRow = null;

                    if (relationDT.Rows.Count > 0)
                    {
                        // The loop creates one new row per existing row but keeps only the last in
                        // topRow, so a single row is added per click. Example: with 2 rows the
                        // loop makes 2 rows, topRow ends as the second, and the table grows to 3.
                        for (int i = 1; i <= relationDT.Rows.Count; i++)
                        {
                            try
                            {
                                topRow = relationDT.NewRow();
                                topRow[AppConstants.FIELD_TERM_STORE] = SPContext.Current.Web.Title;

                            }
                            catch (Exception ex)
                            {
                                LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
                            }
                        }


                        // NewRow does not attach a row to the table; this single Add appends it,
                        // so the table grows by exactly one.
                        relationDT.Rows.Add(topRow);

                        // Stored back so the next click starts from the grown table.
                        this.ViewState[IConstants.KEYRELATIONDT] = relationDT;
                        SPGridView1.DataSource = relationDT;
                        // Rebinding recreates every row with empty inputs; the earlier rows get
                        // their values back from the snapshot in bindUpdateData.
                        SPGridView1.DataBind();

                        var sessionTmp = new TaxonomySession(SPContext.Current.Site);

                        var storesFromSession = from st in sessionTmp.TermStores.Cast<TermStore>()
                            select new
                              {
                                ID = st.Id.ToString(),
                                Name = st.Name
                              };

                        // Only the newly added last row is filled here; the earlier rows have
                        // their lists rebuilt by bindUpdateData.
                        var drpTermStoreName = (DropDownList)SPGridView1.Rows[SPGridView1.Rows.Count - 1].FindControl(AppConstants.CONTROL_DRPTERMSTORENAME);

                        //Term store name dropdownlist
                        drpTermStoreName.DataSource = storesFromSession.ToList();
                        drpTermStoreName.DataMember = "ID";
                        drpTermStoreName.DataValueField = "ID";
                        drpTermStoreName.DataTextField = "Name";
                        drpTermStoreName.DataBind();

                        //Term store
                        TermStore store = null;
                        // Matches the new row's default store, which is the first item after
                        // binding.
                        foreach (TermStore storeTmp in sessionTmp.TermStores)
                        {
                            try
                            {
                                //taxstore function
                                if (storeTmp.Id.ToString() == drpTermStoreName.SelectedItem.Value)
                                {
                                    store = storeTmp;
                                }
                            }
                            catch (Exception ex)
                            {
                                LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
                            }
                        }

                        //Term store groups
                        var drpTermGroup = (DropDownList)SPGridView1.Rows[SPGridView1.Rows.Count - 1].FindControl(AppConstants.CONTROL_DRPGROUPNAME);

                        // If no store matched, store is null and this throws to the outer catch,
                        // which skips bindUpdateData as well.
                        foreach (Group group in store.Groups)
                        {
                            try
                            {
                                if (!group.IsSystemGroup && !group.IsSiteCollectionGroup)
                                {
                                    ListItem groupItem = new ListItem(group.Name, group.Id.ToString());
                                    drpTermGroup.Items.Add(groupItem);
                                }

                                if (group.IsSiteCollectionGroup && group.SiteCollectionAccessIds.Contains(SPContext.Current.Site.ID))
                                {
                                    ListItem groupItem = new ListItem(group.Name, group.Id.ToString());
                                    drpTermGroup.Items.Add(groupItem);
                                }

                            }
                            catch (Exception ex)
                            {
                                LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
                            }
                        }
                    }
                }
                #endregion

                // Restores rows 0 to n-1 from the snapshot, where n is the row count before the
                // click; the new row at index n is not in the snapshot and keeps its defaults.
                // Example: 2 rows before the click give a 2-row snapshot, grid rows 0 and 1 are
                // refilled, and row 2 stays blank.
                bindUpdateData();
            }
            catch (Exception ex)
            {
                LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
            }
        }

        /// <summary>
        /// Binds the update data.
        /// </summary>
        private void bindUpdateData()
        {
            try
            {
                // One session serves every restored row.
                var session = new TaxonomySession(SPContext.Current.Site);

                var index = 0;

                var web = SPContext.Current.Web;

                //update
                if (this.ViewState[IConstants.KEYUPDATEDT] != null)
                {
                    DataTable updateDT = (DataTable)this.ViewState[IConstants.KEYUPDATEDT];
                    // An empty snapshot restores nothing.
                    if (updateDT.Rows.Count > 0)
                    {
                        // i is 1-based and indexes the snapshot as i - 1. index is 0-based and
                        // indexes the grid rows, and is set from i at the start of each pass.
                        for (int i = 1; i <= updateDT.Rows.Count; i++)
                        {
                            try
                            {
                                index = i - 1;
                                //Term set
                                var txtTermSetName = (TextBox)SPGridView1.Rows[index].FindControl(AppConstants.CONTROL_TXTTERMSETNAME);

                                //term store
                                var drpTermStoreName = (DropDownList)SPGridView1.Rows[index].FindControl(AppConstants.CONTROL_DRPTERMSTORENAME);
                                var drpGroupName = (DropDownList)SPGridView1.Rows[index].FindControl(AppConstants.CONTROL_DRPGROUPNAME);

                                //Description
                                var txtDescription = (TextBox)SPGridView1.Rows[index].FindControl(AppConstants.CONTROL_TXTDES);

                                //Owners
                                var txtOwners = (TextBox)SPGridView1.Rows[index].FindControl(AppConstants.CONTROL_TXTOWNERS);

                                //Stakeholders
                                var txtStakeholders = (TextBox)SPGridView1.Rows[index].FindControl(AppConstants.CONTROL_TXTSTAKEHOLDERS);

                                //Available
                                var rbTermSet = (RadioButtonList)SPGridView1.Rows[index].FindControl(AppConstants.CONTROL_RBTERMSET);

                                //Available for tag
                                var chkAvailableTag = (CheckBox)SPGridView1.Rows[index].FindControl(AppConstants.CONTROL_CHKTAKEAVILABEL);

                                //Term store


                                var stores = from st in session.TermStores.Cast<TermStore>()
                                  select new
                                    {
                                      ID = st.Id.ToString(),
                                      Name = st.Name
                                    };

                                //Term store names
                                drpTermStoreName.DataSource = stores.ToList();
                                drpTermStoreName.DataMember = "ID";
                                drpTermStoreName.DataValueField = "ID";
                                drpTermStoreName.DataTextField = "Name";
                                // The store list is rebound before selecting because the rows were
                                // recreated and their lists may not yet hold the items the stored
                                // position refers to.
                                drpTermStoreName.DataBind();
                                // ClearSelection comes first because a DropDownList allows only
                                // one selected item; marking a second one without clearing makes
                                // rendering fail.
                                drpTermStoreName.ClearSelection();
                                // The stored text, for example "1", is parsed back into the
                                // position saved by btnAddNewRow_OnClick; an out-of-range position
                                // throws and is logged, stopping this row's restore.
                                drpTermStoreName.Items[int.Parse(
                                    updateDT.Rows[i - 1][AppConstants.FIELD_TERMSTORENAME].ToString())].Selected = true;

                                //Store name
                                TermStore store = null;
                                // The store is taken from the restored selection so the group list
                                // is rebuilt for the store the user had chosen.
                                foreach (TermStore storeTemp in session.TermStores)
                                {
                                    try
                                    {
                                        if (storeTemp.Id.ToString() == drpTermStoreName.SelectedItem.Value)
                                        {
                                            store = storeTemp;
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
                                    }
                                }

                                //Groups
                                drpGroupName.Items.Clear();
                                // Groups are listed with the same filter and in the store's order,
                                // so the saved group position points at the same group when that
                                // order has not changed.
                                foreach (Group group in store.Groups)
                                {
                                    try
                                    {
                                        if (!group.IsSystemGroup && !group.IsSiteCollectionGroup)
                                        {
                                            ListItem groupItem = new ListItem(group.Name, group.Id.ToString());
                                            drpGroupName.Items.Add(groupItem);
                                        }

                                        if (group.IsSiteCollectionGroup && group.SiteCollectionAccessIds.Contains(SPContext.Current.Site.ID))
                                        {
                                            ListItem groupItem = new ListItem(group.Name, group.Id.ToString());
                                            drpGroupName.Items.Add(groupItem);
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
                                    }
                                }
                                // Cleared under the same single-selection rule before the saved
                                // group position is applied.
                                drpGroupName.ClearSelection();
                                drpGroupName.Items[int.Parse(updateDT.Rows[i - 1][AppConstants.FIELD_GROUPNAME].ToString())].
                                    Selected = true;

                                // Text fields are copied back as they were typed.
                                txtTermSetName.Text = updateDT.Rows[i - 1][AppConstants.FIELD_TERMSETNAME].ToString();
                                txtDescription.Text = updateDT.Rows[i - 1][AppConstants.FIELD_DESCRIPTION].ToString();
                                txtOwners.Text = updateDT.Rows[i - 1][AppConstants.FIELD_OWNERS].ToString();
                                txtStakeholders.Text =
                                    updateDT.Rows[i - 1][AppConstants.FIELD_STAKEHOLDERS].ToString();

                                // Cleared before the saved option index is applied, for the same
                                // single-selection reason.
                                rbTermSet.ClearSelection();

                                rbTermSet.Items[int.Parse(
                                    updateDT.Rows[i - 1][AppConstants.FIELD_CREATETERMSANDLABELS].ToString())].
                                    Selected = true;

                                var isAvailableForTagging =
                                    updateDT.Rows[i - 1][AppConstants.FIELD_AVAILABLEFORTAGGING].ToString();

                                // bool.Parse accepts the True or False text written by the string
                                // column; any other text throws and is logged.
                                chkAvailableTag.Checked = bool.Parse(isAvailableForTagging);

                                // index moves forward here and is set again from i on the next pass.
                                index = index + 1;
                            }
                            catch (Exception ex)
                            {
                                // A failure restoring one row is logged and the next row is still
                                // restored.
                                LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
            }
        }

        /// <summary>
        /// Handles the OnClick event of the CreateTermSet control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void btnCreateTermSet_OnClick(object sender, EventArgs e)
        {
            try
            {
                var session = new TaxonomySession(SPContext.Current.Site);

                TermStore taxstore = null;
                TermSet createdTermset = null;

                // The creation work is wrapped in a delegate for SPLongOperation, which shows a
                // wait page while the term sets are created.
                SPLongOperation.BeginOperation longoperation = null;

                // Declared outside the per-row try so the error audit in the catch can still name
                // the term set and group being processed.
                string termsetName = string.Empty;
                string grupName = string.Empty;

                // The delegate reads the grid controls posted with this request, so it must run
                // within the same request as the click.
                longoperation = delegate(SPLongOperation longoperation1)
                {
                    // Each grid row is handled on its own, and only rows whose selection box is
                    // checked create a term set.
                    foreach (SPGridViewRow row in SPGridView1.Rows)
                    {
                        try
                        {
                            // The as-cast yields null if the found control is not a CheckBox;
                            // reading Checked then throws and goes to the row's catch.
                            var chkSelection = (((Control)row).FindControl(
                                                                     AppConstants.CONTROL_CHKSELECTION)) as
                                                                     CheckBox;

                            if (chkSelection.Checked)
                            {
                                #region Create Taxonomy

                                var txtTermSetName = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(AppConstants.CONTROL_TXTTERMSETNAME);
                                var drpTermStoreName = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(AppConstants.CONTROL_DRPTERMSTORENAME);

                                var drpTermGroup = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(AppConstants.CONTROL_DRPGROUPNAME);

                                var txtDescription = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(AppConstants.CONTROL_TXTDES);

                                var txtOwners = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(AppConstants.CONTROL_TXTOWNERS);

                                var txtStakeholders = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(AppConstants.CONTROL_TXTSTAKEHOLDERS);

                                var rbTermSet = (RadioButtonList)SPGridView1.Rows[row.RowIndex].FindControl(AppConstants.CONTROL_RBTERMSET);

                                var chkAvailableTag = (CheckBox)SPGridView1.Rows[row.RowIndex].FindControl(AppConstants.CONTROL_CHKTAKEAVILABEL);

                                // Get appropriate Term Group
                                termsetName = txtTermSetName.Text.Trim();
                                // The group caption is kept for auditing; the group itself is
                                // fetched below by the GUID in the item value.
                                grupName = drpTermGroup.SelectedItem.Text;

                                foreach (TermStore storeTemp in session.TermStores)
                                {
                                    // No early exit: the store whose GUID equals the row's store
                                    // choice is the one kept.
                                    if (storeTemp.Id.ToString() == drpTermStoreName.SelectedItem.Value)
                                    {
                                        taxstore = storeTemp;
                                    }
                                }


                                // The item value is the group GUID stored when the group list was
                                // filled.
                                var group = taxstore.GetGroup(new Guid(drpTermGroup.SelectedItem.Value));
                                // The new term set gets a fresh random GUID; the untrimmed name
                                // text is passed here, while the trimmed copy is used for the
                                // error audit.
                                createdTermset = group.CreateTermSet(txtTermSetName.Text, Guid.NewGuid());

                                createdTermset.Description = txtDescription.Text.Trim();

                                // Option index 1 opens the term set for term creation; index 0 or
                                // no choice (-1) leaves it closed.
                                if (rbTermSet.SelectedIndex == 1)
                                {
                                    createdTermset.IsOpenForTermCreation = true;
                                }
                                else
                                {
                                    createdTermset.IsOpenForTermCreation = false;
                                }

                                if (chkAvailableTag.Checked)
                                {
                                    createdTermset.IsAvailableForTagging = true;
                                }
                                else
                                {
                                    createdTermset.IsAvailableForTagging = false;
                                }

                                if (txtOwners.Text.Trim() != string.Empty)
                                {
                                    // Owners are separated by semicolons, and each piece is passed
                                    // as written, without trimming.
                                    string[] ownerNames = txtOwners.Text.Trim().Split(';');

                                    // GetCollection returns the web's users for the given login
                                    // names. Owner holds one login, so each pass replaces it and
                                    // the last user returned remains the owner.
                                    foreach (SPUser ownerUser in SPContext.Current.Web.AllUsers.GetCollection(ownerNames))
                                    {
                                        createdTermset.Owner = ownerUser.LoginName;
                                    }
                                }

                                if (txtStakeholders.Text.Trim() != string.Empty)
                                {
                                    string[] stakeHolders = txtStakeholders.Text.Trim().Split(';');

                                    foreach (SPUser stakeHolderUser in
                                        SPContext.Current.Web.AllUsers.GetCollection(stakeHolders))
                                    {
                                        // Every resolved stakeholder is added, unlike the single
                                        // owner.
                                        createdTermset.AddStakeholder(stakeHolderUser.LoginName);
                                    }
                                }

                                // Commits each selected row before moving to the next, so a later
                                // failing row can only roll back its own uncommitted changes, not
                                // term sets already committed.
                                taxstore.CommitAll();

                                //Audit details
                                DORNEMEXServiceClient.AddActionEntry(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, string.Empty,
                                                            SPContext.Current.Web.CurrentUser.LoginName,
                                                            DateTime.UtcNow,
                                                            AppConstants.REPORT_ACTION_TYPE_SUCCESS, AppConstants.STRING_EMPTY_SPACE);

                                //Audit details data
                                DORNEMEXServiceClient.AddAuditObjectEntry(txtTermSetName.Text, drpTermGroup.SelectedItem.Text,
                                                                 AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, SPContext.Current.Site.Url);

                                 // The detail entry records the term set name and the success type
                                 // with a UTC timestamp, next to the action entry for the current
                                 // user and the object entry with group and site URL.
                                 DORNEMEXServiceClient.AddAuditDetailsEntry(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS,
                                                                        string.Empty, txtTermSetName.Text,
                                                                        DateTime.UtcNow, AppConstants.REPORT_ACTION_TYPE_SUCCESS,
                                                                        AppConstants.STRING_EMPTY_SPACE);
                                #endregion
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failure in one row is logged, its uncommitted store changes are
                            // rolled back, and an error audit is written; the loop then continues
                            // with the next row.
                            LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
                            if (taxstore != null)
                            {
                                try
                                {
                                    // RollbackAll discards changes not yet committed in the store;
                                    // a failure while rolling back is only logged so the error
                                    // audit below still runs.
                                    taxstore.RollbackAll();
                                }
                                catch (Exception rollbackEx)
                                {
                                    LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, rollbackEx.Message);
                                }
                            }
                            //Audit details
                            DORNEMEXServiceClient.AddActionEntry(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, string.Empty,
                                                        SPContext.Current.Web.CurrentUser.LoginName,
                                                        DateTime.UtcNow,
                                                        AppConstants.REPORT_ACTION_TYPE_ERROR, ex.Message);

                            //Audit details data
                            DORNEMEXServiceClient.AddAuditObjectEntry(termsetName, grupName,
                                                             AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, SPContext.Current.Site.Url);

                            // The error audit carries the exception message where success entries
                            // carry the empty-space constant.
                            DORNEMEXServiceClient.AddAuditDetailsEntry(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS,
                                                                string.Empty, termsetName,
                                                                DateTime.UtcNow, AppConstants.REPORT_ACTION_TYPE_ERROR,
                                                                ex.Message);
                        }
                    }

                    // The client script is registered once, after all rows are processed and
                    // before the page either closes the dialog or ends the long operation.
                    Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), AppConstants.CONTROL_REMOVEMODAL, AppConstants.STATEMENT_REMOVEMODAL, true);

                    if (isDialog())
                    {
                        // In a dialog the close script is written straight to the response, which
                        // is then ended.
                        closeModealWindows();
                    }
                    else
                    {
                        var redirectURL = SPContext.Current.Web.Url + AppConstants.CURSOR_PAGE;
                        // Outside a dialog, ending the long operation sends the browser to the web
                        // URL joined with the cursor page constant.
                        longoperation1.End(redirectURL);
                    }
                };

                // Begin runs the delegate while the wait page is shown; exceptions escaping the
                // delegate reach the catch below.
                SPLongOperation.Begin(longoperation);
            }
            catch (Exception ex)
            {
                LoggingService.LogError(AppConstants.LOGGING_AREA_ADDTAXONOMYTERMSETS, ex.Message);
            }
        }

        /// <summary>
        /// Determines whether [is dialog].
        /// </summary>
        /// <returns>
        /// 	<c>true</c> if [is dialog]; otherwise, <c>false</c>.
        /// </returns>
        private bool isDialog()
        {
            // Any non-empty value of the dialog parameter counts, so even a value of 0 returns
            // true; a missing or empty parameter returns false.
            var dialog = Request.QueryString[AppConstants.REQUESTPARAM_ISDLG];

            if (string.IsNullOrEmpty(dialog))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Closes the Modal Window.
        /// </summary>
        private void closeModealWindows()
        {
            var strScriptBlock = AppConstants.STATEMENT_CLOSEMODAL;

            // The script is written and flushed before End, because End stops the request and
            // anything after it would not reach the browser.
            Context.Response.Write(strScriptBlock);
            Context.Response.Flush();
            Context.Response.End();
        }

        #endregion

        /// <summary>
        /// Proxy for the audit service, obtained once when the page object is created; the term set
        /// creation handler uses it to write action, object and detail entries.
        /// </summary>
        private DORNEMEX.Service.DORNEMEXServiceApplicationProxy DORNEMEXServiceClient = DORNEMEX.Service.DORNEMEXServiceClient.GetProxy();
    }
}
