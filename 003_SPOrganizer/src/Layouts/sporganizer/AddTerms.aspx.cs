/*
 * Provides an application page for creating managed metadata terms from a grid in which each row
 * is one term to create. Each row holds a label, cascading term store, group, term set and term
 * dropdowns, a root-or-child choice, a description box and a tagging flag. Selection handlers
 * refill the lists below the one that changed, but only within the row that raised the event.
 * Adding a row rebinds the grid from a ViewState row table, so every row's inputs are first copied
 * into a ViewState snapshot by position and then restored by ReloadData. The create button runs an
 * SPLongOperation that creates and commits a term for each ticked row and writes audit entries
 * through the service proxy. Afterwards it either closes the hosting dialog or redirects the
 * browser.
 */
using System;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.Navigation;
using Microsoft.SharePoint.Taxonomy;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.WebPartPages;
using Microsoft.SharePoint.Taxonomy.Generic;

using SPOrganizer.Common;
using SPOrganizer.Common.Model;
using DORNEMEX.Service;

namespace SPOrganizer.Layouts.sporganizer
{
    /// <summary>
    /// Page state lives in two ViewState entries. GridRowState is the one-column table that decides
    /// how many grid rows exist. GridContentState is the per-row snapshot written by
    /// btnAddNewRow_OnClick and read by ReloadData. Every method that touches the taxonomy opens
    /// its own TaxonomySession for the current site collection, so no taxonomy object is kept
    /// between requests.
    /// </summary>
    public class AddTerms : SPOLayoutPageBase
    {
        /// <summary>
        /// Fields bound to server controls declared in the page markup; SPGridView1 holds one
        /// editable row per term to be created and is the control the handlers below work through.
        /// </summary>
        protected global::Microsoft.SharePoint.WebControls.SPGridView SPGridView1;
        protected global::System.Web.UI.UserControl btnUpdateSection;
        protected global::System.Web.UI.WebControls.Button btnAddNewRow;
        protected global::System.Web.UI.WebControls.Button btnCreateTermSet;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral1;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral pEncodedLiteral1;
        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow1;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral pEncodedLiteral2;
        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow2;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral2;

        /// <summary>
        /// Proxy obtained when the page object is constructed, which happens once per request;
        /// btnCreateTerm_OnClick fetches it again before writing any audit entries.
        /// </summary>
        private DORNEMEX.Service.DORNEMEXServiceApplicationProxy _proxy = DORNEMEXServiceClient.GetProxy();
        #region Hide Ribbon

        /// <summary>
        /// Determines whether the Ribbon is disabled or not.
        /// If query string has a parameter then it is disabled or else enabled.
        /// </summary>
        private void HideRibbonOrNot()
        {
            // Acts only when the request carries the query parameter named by Constants.dialog;
            // GetCurrent can return null when the page has no ribbon, and the null check keeps the
            // method from throwing then.
            if (isRibbonDisabled())
            {
                SPRibbon ribbon = SPRibbon.GetCurrent(this.Page);
                if (ribbon != null)
                {
                    ribbon.CommandUIVisible = false;
                }
            }
        }

        /// <summary>
        /// The method which will be hitted when PreRender of the page.
        /// </summary>
        /// <param name="e"></param>
        protected override void OnPreRender(EventArgs e)
        {
            // Runs after all postback events have been handled, so the ribbon is hidden on every
            // response, including those produced by the grid handlers.
            base.OnPreRender(e);
            HideRibbonOrNot();
        }
        #endregion
        /// <summary>
        /// To load all models during page load
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
                // The grid is built only on the first request; on postbacks the rows and their
                // list contents come back from view state, and rebuilding here would overwrite
                // what the user selected.
                if (!Page.IsPostBack)
                {
                    SPWeb currentsubsite = SPContext.Current.Web;
                    
                    // The data source carries only a Title column filled with the web's title; it
                    // decides how many rows the grid renders, while the inputs in each row are
                    // filled by the code below. Starting with one row shows a single term form.
                    DataTable tblContent = new DataTable();
                    tblContent.Columns.Add(Constants.ColTitle);
                    DataRow contentRow = tblContent.NewRow();
                    contentRow[Constants.ColTitle] = global::Microsoft.SharePoint.SPContext.Current.Web.Title;
                    tblContent.Rows.Add(contentRow);
                    tblContent.AcceptChanges();
                    
                    // Saved so btnAddNewRow_OnClick can append a row to the same table and rebind;
                    // without this entry that handler adds no row and only runs ReloadData.
                    ViewState[Constants.GridRowState] = tblContent;
                    SPGridView1.DataSource = tblContent.DefaultView;
                    // DataBind raises SPGridView1_OnRowDataBound for each data row, which also
                    // tries to fill the lists; the loop after it then fills each row's cascade
                    // starting from the first item of every list.
                    SPGridView1.DataBind();
                    foreach (SPGridViewRow row in SPGridView1.Rows)
                    {
                        try
                        {
                            // A fresh session per row; its TermStores collection supplies both the
                            // store dropdown items and the lookup that maps the chosen item back
                            // to a TermStore object.
                            TaxonomySession session = new TaxonomySession(global::Microsoft.SharePoint.SPContext.Current.Site);

                            //Get the list of all termstores
                            var items =
                                from TermStore store in session.TermStores
                                select new { TermStoreID = store.Id.ToString(), TermStoreName = store.Name };

                            //Bind the termstore name as Dropdown
                            DropDownList drpTermStoreName = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.drpTermStoreID);
                            DropDownList drpGroupName = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.drpGroupID);
                            DropDownList drpTermSetName = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.drpTermSetID);
                            DropDownList drpTermName = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.drpTermID);

                            // DataValueField and DataTextField must name properties of the
                            // anonymous type (TermStoreID, TermStoreName) or DataBind throws; the
                            // per-row catch then logs it and that row's lists stay empty.
                            drpTermStoreName.DataSource = items.ToList();
                            drpTermStoreName.DataMember = Constants.colTermId;
                            drpTermStoreName.DataValueField = Constants.colTermId;
                            drpTermStoreName.DataTextField = Constants.colTermStoretName;
                            drpTermStoreName.DataBind();


