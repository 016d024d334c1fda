/*
 * Backs an application page for editing the name, description and tagging availability of managed
 * metadata terms in a grid. On the first load, Page_Load splits the taxonomyId query string into a
 * term store, a group, and either a term set or a term. It then adds one grid row per term,
 * rebinding the whole grid each time and calling BindGridView to restore earlier rows from the
 * CurrentTable view-state table. The Id data key of each row carries the term GUID.
 * btnEdit_OnClick writes each ticked row back to the term store inside a long operation, records
 * audit entries through the service proxy, and then closes the dialog or redirects. IsDialog
 * decides both whether OnPreRender hides the ribbon and how the edit finishes.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.Taxonomy;
using System.Data;
using Microsoft.SharePoint.Workflow;
using DORNEMEX.Service;
using SPOrganizer.Common.Model;
using System.Web.UI.HtmlControls;




namespace SPOrganizer.Layouts.sporganizer
{
    /// <summary>
    /// Page class whose grid is filled from the term store. Between requests, the shown code keeps
    /// its state in ViewState under the DataTable and CurrentTable keys.
    /// </summary>
    public class EditTerms : SPOLayoutPageBase
    {
        /// <summary>
        /// Each grid row is expected to hold the controls txtName, ddlTermSets, txtDescription,
        /// chkIsAvailable and storedSelectedRows. The grid's data keys must include Id, because
        /// btnEdit_OnClick reads DataKeys[...].Values["Id"].
        /// </summary>
        protected SPGridView SPGridView1;
        protected UserControl btnUpdateSection;
        protected Button btnEditTerms;
        protected EncodedLiteral EncodedLiteral1;
        protected EncodedLiteral pEncodedLiteral1;
        protected ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow1;
        protected EncodedLiteral pEncodedLiteral2;
        protected ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow2;
        protected EncodedLiteral EncodedLiteral2;

        /// <summary>
        /// Service proxy for the action and audit log calls. It is fetched when the page object is
        /// created and reassigned at the start of each edit operation.
        /// </summary>
        DORNEMEXServiceApplicationProxy proxy = DORNEMEXServiceClient.GetProxy();
        /// <summary>
        /// Hides the ribbon's command UI only when IsDialog reports dialog mode; when no ribbon is
        /// registered for the page, nothing changes.
        /// </summary>
        void HideRibbonOnDialog()
        {
            if (IsDialog())
            {
                SPRibbon rb = SPRibbon.GetCurrent(this.Page);
                if (rb != null)
                {
                    rb.CommandUIVisible = false;
                }
            }
        }
      
        /// <summary>
        /// Runs the base pre-render first, then hides the ribbon. This is outside any IsPostBack
        /// check, so it happens on postbacks too.
        /// </summary>
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            HideRibbonOnDialog();
        }

        /// <summary>
        /// Builds the grid only on the first request; on postbacks the rows come back from view
        /// state and nothing here runs. Every failure is logged and swallowed, so a bad query
        /// string gives a page with an empty or partial grid. The one exception is an empty term
        /// set, which goes to the error page.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
            
                if (!Page.IsPostBack)
                {
                    // taxonomyId is a '::'-separated list of GUIDs: term store, then group, then
                    // either a term set (exactly three segments) or a path ending in a term. For
                    // example, 'A::B::C' lists the terms of set C, while 'A::B::C::D' edits term D
                    // or its children. A missing parameter makes Split throw, and the outer catch
                    // logs it.
                    string taxID = Request.QueryString["taxonomyId"];
                    TaxonomySession tax = new TaxonomySession(SPContext.Current.Site);
                    TermStore termStore = null;
                    // The first term store is the fallback. The loop below replaces it with the
                    // store whose Id equals the first segment, and keeps the fallback if none
                    // matches.
                    termStore = tax.TermStores[0];
                   
                    string[] ids = taxID.Split(new string[] { "::" }, StringSplitOptions.RemoveEmptyEntries);
                    foreach (TermStore termstoreiten in tax.TermStores)
                    {
                        if (termstoreiten.Id ==new Guid(ids[0]))
                        {
                            termStore = termstoreiten;
                        }
                    }
                    Group group = termStore.GetGroup(new Guid(ids[1]));
                    TermSet termSet=null;
                    Term term = null;
                  
                    // dt is the grid's data source: one row per term, with the web title in Url
                    // and the term GUID in Id, the key btnEdit_OnClick later uses to find the
                    // term.
                    DataTable dt = new DataTable();
                    dt.Columns.Add("Url");
                    dt.Columns.Add("Id");
                    
                    // dtNames mirrors the values shown in each grid row so BindGridView can put
                    // them back after each rebind. Termset stores the drop-down's selected index,
                    // not a term set id.
                    DataTable dtNames = new DataTable();
                    dtNames.Columns.Add("Name");
                    dtNames.Columns.Add("Description");
                    dtNames.Columns.Add("Termset");
                    dtNames.Columns.Add("IsAvailable");
                    // i is the index of the grid row being filled. It advances only after a term's
                    // row is handled without an outer failure, so after each term it normally
                    // matches the number of rows kept in dt.
                    int i = 0; 

                    // Three segments means a term set: every top-level term of the set gets a row.
                    if (ids.Length == 3)
                    {
                        termSet = termStore.GetTermSet(new Guid(ids[2]));
                        // An empty term set sends the user to the error page instead of showing an
                        // empty grid.
                        if (termSet.Terms.Count == 0)
                        {
                            SPUtility.TransferToErrorPage("There are no terms in the TermSet to edit.");
                            return;
                        }
                        // Each term is handled in its own try, so one bad term costs only its own
                        // row.
                        foreach (Term itemval in termSet.Terms)
                        {

                            try
                            {
                                SPWeb spWeb = SPContext.Current.Web;
                                // The new row is appended and the whole grid is rebound, which
                                // recreates every row's controls with empty values. BindGridView
                                // then refills rows 0..i-1 from CurrentTable, and the code below
                                // fills only the new row i. For example, on the third term the
                                // grid is rebound with three rows: rows 0 and 1 are restored, and
                                // row 2 is filled from the term.
                                DataRow dr = dt.NewRow();
                                dr["Url"] = SPContext.Current.Web.Title;
                                dr["Id"] = ((Microsoft.SharePoint.Taxonomy.Term)itemval).Id.ToString();
                                dt.Rows.Add(dr);
                                dt.AcceptChanges();
                                this.ViewState["DataTable"] = dt;
                                SPGridView1.DataSource = dt.DefaultView;
                                SPGridView1.DataBind();
                                BindGridView();
                                // Controls are looked up by id inside row i. If the template lacks
                                // one, the cast gives null and the assignments below throw into
                                // the catch, which removes the row.
                                TextBox txtTerms = (TextBox)SPGridView1.Rows[i].FindControl("txtName");
                                DropDownList ddlTermSets = (DropDownList)SPGridView1.Rows[i].FindControl("ddlTermSets");
                                TextBox txtDescription = (TextBox)SPGridView1.Rows[i].FindControl("txtDescription");
                                CheckBox chkIsAvailable = (CheckBox)SPGridView1.Rows[i].FindControl("chkIsAvailable");
                                txtTerms.Text = itemval.Name;
                                // The drop-down only ever gets the single term set owning these
                                // terms, so the SelectedIndex saved below is 0.
                                ListItem item = new ListItem(termSet.Name, termSet.Id.ToString());
                                ddlTermSets.Items.Add(item);
                                // The description is read in the term store's default language,
                                // the same language the edit handler writes back to.
                                txtDescription.Text = itemval.GetDescription(termStore.DefaultLanguage).ToString();

                               
                                // Copies the term's tagging availability straight into the row's
                                // checkbox.
                                if (itemval.IsAvailableForTagging)
                                {
                                    chkIsAvailable.Checked = true;

                                }
                                else
                                {
                                    chkIsAvailable.Checked = false;

                                }
                                //viewstate
                                try
                                {
                                    // Captures the values just placed in row i so later rebinds
                                    // can restore them. A failure here is only logged; i still
                                    // advances and the row stays in the grid.
                                    DataRow dr1 = dtNames.NewRow();
                                    TextBox txtName = (TextBox)SPGridView1.Rows[i].FindControl("txtName");
                                    dr1["Name"] = txtTerms.Text;
                                    DropDownList ddlTermset = (DropDownList)SPGridView1.Rows[i].FindControl("ddlTermSets");
                                    dr1["Termset"] = ddlTermSets.SelectedIndex;
                                    TextBox txtDes = (TextBox)SPGridView1.Rows[i].FindControl("txtDescription");
                                    dr1["Description"] = txtDescription.Text;
                                    CheckBox checkIsAvailable = (CheckBox)SPGridView1.Rows[i].FindControl("chkIsAvailable");
                                    dr1["IsAvailable"] = chkIsAvailable.Checked;
                                    dtNames.Rows.Add(dr1);
                                    dtNames.AcceptChanges();
                                }
                                catch (Exception exception)
                                {
                                    LoggingService.LogError(LoggingCategory.ApplicationPage, exception.Message);
                                }
                                // CurrentTable is rewritten after each term so the next
                                // iteration's BindGridView also restores this row.
                                this.ViewState["CurrentTable"] = dtNames;
                                i++;

                            }
                            catch (Exception exception2)
                            {
                                // On failure, the row added for this term at index i is removed
                                // and the grid is rebound. If the failure came before the row was
                                // added, dt has only i rows and nothing is removed. i is not
                                // advanced, so the next term reuses the same index.
                                LoggingService.LogError(LoggingCategory.ApplicationPage, exception2.Message);
                                if (dt.Rows.Count > i)
                                {
                                    dt.Rows.RemoveAt(i);
                                    dt.AcceptChanges();
                                    this.ViewState["DataTable"] = dt;
                                    SPGridView1.DataSource = dt.DefaultView;
                                    SPGridView1.DataBind();
                                    BindGridView();
                                }
                            }



                        }
                    }
                    else
                    {
                        try
                        {
                            // Any other segment count is treated as a path to a term: the last
                            // segment is the term id, and the drop-down shows the term set that
                            // owns that term.
                            term = termStore.GetTerm(new Guid(ids[ids.Length - 1]));
                            termSet = term.TermSet;
                            // A term with child terms gets one row per direct child; a leaf term
                            // gets a single row for itself.
                            if (term.Terms.Count != 0)
                            {


                                foreach (Term itemval in term.Terms)
                                {

                                    try
                                    {
                                        SPWeb spWeb = SPContext.Current.Web;
                                        DataRow dr = dt.NewRow();
                                        dr["Url"] = SPContext.Current.Web.Title;
                                        dr["Id"] = ((Microsoft.SharePoint.Taxonomy.Term)itemval).Id.ToString();
                                        dt.Rows.Add(dr);
                                        dt.AcceptChanges();
                                        this.ViewState["DataTable"] = dt;
                                        SPGridView1.DataSource = dt.DefaultView;
                                        SPGridView1.DataBind();
                                        BindGridView();
                                        TextBox txtTerms = (TextBox)SPGridView1.Rows[i].FindControl("txtName");
                                        DropDownList ddlTermSets = (DropDownList)SPGridView1.Rows[i].FindControl("ddlTermSets");
                                        TextBox txtDescription = (TextBox)SPGridView1.Rows[i].FindControl("txtDescription");
                                        CheckBox chkIsAvailable = (CheckBox)SPGridView1.Rows[i].FindControl("chkIsAvailable");
                                        txtTerms.Text = itemval.Name;
                                        ListItem item = new ListItem(termSet.Name, termSet.Id.ToString());
                                        ddlTermSets.Items.Add(item);
                                        txtDescription.Text = itemval.GetDescription(termStore.DefaultLanguage).ToString();

                                        if (itemval.IsAvailableForTagging)
                                        {
                                            chkIsAvailable.Checked = true;

                                        }
                                        else
                                        {
                                            chkIsAvailable.Checked = false;

                                        }
                                       
                                        //viewstate
                                        try
                                        {
                                            DataRow dr1 = dtNames.NewRow();
                                            TextBox txtName = (TextBox)SPGridView1.Rows[i].FindControl("txtName");
                                            dr1["Name"] = txtTerms.Text;
                                            DropDownList ddlTermset = (DropDownList)SPGridView1.Rows[i].FindControl("ddlTermSets");
                                            dr1["Termset"] = ddlTermSets.SelectedIndex;
                                            TextBox txtDes = (TextBox)SPGridView1.Rows[i].FindControl("txtDescription");
                                            dr1["Description"] = txtDescription.Text;
                                            CheckBox checkIsAvailable = (CheckBox)SPGridView1.Rows[i].FindControl("chkIsAvailable");
                                            dr1["IsAvailable"] = chkIsAvailable.Checked;
                                            dtNames.Rows.Add(dr1);
                                            dtNames.AcceptChanges();
                                        }
                                        catch (Exception exception)
                                        {
                                            LoggingService.LogError(LoggingCategory.ApplicationPage, exception.Message);
                                        }
                                        this.ViewState["CurrentTable"] = dtNames;
                                        i++;
                                    }
                                    catch (Exception exception3)
                                    {
                                        // Same recovery as in the term set branch: drop the partly
                                        // added row i and rebind the grid.
                                        LoggingService.LogError(LoggingCategory.ApplicationPage, exception3.Message);
                                        if (dt.Rows.Count > i)
                                        {
                                            dt.Rows.RemoveAt(i);
                                            dt.AcceptChanges();
                                            this.ViewState["DataTable"] = dt;
                                            SPGridView1.DataSource = dt.DefaultView;
                                            SPGridView1.DataBind();
                                            BindGridView();
                                        }
                                    }

                                }
                            }
                            else
                            {
                                try
                                {
                                    // Leaf case: the term itself is the only row, so i is 0 and
                                    // CurrentTable is still empty, leaving BindGridView nothing to
                                    // restore.
                                    SPWeb spWeb = SPContext.Current.Web;
                                    DataRow dr = dt.NewRow();
                                    dr["Url"] = SPContext.Current.Web.Title;
                                    dr["Id"] = ((Microsoft.SharePoint.Taxonomy.Term)term).Id.ToString();
                                    dt.Rows.Add(dr);
                                    dt.AcceptChanges();
                                    this.ViewState["DataTable"] = dt;
                                    SPGridView1.DataSource = dt.DefaultView;
                                    SPGridView1.DataBind();
                                    BindGridView();
                                    TextBox txtTerms = (TextBox)SPGridView1.Rows[i].FindControl("txtName");
                                    DropDownList ddlTermSets = (DropDownList)SPGridView1.Rows[i].FindControl("ddlTermSets");
                                    TextBox txtDescription = (TextBox)SPGridView1.Rows[i].FindControl("txtDescription");
                                    CheckBox chkIsAvailable = (CheckBox)SPGridView1.Rows[i].FindControl("chkIsAvailable");
                                    txtTerms.Text = term.Name;
                                    ListItem item = new ListItem(termSet.Name, termSet.Id.ToString());
                                    ddlTermSets.Items.Add(item);
                                    txtDescription.Text = term.GetDescription(termStore.DefaultLanguage).ToString();

                                    if (term.IsAvailableForTagging)
                                    {
                                        chkIsAvailable.Checked = true;

                                    }
                                    else
                                    {
                                        chkIsAvailable.Checked = false;

                                    }
                                 
                                    //viewstate
                                    try
                                    {
                                        DataRow dr1 = dtNames.NewRow();
                                        TextBox txtName = (TextBox)SPGridView1.Rows[i].FindControl("txtName");
                                        dr1["Name"] = txtTerms.Text;
                                        DropDownList ddlTermset = (DropDownList)SPGridView1.Rows[i].FindControl("ddlTermSets");
                                        dr1["Termset"] = ddlTermSets.SelectedIndex;
                                        TextBox txtDes = (TextBox)SPGridView1.Rows[i].FindControl("txtDescription");
                                        dr1["Description"] = txtDescription.Text;
                                        CheckBox checkIsAvailable = (CheckBox)SPGridView1.Rows[i].FindControl("chkIsAvailable");
                                        dr1["IsAvailable"] = chkIsAvailable.Checked;
                                        dtNames.Rows.Add(dr1);
                                        dtNames.AcceptChanges();
                                    }
                                    catch (Exception exception)
                                    {
                                        LoggingService.LogError(LoggingCategory.ApplicationPage, exception.Message);
                                    }
                                    this.ViewState["CurrentTable"] = dtNames;
                                    i++;
                                }

                                catch (Exception exception4)
                                {
                                    // Unlike the loops above, a failure here leaves any added row
                                    // in place.
                                    LoggingService.LogError(LoggingCategory.ApplicationPage, exception4.Message);
                                }
                            }

                        }

                        catch (Exception exception5)
                        {
                            // Catches a bad term id or a failed lookup; the page then renders with
                            // whatever rows were already added.
                            LoggingService.LogError(LoggingCategory.ApplicationPage, exception5.Message);
                        }
                    }
                    

                }
            }
            catch (Exception exception)
            {
                LoggingService.LogError(LoggingCategory.ApplicationPage, exception.Message);
            }
        }


        /// <summary>
        /// Restores grid row values from the CurrentTable view-state table after a DataBind has
        /// reset them, writing table rows into grid rows in order. Each drop-down is rebuilt with
        /// the term set named by the third taxonomyId segment, and the index saved in Termset is
        /// selected. A row that throws, for example a table row past the grid's row count, is
        /// logged on its own and the loop goes on.
        /// </summary>
        private void BindGridView()
        {

            TaxonomySession tax = new TaxonomySession(SPContext.Current.Site);
            // value1 is the grid row index. It moves on only when a row is restored without error,
            // so after a failed row the next table row is written into the same grid row.
            int value1 = 0;
            SPWeb spWeb = SPContext.Current.Web;


                if (this.ViewState["CurrentTable"] != null)
                {
                    DataTable dtCurrentTable = (DataTable)this.ViewState["CurrentTable"];
                    if (dtCurrentTable.Rows.Count > 0)
                    {
                        // The loop counter is 1-based; i - 1 indexes the table row.
                        for (int i = 1; i <= dtCurrentTable.Rows.Count; i++)
                        {
                            try
                            {
                                TextBox txtName = (TextBox)SPGridView1.Rows[value1].FindControl("txtName");
                                DropDownList ddlTermsets = (DropDownList)SPGridView1.Rows[value1].FindControl("ddlTermSets");
                                TextBox txtDescription = (TextBox)SPGridView1.Rows[value1].FindControl("txtDescription");
                                CheckBox chkIsAvailable = (CheckBox)SPGridView1.Rows[value1].FindControl("chkIsAvailable");
                                // The query string and term store are resolved again for every
                                // row, with the same first-store fallback as Page_Load.
                                string taxonomyId = Request.QueryString["taxonomyId"];
                                TermStore termStore = null;
                                termStore = tax.TermStores[0];
                                string[] taxID = taxonomyId.Split(new string[] { "::" }, StringSplitOptions.RemoveEmptyEntries);
                                foreach (TermStore termstoreiten in tax.TermStores)
                                {
                                    if (termstoreiten.Id == new Guid(taxID[0]))
                                    {
                                        termStore = termstoreiten;
                                    }
                                }

                                ddlTermsets.Items.Clear();
                                // The drop-down is cleared and rebuilt from the third segment on
                                // each restore, so it ends up with exactly one item.
                                TermSet termSet = termStore.GetTermSet(new Guid(taxID[2]));
                                
                                ListItem item = new ListItem(termSet.Name, termSet.Id.ToString());
                                ddlTermsets.Items.Add(item);
                                ddlTermsets.ClearSelection();
                                // Termset holds the saved index, 0 for the single item. An index
                                // past the item list throws, and the name, description and
                                // checkbox of that row are not restored.
                                ddlTermsets.Items[int.Parse(dtCurrentTable.Rows[i - 1]["Termset"].ToString())].Selected = true;
                                txtName.Text = dtCurrentTable.Rows[i - 1]["Name"].ToString();
                                txtDescription.Text = dtCurrentTable.Rows[i - 1]["Description"].ToString();
                                string status = dtCurrentTable.Rows[i - 1]["IsAvailable"].ToString();
                                // IsAvailable was stored as a bool in a string column, so it comes
                                // back as 'True' or 'False', both of which Boolean.Parse accepts.
                                chkIsAvailable.Checked = Boolean.Parse(status);
                                value1 += 1;
                            }
                            catch (Exception exception)
                            {
                                LoggingService.LogError(LoggingCategory.ApplicationPage, exception.Message);
                            }
                        }
                    }
                }
            
        }

        /// <summary>
        /// Runs the whole save inside SPLongOperation, which shows a wait page while the delegate
        /// runs. The operation ends with either the dialog close or a redirect.
        /// </summary>
        protected void btnEdit_OnClick(object sender, EventArgs e)
        {
           
          

            SPLongOperation.BeginOperation beginOperation = null;

            beginOperation = (SPLongOperation longoperation) =>
            {
                
        

                TaxonomySession tax = new TaxonomySession(SPContext.Current.Site);
                proxy = DORNEMEXServiceClient.GetProxy();
                // selectedTerm is declared outside the loop so the catch can use it; it holds the
                // term most recently fetched in this operation.
                Term selectedTerm = null;
                


                foreach (SPGridViewRow gridrow in SPGridView1.Rows)
                {
                    try
                    {
                        // Only rows whose storedSelectedRows box is ticked are saved. If a row
                        // lacks that control, the as-cast gives null and reading Checked throws
                        // into the row's catch.
                        var checkSelectedRows = gridrow.FindControl("storedSelectedRows") as CheckBox;
                        if (checkSelectedRows.Checked)
                        {


                            TextBox txtName = (TextBox)SPGridView1.Rows[gridrow.RowIndex].FindControl("txtName");
                            DropDownList ddlTermsets = (DropDownList)SPGridView1.Rows[gridrow.RowIndex].FindControl("ddlTermSets");
                            TextBox txtDescription = (TextBox)SPGridView1.Rows[gridrow.RowIndex].FindControl("txtDescription");
                            CheckBox chkIsAvailable = (CheckBox)SPGridView1.Rows[gridrow.RowIndex].FindControl("chkIsAvailable");

                                string taxonomyId = Request.QueryString["taxonomyId"];
                                TermStore termStore = null;
                                termStore = tax.TermStores[0];
                                string[] taxID = taxonomyId.Split(new string[] { "::" }, StringSplitOptions.RemoveEmptyEntries);
                                foreach (TermStore termstoreiten in tax.TermStores)
                                {
                                    if (termstoreiten.Id == new Guid(taxID[0]))
                                    {
                                        termStore = termstoreiten;
                                    }
                                }


                                    // The term is found through the row's Id data key, the term
                                    // GUID placed in dt on first load, not through the term set in
                                    // the drop-down.
                                    string id = SPGridView1.DataKeys[gridrow.RowIndex].Values["Id"].ToString();
                                    selectedTerm = termStore.GetTerm(new Guid(id));
                                    // Name and description are trimmed before saving. The
                                    // description goes to the store's default language, matching
                                    // how Page_Load read it.
                                    selectedTerm.Name = txtName.Text.Trim();

                                    selectedTerm.SetDescription(txtDescription.Text.Trim(), termStore.DefaultLanguage);





                                    if (chkIsAvailable.Checked)
                                    {
                                        selectedTerm.IsAvailableForTagging = true;
                                    }
                                    else
                                    {
                                        selectedTerm.IsAvailableForTagging = false;
                                    }


                                // Changes are committed per row, so rows saved before a failing
                                // one stay saved, and RollbackAll in the catch discards only
                                // uncommitted changes.
                                termStore.CommitAll();

                                // Each saved row writes three records: an action entry with the
                                // current user's login, an object entry with the term name, term
                                // set name and site URL, and a details entry. All are marked as
                                // success, with UTC times.
                                proxy.AddActionEntry(Operation.Edit, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, GlobalSettings.Success, GlobalSettings.TermEditSuccess);
                                proxy.AddAuditObjectEntry(selectedTerm.Name, selectedTerm.TermSet.Name, Operation.Edit, SPContext.Current.Site.Url);
                                proxy.AddAuditDetailsEntry(Operation.Edit, "", selectedTerm.Name, DateTime.UtcNow, GlobalSettings.Success, GlobalSettings.TermEditSuccess);

                        }
                    }
                    catch (Exception ex)
                    {
                        // A failure always writes a failed action entry carrying the exception
                        // message. The object and detail entries and the rollback happen only when
                        // selectedTerm is not null.
                        LoggingService.LogError(LoggingCategory.ApplicationPage, ex.Message);
                        proxy.AddActionEntry(Operation.Edit, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, GlobalSettings.Failure, ex.Message);
                        if (selectedTerm != null)
                        {
                            proxy.AddAuditObjectEntry(selectedTerm.Name, selectedTerm.TermSet.Name, Operation.Edit, SPContext.Current.Site.Url);
                            proxy.AddAuditDetailsEntry(Operation.Edit, "", selectedTerm.Name, DateTime.UtcNow, GlobalSettings.Failure, ex.Message);
                            selectedTerm.TermStore.RollbackAll();
                        }
                    }

                }




                // The alert is registered once, after all rows are processed, whether or not any
                // row failed.
                Page.ClientScript.RegisterClientScriptBlock(this.Page.GetType(), "alert", "alert('Term(s) updated successfully');", true);

                // In a dialog the page closes itself. Otherwise the long operation ends by
                // redirecting to the manage-terms page under the current web's URL.
                if (IsDialog())
                {
                    CloseDialog();
                }
                else
                {
                    String url = SPContext.Current.Web.Url + "/" + GlobalSettings.ManageTermsPage;
                    
                 
                     longoperation.End(url);
                    

                }
               
               

            };
            SPLongOperation.Begin(beginOperation);
        }

        /// <summary>
        /// Any non-empty IsDlg value counts as dialog mode, so both IsDlg=1 and IsDlg=0 return
        /// true; only a missing or empty value returns false.
        /// </summary>
        private bool IsDialog()
        {
            string dlg = Request.QueryString["IsDlg"];
            return (!String.IsNullOrEmpty(dlg));
        }

        /// <summary>
        /// Writes a script that closes the hosting modal dialog with result 1, then flushes and
        /// ends the response. Response.End stops the request by raising ThreadAbortException, so
        /// nothing after the call runs.
        /// </summary>
        private void CloseDialog()
        {
            string sScript = "\t\t<script type=\"text/javascript\">window.frameElement.commonModalDialogClose(1, 1);</script>\n";
            this.Context.Response.Write(sScript);
            this.Context.Response.Flush();
            this.Context.Response.End();
        }


    }
}