                            //get the currently selected termstore
                            TermStore taxstore = null;

                            // Matches the store whose Id string equals the first list item's
                            // value, which is the item a freshly bound list shows. If no store
                            // matches, or there are no stores and the loop does not run, taxstore
                            // stays null and the Groups access below throws, so the per-row catch
                            // logs it and the remaining lists of that row stay empty.
                            foreach (TermStore store in session.TermStores)
                            {
                                try
                                {
                                    if (store.Id.ToString() == drpTermStoreName.Items[0].Value)
                                    {
                                        taxstore = store;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                                }
                            }

                            //get the list of groups of the selected termstore
                            foreach (Group prjGroup in taxstore.Groups)
                            {
                                try
                                {
                                    //System site collection groups as well as Global groups are not to be selected
                                    if (!prjGroup.IsSystemGroup && (!prjGroup.IsSiteCollectionGroup))
                                    {
                                        ListItem item = new ListItem(prjGroup.Name, prjGroup.Id.ToString());
                                        drpGroupName.Items.Add(item);
                                    }
                                    // A site-collection group is listed only when the current site
                                    // collection's ID is in its access list. Example: a non-system
                                    // global group passes the first test; a site-collection group
                                    // granted to this site collection passes the second; a system
                                    // group that is not site-collection scoped passes neither and
                                    // is left out.
                                    if (prjGroup.IsSiteCollectionGroup)
                                    {
                                        if(prjGroup.SiteCollectionAccessIds.Contains(global::Microsoft.SharePoint.SPContext.Current.Site.ID))
                                        {
                                            ListItem item = new ListItem(prjGroup.Name, prjGroup.Id.ToString());
                                            drpGroupName.Items.Add(item);
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                                }
                            }
                            //bind the termset names of the first group
                            Group group = taxstore.GetGroup(new Guid(drpGroupName.Items[0].Value));


                            //get the list of termsets for the selected group
                            foreach (var termset in group.TermSets)
                            {
                                // Term sets are listed in the order the group returns them;
                                // btnAddNewRow_OnClick saves selections as positions, so
                                // ReloadData depends on the same order coming back on the next
                                // request.
                                ListItem item = new ListItem(termset.Name, termset.Id.ToString());
                                drpTermSetName.Items.Add(item);                                    
                            }
                            // The first group and first term set are used because a new row shows
                            // the first item of each list. An empty group or term set list makes
                            // Items[0] throw, and new Guid throws on a value that is not a GUID
                            // string; either way the per-row catch logs it and the later lists of
                            // that row stay empty.
                            TermSet termset1 = taxstore.GetTermSet(new Guid(drpTermSetName.Items[0].Value));


                            //get the list of Allterms for the selected termset
                            foreach (var term in termset1.GetAllTerms())
                            {
                                // GetAllTerms returns the terms of every level of the set, not
                                // only the top level, so a nested term can be picked as the parent
                                // of a new child term.
                                ListItem item = new ListItem(term.Name, term.Id.ToString());
                                drpTermName.Items.Add(item);
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failure in one row is logged and the loop continues, so the other
                            // rows still receive their lists.
                            LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are only logged; the page still renders with whatever the grid holds at
                // that point.
                LoggingService.LogError(ErrorLevel.Critical, ex.Message);
            }
        }



/// <summary>
/// Event trigger for Rowdatabound of GridView1
/// </summary>
/// <param name="sender"></param>
/// <param name="e"></param>
        protected void SPGridView1_OnRowDataBound(object sender, GridViewRowEventArgs e)
        {
            // Runs for header, footer and data rows during each DataBind, but only data rows are
            // filled. The store list is bound through e.Row, while the group, term set and term
            // lists are looked up through SPGridView1.Rows at its last index instead of through
            // e.Row. Any failure is caught by the outer handler, which logs it and skips the rest
            // of the method for that row.
            try
            {

                SPSite currentsite = SPContext.Current.Site;
                SPWeb currentsubsite = SPContext.Current.Web;
                
                TaxonomySession session = new TaxonomySession(global::Microsoft.SharePoint.SPContext.Current.Site);
                if (e.Row.RowType == DataControlRowType.DataRow)
                {
                    DropDownList drpTermStoreName = (DropDownList)e.Row.FindControl(Constants.drpTermStoreID);
                    //Get the list of TermStores
                    var items =
                        from TermStore store in session.TermStores
                        select new { TermStoreID = store.Id.ToString(), TermStoreName = store.Name };
                    drpTermStoreName.DataSource = items.ToList();
                    drpTermStoreName.DataMember = Constants.colTermId;
                    drpTermStoreName.DataValueField = Constants.colTermId;
                    drpTermStoreName.DataTextField = Constants.colTermStoretName;
                    drpTermStoreName.DataBind();

                    TermStore taxstore = null;
                    //get the selected termstore
                    foreach (TermStore store in session.TermStores)
                    {
                        try
                        {
                            // Right after DataBind no item is marked selected, and a DropDownList
                            // then reports index 0, so SelectedItem here is the first store in the
                            // list.
                            if (store.Id.ToString() == drpTermStoreName.SelectedItem.Value)
                            {
                                taxstore = store;
                            }
                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                        }
                    }

                    // When SPGridView1.Rows is empty the index is -1 and the lookup throws, which
                    // the outer catch logs. The same last-row lookup is used for the term set and
                    // term lists below.
                    DropDownList drpGroupName = (DropDownList)SPGridView1.Rows[SPGridView1.Rows.Count - 1].FindControl(Constants.drpGroupID);
                    //get all the grouops of the selected termstore
                    foreach (var prjGroup in taxstore.Groups)
                    {
                        try
                        {
                            if (!prjGroup.IsSystemGroup && (!prjGroup.IsSiteCollectionGroup))
                            {
                                ListItem item = new ListItem(prjGroup.Name, prjGroup.Id.ToString());
                                drpGroupName.Items.Add(item);
                            }
                            if (prjGroup.IsSiteCollectionGroup)
                            {
                                if(prjGroup.SiteCollectionAccessIds.Contains(global::Microsoft.SharePoint.SPContext.Current.Site.ID))
                                {
                                    ListItem item = new ListItem(prjGroup.Name, prjGroup.Id.ToString());
                                    drpGroupName.Items.Add(item);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                        }
                    }
                    //bind the termset name of  the selected group
                    Group group = taxstore.GetGroup(new Guid(drpGroupName.SelectedItem.Value));
                    DropDownList drpTermSetName = (DropDownList)SPGridView1.Rows[SPGridView1.Rows.Count - 1].FindControl(Constants.drpTermSetID);
                    // Only the term set list is cleared here; items are appended to the group and
                    // term lists, so any items they already held stay in front of the new ones.
                    drpTermSetName.Items.Clear();

                    foreach (var termset in group.TermSets)
                    {
                        try
                        {
                            ListItem item = new ListItem(termset.Name, termset.Id.ToString());
                            drpTermSetName.Items.Add(item);
                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                        }
                    }
                    //bind the term name to the selected termset
                    var termset1 = taxstore.GetTermSet(new Guid(drpTermSetName.SelectedValue));
                    // If the term set list is empty, SelectedValue holds no GUID, the Guid
                    // constructor throws, and the term list is left unfilled.
                    DropDownList drpTermName = (DropDownList)SPGridView1.Rows[SPGridView1.Rows.Count - 1].FindControl(Constants.drpTermID);

                    foreach (var term in termset1.GetAllTerms())
                    {
                        try
                        {
                            ListItem item = new ListItem(term.Name, term.Id.ToString());
                            drpTermName.Items.Add(item);
                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Logged only; the row keeps whatever lists were filled before the failure.
                LoggingService.LogError(ErrorLevel.Critical, ex.Message);
            }
        }
        
        /// <summary>
        /// When the termstore name dropdown is changed, binds the groups to the group dropdown.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void drpTermStoreName_OnSelectedIndexChanged(object sender, EventArgs e)
        {
            // After a store change the handler resets the rest of the row in order. It clears and
            // refills the group list, then the term set list from the first group, then the term
            // list from the first term set, all within the row that raised the event.
            try
            {
                TaxonomySession session = new TaxonomySession(global::Microsoft.SharePoint.SPContext.Current.Site);
                DropDownList drptermstoreName = (DropDownList)sender;
                // The dropdown sits in a table cell whose parent is the grid row, so two Parent
                // steps reach the SPGridViewRow; if the template nests the control differently
                // this cast throws and the outer catch logs it.
                SPGridViewRow gvr = (SPGridViewRow)(drptermstoreName.Parent.Parent);
                // Sibling lists are found by ID in the sender's row, so an event in one row never
                // changes another row.
                DropDownList drpGroupName = (DropDownList)SPGridView1.Rows[gvr.RowIndex].FindControl(Constants.drpGroupID);
                drpGroupName.Items.Clear();
                TermStore taxstore = null;

                //get the selected termstore
                foreach (TermStore store in session.TermStores)
                {
                    try
                    {
                        if (store.Id.ToString() == drptermstoreName.SelectedItem.Value)
                        {
                            taxstore = store;
                        }
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                    }
                }

                //get all the groups of the selected termstore
                foreach (Group prjGroup in taxstore.Groups)
                {
                    try
                    {
                        if (!prjGroup.IsSystemGroup && (!prjGroup.IsSiteCollectionGroup))
                        {
                            ListItem item = new ListItem(prjGroup.Name, prjGroup.Id.ToString());
                            drpGroupName.Items.Add(item);
                        }
                        if (prjGroup.IsSiteCollectionGroup)
                        {
                            if(prjGroup.SiteCollectionAccessIds.Contains(global::Microsoft.SharePoint.SPContext.Current.Site.ID))
                            {
                                ListItem item = new ListItem(prjGroup.Name, prjGroup.Id.ToString());
                                drpGroupName.Items.Add(item);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                    }
                }
                //bind the termset name to its selected group
                Group group = taxstore.GetGroup(new Guid(drpGroupName.SelectedItem.Value));
                // After the refill no group is marked selected, so SelectedItem above is the first
                // group. With no visible groups SelectedItem is null, the outer catch logs the
                // failure, and the term set and term lists keep their old items.
                DropDownList drpTermSetName = (DropDownList)SPGridView1.Rows[gvr.RowIndex].FindControl(Constants.drpTermSetID);
                drpTermSetName.Items.Clear();
                foreach (var termset in group.TermSets)
                {
                    try
                    {
                        ListItem item = new ListItem(termset.Name, termset.Id.ToString());
                        drpTermSetName.Items.Add(item);
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                    }
                }

                //bind the term to its selected termset
                var termset1 = taxstore.GetTermSet(new Guid(drpTermSetName.SelectedValue));
                DropDownList drpTermName = (DropDownList)SPGridView1.Rows[gvr.RowIndex].FindControl(Constants.drpTermID);
                // The term list is cleared here, so the parent-term choices are rebuilt for the
                // first term set of the newly chosen group.
                drpTermName.Items.Clear();
                foreach (var term in termset1.GetAllTerms())
                {
                    try
                    {
                        ListItem item = new ListItem(term.Name, term.Id.ToString());
                        drpTermName.Items.Add(item);
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(ErrorLevel.Critical, ex.Message);
            }
        }

        /// <summary>
        /// on group name change, binds its termsets and terms
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void drpGroupName_OnSelectedIndexChanged(object sender, EventArgs e)
        {
            // Rebuilds the term set list for the new group and the term list for that group's
            // first term set. The store is looked up again from the row's store dropdown because
            // no taxonomy objects survive between requests.
            try
            {
                TaxonomySession session = new TaxonomySession(global::Microsoft.SharePoint.SPContext.Current.Site);
                TermStore taxstore = null;

                DropDownList drpGroupName = (DropDownList)sender;
                SPGridViewRow gvr = (SPGridViewRow)(drpGroupName.Parent.Parent);
                DropDownList drpTermStoreName = (DropDownList)SPGridView1.Rows[gvr.RowIndex].FindControl(Constants.drpTermStoreID);
                DropDownList drpTermSetName = (DropDownList)SPGridView1.Rows[gvr.RowIndex].FindControl(Constants.drpTermSetID);

                // Cleared before the store lookup, so if the lookup or the group fetch fails the
                // row is left with an empty term set list and its previous term list.
                drpTermSetName.Items.Clear();
                //get the selected termstore
                foreach (TermStore store in session.TermStores)
                {
                    try
                    {
                        if (store.Id.ToString() == drpTermStoreName.SelectedItem.Value)
                        {
                            taxstore = store;
                        }
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                    }
                }

                //get the selected groupnames
                Group group = taxstore.GetGroup(new Guid(drpGroupName.SelectedItem.Value));

                //get the termsets of the selected group
                foreach (var termset in group.TermSets)
                {
                    try
                    {
                        ListItem item = new ListItem(termset.Name, termset.Id.ToString());
                        drpTermSetName.Items.Add(item);
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                    }
                }
                //bind the terms name to the selected termset
                var termset1 = taxstore.GetTermSet(new Guid(drpTermSetName.SelectedValue));
                // SelectedValue above is the first of the freshly added term sets, because the
                // list was cleared and refilled without marking any item.
                DropDownList drpTermName = (DropDownList)SPGridView1.Rows[gvr.RowIndex].FindControl(Constants.drpTermID);
                drpTermName.Items.Clear();
                foreach (var term in termset1.GetAllTerms())
                {
                    try
                    {
                        ListItem item = new ListItem(term.Name, term.Id.ToString());
                        drpTermName.Items.Add(item);
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(ErrorLevel.Critical, ex.Message);
            }
        }

        /// <summary>
        /// on termset name change, binds its corresponding terms to term dropdown
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void drpTermSetName_OnSelectedIndexChanged(object sender, EventArgs e)
        {
            // Only the term list depends on the term set, so this handler clears and refills just
            // that list and leaves the store and group lists untouched.
            try
            {
                TaxonomySession session = new TaxonomySession(global::Microsoft.SharePoint.SPContext.Current.Site);
                DropDownList drpTermSetName = (DropDownList)sender;
                SPGridViewRow gvr = (SPGridViewRow)(drpTermSetName.Parent.Parent);
                DropDownList drpTermStoreName = (DropDownList)SPGridView1.Rows[gvr.RowIndex].FindControl(Constants.drpTermStoreID);
                // drpRowTermSetName is the sender itself, found again by ID in its own row.
                DropDownList drpRowTermSetName = (DropDownList)SPGridView1.Rows[gvr.RowIndex].FindControl(Constants.drpTermSetID);
                DropDownList drpTermName = (DropDownList)SPGridView1.Rows[gvr.RowIndex].FindControl(Constants.drpTermID);

                drpTermName.Items.Clear();
                TermStore taxstore = null;
                foreach (TermStore store in session.TermStores)
                {
                    try
                    {
                        if (store.Id.ToString() == drpTermStoreName.SelectedItem.Value)
                        {
                            taxstore = store;
                        }
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                    }
                }

                // If no store matched, taxstore is null and this call throws; the outer catch logs
                // it, and the term list has already been cleared.
                var termset1 = taxstore.GetTermSet(new Guid(drpRowTermSetName.SelectedValue));
                foreach (var term in termset1.GetAllTerms())
                {
                    try
                    {
                        ListItem item = new ListItem(term.Name, term.Id.ToString());
                        drpTermName.Items.Add(item);
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(ErrorLevel.Critical, ex.Message);
            }
        }


        /// <summary>
        /// provided for child root term radiobutton event for make enable/disable terms
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void rdbRootTerm_OnSelectedIndexChanged(object sender, EventArgs e)
        {
            // btnCreateTerm_OnClick treats radio index 0 as a root term created directly in the
            // term set, so the parent-term list is disabled for that choice. Any other index
            // enables the list, because the new term will be created under the term selected
            // there.
            try
            {
                RadioButtonList rdbRootTerm = (RadioButtonList)sender;
                SPGridViewRow gvr = (SPGridViewRow)(rdbRootTerm.Parent.Parent);
                // rdbRootTerm1 is the sender found again by ID in its row; both variables refer to
                // the same radio list.
                RadioButtonList rdbRootTerm1 = (RadioButtonList)SPGridView1.Rows[gvr.RowIndex].FindControl(Constants.rdb_RootTermID);
                DropDownList drpParentTermSetID = (DropDownList)SPGridView1.Rows[gvr.RowIndex].FindControl(Constants.drpTermID);

                if (rdbRootTerm1.SelectedIndex == 0)
                {
                    drpParentTermSetID.Enabled = false;
                }
                else
                {
                    drpParentTermSetID.Enabled = true;
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(ErrorLevel.Critical, ex.Message);
            }
        }

        /// <summary>
        /// Based on the page load or click the Add button append term row in the grideview,
        /// to add another taxonomy term
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void btnAddNewRow_OnClick(object sender, EventArgs e)
        {
            // Rebinding the grid recreates every row's controls and discards what the user
            // entered. The handler therefore copies each row's inputs into a table first, appends
            // a row and rebinds, and fills the new last row with fresh lists. It then calls
            // ReloadData to put the copied values back into the earlier rows.
            try
            {
                // Columns are created without a type, so they hold strings: dropdown and radio
                // positions are stored as SelectedIndex numbers in text form, and the checkbox as
                // True or False. ReloadData reads them back with int.Parse and bool.Parse.
                var tblContent = new DataTable();
                tblContent.Columns.Add(Constants.ColTermLabel);
                tblContent.Columns.Add(Constants.ColStoreName);
                tblContent.Columns.Add(Constants.ColGroupName);
                tblContent.Columns.Add(Constants.ColTermSetName);
                tblContent.Columns.Add(Constants.ColRootOrChildTerm);
                tblContent.Columns.Add(Constants.ColParentTermName);
                tblContent.Columns.Add(Constants.ColParentTermSet);
                tblContent.Columns.Add(Constants.ColAvailableForTagging);

                foreach (SPGridViewRow row in SPGridView1.Rows)
                {
                    try
                    {
                        var dr = tblContent.NewRow();

                        var txbTermLabel = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(Constants.TermLabelID);
                        dr[Constants.ColTermLabel] = txbTermLabel.Text;

                        var drpTermStoreName = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.drpTermStoreID);
                        // Positions are saved rather than IDs, so restoring depends on the lists
                        // being rebuilt in the same order. A store, group or term set added or
                        // removed between requests changes what each saved index points to.
                        dr[Constants.ColStoreName] = drpTermStoreName.SelectedIndex;

                        var drpGroupName = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.drpGroupID);
                        dr[Constants.ColGroupName] = drpGroupName.SelectedIndex;

                        var drpTermSetName = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.drpTermSetID);
                        dr[Constants.ColTermSetName] = drpTermSetName.SelectedIndex;

                        var rdbRootTerm = (RadioButtonList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.rdb_RootTermID);
                        dr[Constants.ColRootOrChildTerm] = rdbRootTerm.SelectedIndex;

                        var drpParentTermSetID = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.drpTermID);
                        // This is the term dropdown found through Constants.drpTermID; its saved
                        // index reselects the parent term when the row is restored.
                        dr[Constants.ColParentTermName] = drpParentTermSetID.SelectedIndex;

                        var txtParentTermSetID = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(Constants.txtParentTermSetID);
                        dr[Constants.ColParentTermSet] = txtParentTermSetID.Text;

                        var chkAvailableForTagging = (CheckBox)SPGridView1.Rows[row.RowIndex].FindControl(Constants.chkAvailableForTagging);
                        dr[Constants.ColAvailableForTagging] = chkAvailableForTagging.Checked;

                        // One snapshot row per grid row, in grid order; ReloadData maps snapshot
                        // row j-1 back to grid row j-1.
                        tblContent.Rows.Add(dr);
                        tblContent.AcceptChanges();
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                    }

                }
                // Stored before the grid is rebound, because ReloadData reads the snapshot from
                // view state rather than taking it as an argument.
                ViewState[Constants.GridContentState] = tblContent;
                // Without the row table saved in Page_Load no row is added, and only ReloadData
                // runs against the existing rows.
                if (ViewState[Constants.GridRowState] != null)
                {
                    DataTable dt = (DataTable)ViewState[Constants.GridRowState];
                    DataRow contentRow = null;
                    // An empty row table is left unchanged, so no row is added in that case.
                    if (dt.Rows.Count > 0)
                    {
                        // Each pass creates a detached row, but only the row built on the last
                        // pass is added below, so one click grows the table by exactly one row.
                        // Example: with 2 rows the loop runs twice and dt ends with 3 rows.
                        for (int i = 1; i <= dt.Rows.Count; i++)
                        {
                            try
                            {
                                contentRow = dt.NewRow();
                                contentRow[Constants.ColTitle] = global::Microsoft.SharePoint.SPContext.Current.Web.Title;
                            }
                            catch (Exception ex)
                            {
                                LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                            }
                        }

                        dt.Rows.Add(contentRow);
                        ViewState[Constants.GridRowState] = dt;
                        SPGridView1.DataSource = dt;
                        // DataBind creates fresh controls for all rows and raises
                        // SPGridView1_OnRowDataBound for each one; the code below then fills the
                        // cascade for the new last row only.
                        SPGridView1.DataBind();

                        var session = new TaxonomySession(global::Microsoft.SharePoint.SPContext.Current.Site);

                        //Get the list of all TermStores
                        var items =
                            from TermStore store in session.TermStores
                            select new { TermStoreID = store.Id.ToString(), TermStoreName = store.Name };

                        //Bind the termstore id to DropDown
                        var drpTermStoreName = (DropDownList)SPGridView1.Rows[SPGridView1.Rows.Count - 1].FindControl(Constants.drpTermStoreID);
                        drpTermStoreName.DataSource = items.ToList();
                        drpTermStoreName.DataMember = Constants.colTermId;
                        drpTermStoreName.DataValueField = Constants.colTermId;
                        drpTermStoreName.DataTextField = Constants.colTermStoretName;
                        drpTermStoreName.DataBind();

                        //get the selected termstore
                        TermStore taxstore = null;
                        foreach (TermStore store in session.TermStores)
                        {
                            try
                            {
                                if (store.Id.ToString() == drpTermStoreName.SelectedItem.Value)
                                {
                                    taxstore = store;
                                }
                            }
                            catch (Exception ex)
                            {
                                LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                            }
                        }

                        //Get the list of groups of the selected termstore and bind them to the Dropdown
                        var drpGroupName = (DropDownList)SPGridView1.Rows[SPGridView1.Rows.Count - 1].FindControl(Constants.drpGroupID);
                        foreach (var prjGroup in taxstore.Groups)
                        {
                            try
                            {
                                //System site collection groups as well as Global groups are not to be selected
                                if (!prjGroup.IsSystemGroup && (!prjGroup.IsSiteCollectionGroup))
                                {
                                    ListItem item = new ListItem(prjGroup.Name, prjGroup.Id.ToString());
                                    drpGroupName.Items.Add(item);
                                }
                                // Same visibility rule as in Page_Load: a site-collection group
                                // appears only when this site collection is in its access list.
                                if (prjGroup.IsSiteCollectionGroup)
                                {
                                    if(prjGroup.SiteCollectionAccessIds.Contains(global::Microsoft.SharePoint.SPContext.Current.Site.ID))
                                    {
                                        ListItem item = new ListItem(prjGroup.Name, prjGroup.Id.ToString());
                                        drpGroupName.Items.Add(item);
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                            }
                        }

                        //bind the termset names for the selected group
                        var group = taxstore.GetGroup(new Guid(drpGroupName.SelectedItem.Value));

                        //get the termsets name of the selected group
                        var drpTermSetName = (DropDownList)SPGridView1.Rows[SPGridView1.Rows.Count - 1].FindControl(Constants.drpTermSetID);
                        // The new row gets the first group's term sets, matching what a new row
                        // shows in Page_Load.
                        foreach (var termset in group.TermSets)
                        {
                            try
                            {
                                ListItem item = new ListItem(termset.Name, termset.Id.ToString());
                                drpTermSetName.Items.Add(item);
                            }
                            catch (Exception ex)
                            {
                                LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                            }
                        }
                        //get the terms for the termsetname
                        var drpTermName = (DropDownList)SPGridView1.Rows[SPGridView1.Rows.Count - 1].FindControl(Constants.drpTermID);
                        // Term items come from the term set selected just above, which is the
                        // first one because no item was marked.
                        drpTermName.Items.Clear();
                        var termset1 = taxstore.GetTermSet(new Guid(drpTermSetName.SelectedValue));
                        foreach (var term in termset1.GetAllTerms())
                        {
                            try
                            {
                                ListItem item = new ListItem(term.Name, term.Id.ToString());
                                drpTermName.Items.Add(item);
                            }
                            catch (Exception ex)
                            {
                                LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                            }
                        }
                    }
                }
                // ReloadData runs after the new row is filled and restores only the rows covered
                // by the snapshot, so the new last row keeps the lists built above. Example: a
                // 2-row grid gives a 2-row snapshot and the table grows to 3 rows; ReloadData
                // restores rows 0 and 1, while row 2 keeps its fresh lists.
                ReloadData();
            }
            catch (Exception ex)
            {
                LoggingService.LogError(ErrorLevel.Critical, ex.Message);
            }
        }

        /// <summary>
        /// The click event of the Create Button to create the term in the taxonomy
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void btnCreateTerm_OnClick(object sender, EventArgs e)
        {
            // All work runs inside an SPLongOperation, which shows a wait page while the delegate
            // runs. Each row whose enable checkbox is ticked becomes one new term, committed on
            // its own, and every attempt writes audit entries through the proxy whether it
            // succeeds or fails.
            try
            {
                //To take all values of text boxes and dropdown and radiobutton instantly in response of Create button

                _proxy = DORNEMEXServiceClient.GetProxy();
                var session = new TaxonomySession(global::Microsoft.SharePoint.SPContext.Current.Site);
                TermStore taxstore = null;
                // Declared outside the row loop so the catch block can pass the term label and
                // term set name to the error entries; they hold the last values assigned, which
                // belong to the current row only once it has reached the assignment below.
                Term createdTerm = null;
                string term = "";
                string termset = "";

                SPLongOperation.BeginOperation longoperation = null;
                // The delegate receives the running operation as longoperation1;
                // SPLongOperation.Begin below invokes it, and the delegate finishes either through
                // End with a URL or by ending the response in ClosingDialog.
                longoperation = new SPLongOperation.BeginOperation(longoperation1 =>
                {
                    foreach (SPGridViewRow row in SPGridView1.Rows)
                    {
                        try
                        {
                            // The as cast yields null when the control is missing or of another
                            // type; reading Checked then throws into the row's catch, which logs
                            // and audits it as an error.
                            var chkEnableTerm = row.FindControl(Constants.chkEnableTermID) as CheckBox;
                            if (chkEnableTerm.Checked)
                            {
                                var txbTermLabel = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(Constants.TermLabelID);
                                var drpTermStoreName = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.drpTermStoreID);
                                var drpGroupName = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.drpGroupID);

                                var drpTermSetName = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.drpTermSetID);

                                var rdbRootTerm = (RadioButtonList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.rdb_RootTermID);

                                var drpParentTermSetID = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(Constants.drpTermID);
                                
                                var txtParentTermSetID = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(Constants.txtParentTermSetID);

                                var chkAvailableForTagging = (CheckBox)SPGridView1.Rows[row.RowIndex].FindControl(Constants.chkAvailableForTagging);

                                term = txbTermLabel.Text;
                                // The term set's display text is kept only for the audit entries;
                                // the set itself is fetched by ID below.
                                termset = drpTermSetName.SelectedItem.Text;

                                //get the selected termstore
                                foreach (TermStore store in session.TermStores)
                                {
                                    // This store loop has no catch of its own, so a failure here
                                    // goes straight to the row's catch and is audited as an error
                                    // for this row.
                                    if (store.Id.ToString() == drpTermStoreName.SelectedItem.Value)
                                    {
                                        taxstore = store;
                                    }
                                }

                                //get the language-id's
                                int langId = taxstore.DefaultLanguage;

                                //get the selected group from the list
                                Group group = taxstore.GetGroup(new Guid(drpGroupName.SelectedItem.Value));
                                // The term set is fetched by ID from the chosen store; when the
                                // root option is chosen the new term is created directly in it.
                                TermSet termset1 = taxstore.GetTermSet(new Guid(drpTermSetName.SelectedValue));

                                createdTerm = null;

                                //if it is a root-term, set the termset as the current selected termset, else get the term of the selected termsets
                                if (rdbRootTerm.SelectedIndex == 0)
                                {
                                    // Index 0 of the radio list means a root term, created in the
                                    // chosen term set using the store's default language.
                                    createdTerm = termset1.CreateTerm(txbTermLabel.Text, langId);
                                }
                                else
                                {
                                    // Any other index creates a child of the term picked in the
                                    // term dropdown, looked up by ID across the whole store. If
                                    // that list is empty, SelectedValue holds no GUID, the Guid
                                    // constructor throws, and the row is logged and audited as an
                                    // error.
                                    var parentTerm = taxstore.GetTerm(new Guid(drpParentTermSetID.SelectedValue));
                                    createdTerm = parentTerm.CreateTerm(txbTermLabel.Text, langId);
                                }

                                //update the new custom properties to the newly created taxonomy
                                createdTerm.SetDescription(txtParentTermSetID.Text, langId);

                                // The tagging flag follows the checkbox in both directions, so an
                                // unticked box explicitly makes the new term unavailable for
                                // tagging. The description above comes from the text box found
                                // through Constants.txtParentTermSetID.
                                if (chkAvailableForTagging.Checked)
                                {
                                    createdTerm.IsAvailableForTagging = true;
                                }
                                else
                                {
                                    createdTerm.IsAvailableForTagging = false;
                                }


                                //Commit the changes and also flush the local cache
                                taxstore.CommitAll();


                                //-----------------Adding Actions------------------

                                _proxy.AddActionEntry(Constants.Taxanomy, "", global::Microsoft.SharePoint.SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.CreateTaxonomy, Constants.TaxonomyCreated);

                                // Together with the action entry above, each created term produces
                                // three audit writes: the action with the user's login, an object
                                // entry naming the term, its term set and the site collection URL,
                                // and a details entry, all stamped in UTC. CommitAll has already
                                // saved the term, so a failure in these calls is audited as an
                                // error even though the term exists.
                                _proxy.AddAuditObjectEntry(term, termset, Constants.Taxanomy, global::Microsoft.SharePoint.SPContext.Current.Site.Url);
                                _proxy.AddAuditDetailsEntry(Constants.Taxanomy, "", term,
                                            DateTime.UtcNow, Constants.CreateTaxonomy,
                                            Constants.TaxonomyCreated);

                            }
                        }
                        catch (Exception ex)
                        {
                            // A failing row is logged and recorded through the same three audit
                            // calls, using the error constant and the exception message. An
                            // exception thrown by these calls is not caught inside the loop and
                            // leaves the delegate.
                            LoggingService.LogError(ErrorLevel.Critical, ex.Message);

                            //----------------Adding  Errors-------------------

                            _proxy.AddActionEntry(Constants.Taxanomy, "",
                                    global::Microsoft.SharePoint.SPContext.Current.Web.CurrentUser.LoginName,
                                    DateTime.UtcNow, Constants.TaxEntryError, ex.Message);

                            _proxy.AddAuditObjectEntry(term, termset, Constants.Taxanomy, global::Microsoft.SharePoint.SPContext.Current.Site.Url);

                            _proxy.AddAuditDetailsEntry(Constants.Taxanomy, "", term,
                                        DateTime.UtcNow, Constants.TaxEntryError,
                                        ex.Message);

                        }
                    }
                    // Registered once after all rows are processed, before the page either closes
                    // its dialog or redirects.
                    Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), Constants.TaxonomyRestRefresh,
                                                 Constants.TaxonomyRestScript, true);
                    // In dialog mode the page writes a closing script and ends the response.
                    // Otherwise the long operation ends by sending the browser to the web's URL
                    // followed by Constants.TaxonomAreaURL.
                    if (isRibbonDisabled())
                        ClosingDialog();
                    else
                    {
                        string url = global::Microsoft.SharePoint.SPContext.Current.Web.Url +
                                    Constants.TaxonomAreaURL;
                        longoperation1.End(url);
                    }
                });

                // Both branches at the end of the delegate end the response, so normal page
                // rendering does not follow a completed run.
                SPLongOperation.Begin(longoperation);

            }
            catch (Exception ex)
            {
                // Catches failures from starting the long operation; failures inside a row are
                // handled and audited by the row's own catch.
                LoggingService.LogError(ErrorLevel.Critical, ex.Message);
            }
        }

        /// <summary>
        /// Reloading the data if we click Add term to a new row.
        /// </summary>
        private void ReloadData()
        {
            // Restores each earlier row from the GridContentState snapshot after the grid has been
            // rebound. For every snapshot row it rebuilds that grid row's store, group, term set
            // and term lists in cascade order and reselects the saved positions. It then puts back
            // the label, description text and tagging flag. Each list must be refilled before its
            // saved index is applied, because an index only means something against the same
            // ordered list.
            try
            {
                var session = new TaxonomySession(global::Microsoft.SharePoint.SPContext.Current.Site);
                var i = 0;
                var subsite = global::Microsoft.SharePoint.SPContext.Current.Web;

                if (ViewState[Constants.GridContentState] != null)
                {
                    var dateTable = (DataTable)ViewState[Constants.GridContentState];

                    // An empty snapshot restores nothing, and the grid keeps the fresh controls
                    // from the last DataBind.
                    if (dateTable.Rows.Count > 0)
                    {
                        //get the values from the textbox along with the dropdown and radiobutton values for the corresponding newly added row and assign for the same
                        for (int j = 1; j <= dateTable.Rows.Count; j++)
                        {
                            try
                            {
                                // Snapshot row j-1 goes back to grid row j-1 for j from 1 to the
                                // snapshot's row count. After btnAddNewRow_OnClick has appended a
                                // row, the grid has one more row than the snapshot, and that last
                                // row is left as filled by the handler.
                                i = j - 1;
                                var txbTermLabel = (TextBox)SPGridView1.Rows[i].FindControl(Constants.TermLabelID);
                                var drpTermStoreName = (DropDownList)SPGridView1.Rows[i].FindControl(Constants.drpTermStoreID);
                                var drpGroupName = (DropDownList)SPGridView1.Rows[i].FindControl(Constants.drpGroupID);
                                var drpTermSetName = (DropDownList)SPGridView1.Rows[i].FindControl(Constants.drpTermSetID);
                                var rdbRootTerm = (RadioButtonList)SPGridView1.Rows[i].FindControl(Constants.rdb_RootTermID);
                                var drpTermName = (DropDownList)SPGridView1.Rows[i].FindControl(Constants.drpTermID);
                                var txtParentTermSetID = (TextBox)SPGridView1.Rows[i].FindControl(Constants.txtParentTermSetID);
                                var chkAvailableForTagging = (CheckBox)SPGridView1.Rows[i].FindControl(Constants.chkAvailableForTagging);

                                //Get the list of all TermStores

                                var items =
                                    from TermStore store in session.TermStores
                                    select new { TermStoreID = store.Id.ToString(), TermStoreName = store.Name };

                                //Get the lastly added termstore value and assign for the termstore dropdown
                                drpTermStoreName.DataSource = items.ToList();
                                drpTermStoreName.DataMember = Constants.colTermId;
                                drpTermStoreName.DataValueField = Constants.colTermId;
                                drpTermStoreName.DataTextField = Constants.colTermStoretName;
                                drpTermStoreName.DataBind();

                                // Clearing first leaves only the restored item marked, since a
                                // DropDownList with two selected items throws when it renders.
                                drpTermStoreName.ClearSelection();
                                // A saved index of -1 (the list was empty when saved) or one past
                                // the end of the rebuilt list throws here; the row's catch logs it
                                // and the rest of that row is not restored.
                                drpTermStoreName.Items[int.Parse(dateTable.Rows[j - 1][Constants.ColStoreName].ToString())]
                                    .Selected = true;

                                TermStore taxstore = null;

                                //Get the selected termstore
                                foreach (TermStore store in session.TermStores)
                                {
                                    try
                                    {
                                        if (store.Id.ToString() == drpTermStoreName.SelectedItem.Value)
                                        {
                                            taxstore = store;
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                                    }
                                }

                                //Get the lastly added group value and assign for the group dropdown
                                drpGroupName.Items.Clear();
                                foreach (var prjGroup in taxstore.Groups)
                                {
                                    try
                                    {
                                        //System site collection groups as well as Global groups are not to be selected
                                        if (!prjGroup.IsSystemGroup && (!prjGroup.IsSiteCollectionGroup))
                                        {
                                            ListItem item = new ListItem(prjGroup.Name, prjGroup.Id.ToString());
                                            drpGroupName.Items.Add(item);
                                        }
                                        if (prjGroup.IsSiteCollectionGroup)
                                        {
                                            if(prjGroup.SiteCollectionAccessIds.Contains(global::Microsoft.SharePoint.SPContext.Current.Site.ID))
                                            {
                                                ListItem item = new ListItem(prjGroup.Name, prjGroup.Id.ToString());
                                                drpGroupName.Items.Add(item);
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                                    }
                                }
                                // The group is reselected by position in the filtered list, so the
                                // visibility rule above must yield the same groups in the same
                                // order as when the snapshot was taken.
                                drpGroupName.ClearSelection();
                                drpGroupName.Items[int.Parse(dateTable.Rows[j - 1][Constants.ColGroupName].ToString())]
                                    .Selected = true;

                                //Get the lastly added group and assign for the group dropdown
                                var group = taxstore.GetGroup(new Guid(drpGroupName.SelectedItem.Value));

                                // Cleared so the term sets of the restored group replace whatever
                                // DataBind left in the list before the saved term set index is
                                // applied.
                                drpTermSetName.Items.Clear();
                                foreach (var termset in group.TermSets)
                                {
                                    try
                                    {
                                        ListItem item = new ListItem(termset.Name, termset.Id.ToString());
                                        drpTermSetName.Items.Add(item);
                                    }
                                    catch (Exception ex)
                                    {
                                        LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                                    }
                                }

                                //Get the lastly added termSet and assign for the TermSet dropdown
                                drpTermSetName.ClearSelection();
                                drpTermSetName.Items[int.Parse(dateTable.Rows[j - 1][Constants.ColTermSetName].ToString())]
                                    .Selected = true;

                                //bind the terms name for the newly added row
                                var termset1 = taxstore.GetTermSet(new Guid(drpTermSetName.SelectedValue));

                                drpTermName.Items.Clear();
                                foreach (var term in termset1.GetAllTerms())
                                {
                                    try
                                    {
                                        ListItem item = new ListItem(term.Name, term.Id.ToString());
                                        drpTermName.Items.Add(item);
                                    }
                                    catch (Exception ex)
                                    {
                                        LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                                    }
                                }
                                
                                // The restored radio index also decides whether the parent-term
                                // list is enabled, matching rdbRootTerm_OnSelectedIndexChanged:
                                // index 0 disables it, any other index enables it.
                                rdbRootTerm.ClearSelection();
                                //Get the Lastly added root term radiobutton value and assign for the root-term radiobutton
                                rdbRootTerm.Items[int.Parse(dateTable.Rows[j - 1][Constants.ColRootOrChildTerm].ToString())]
                                    .Selected = true;
                                if (rdbRootTerm.SelectedIndex == 0)
                                {
                                    drpTermName.Enabled = false;
                                }
                                else
                                {
                                    drpTermName.Enabled = true;
                                }
                                // The saved parent-term index is applied only when the term set
                                // has terms; for an empty set it is skipped, and the label,
                                // description and tagging values below are still restored.
                                if (drpTermName.Items.Count != 0)
                                {
                                    drpTermName.ClearSelection();
                                    drpTermName.Items[int.Parse(dateTable.Rows[j - 1][Constants.ColParentTermName].ToString())]
                                        .Selected = true;
                                }
                                //Get the lastly added termLabel and assign for the Term label 
                                txbTermLabel.Text = dateTable.Rows[j - 1][Constants.ColTermLabel].ToString();
                                txtParentTermSetID.Text = dateTable.Rows[j - 1][Constants.ColParentTermSet].ToString();
                                var chkAvailableForTaggingValue = dateTable.Rows[j - 1][Constants.ColAvailableForTagging].ToString();
                                // bool.Parse accepts the True or False text the snapshot holds for
                                // the checkbox column; any other text throws and the row's catch
                                // logs it.
                                chkAvailableForTagging.Checked = bool.Parse(chkAvailableForTaggingValue);
                                // The grid-row index is taken from j at the start of each row, so
                                // a failure partway through one row does not shift later rows.
                                i = i + 1;
                            }
                            catch (Exception ex)
                            {
                                // A failure restores the row only up to the step that threw; the
                                // next snapshot row is still processed.
                                LoggingService.LogError(ErrorLevel.Critical, ex.Message);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Logged only; rows restored before the failure keep their values.
                LoggingService.LogError(ErrorLevel.Critical, ex.Message);
            }
        }


        /// <summary>
        /// This is to hide the ribbon called from OnPreRender
        /// </summary>
        /// <returns></returns>

        private bool isRibbonDisabled()
        {
            // Any non-empty value of the query parameter named by Constants.dialog counts,
            // whatever its content. HideRibbonOrNot and btnCreateTerm_OnClick both use this check
            // to tell a dialog-hosted page from a normal one.
            var dialog = Request.QueryString[Constants.dialog];
            if (!String.IsNullOrEmpty(dialog))
            {
                return true;
            }
            return false;
        }


        /// <summary>
        /// Writes Constants.commonScript straight into the response, flushes it and ends the
        /// response, so no further page output or event handling follows; Response.End does this by
        /// raising a ThreadAbortException.
        /// </summary>
        private void ClosingDialog()
        {
            string script = Constants.commonScript;
            Context.Response.Write(script);
            Context.Response.Flush();
            Context.Response.End();
        }


    }
}
