/*
 * Shows every term set of one taxonomy group as editable rows in a grid and saves the rows the
 * user selects back to the term store. The query-string value for QueryKeySmd is split into a term
 * store id and a group id. On the first request, Page_Load appends one grid row per term set and
 * rebinds the grid each time; because each rebind creates blank controls, it keeps a snapshot of
 * the values filled so far in ViewState, and CheckState writes them back. btnEdit_OnClick runs
 * inside an SPLongOperation: it writes each checked row to its term set, commits, and records
 * audit entries through the service proxy. The page then either closes the dialog or redirects to
 * the term set list.
 */
using System;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Taxonomy;
using Microsoft.SharePoint.WebControls;

namespace SPOrganizer.Layouts.sporganizer
{
    public class EditTermSets : SPOLayoutPageBase
    {
        protected SPGridView SPGridView1;
        protected UserControl btnUpdateSection;
        protected Button btnEditGroup;
        protected EncodedLiteral EncodedLiteral1;
        protected EncodedLiteral pEncodedLiteral1;
        protected ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow1;
        protected EncodedLiteral pEncodedLiteral2;
        protected ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow2;
        protected EncodedLiteral EncodedLiteral2;

        /// <summary>
        /// The proxy is created when the page object is built, and btnEdit_OnClick fetches it again
        /// before it writes any audit entries.
        /// </summary>
        private DORNEMEX.Service.DORNEMEXServiceApplicationProxy objDORNEMEXServiceApplicationProxy = DORNEMEX.Service.DORNEMEXServiceClient.GetProxy();

        /// <summary>
        /// Ribbon change
        /// </summary>
        private void ChangeRibbonStatus()
        {
            // The command UI is hidden only when the page runs as a dialog, that is, when the
            // query string holds a non-empty dialog flag.
            if (isDialogMode())
            {
                SPRibbon objRibbon = SPRibbon.GetCurrent(Page);
                if (objRibbon != null)
                {
                    objRibbon.CommandUIVisible = false;
                }
            }
        } 

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            // This runs in PreRender, after load and postback handling, so the ribbon is hidden on
            // every request that renders.
            ChangeRibbonStatus();
        }
        
        /// <summary>
        /// Page Load.
        /// </summary>    
        /// <param name="sender">sender.</param>
        /// <param name="e">E.</param> 
        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
                // The grid is built only on the first request; a postback, such as the edit click,
                // runs none of this block.
                if (!Page.IsPostBack)
                {
                    string strSMD;
                    TaxonomySession objTaxonomyssion = new TaxonomySession(Microsoft.SharePoint.SPContext.Current.Site);
                    TermStore objTermStore = null;
                    // If this query value is missing, Split below throws on null; the outer catch
                    // logs the error and the grid stays empty.
                    strSMD = Request.QueryString[PageStrings.QueryKeySmd()];
                    // The first term store is the fallback when no store id matches the first
                    // segment.
                    objTermStore = objTaxonomyssion.TermStores[0];
                    // The first segment is read as the term store id and the second as the group
                    // id; RemoveEmptyEntries drops empty pieces, such as those left by a doubled
                    // separator.
                    string[] smdValues = strSMD.Split(new string[] { PageStrings.SmdSeparator() }, StringSplitOptions.RemoveEmptyEntries);
                    foreach (TermStore objStore in objTaxonomyssion.TermStores)
                    {
                        try
                        {
                            // The Guid is parsed inside the try, so a malformed first segment is
                            // logged on each pass and the fallback store is kept.
                            if (objStore.Id == new Guid(smdValues[0]))
                            {
                                objTermStore = objStore;
                            }
                        }
                        catch (Exception ex)
                        {
                            global::SPOrganizer.Common.Model.LoggingService.LogError(PageStrings.ErrorEditTermSets(), ex.Message);
                            continue;
                        }
                    }

                    // If the value has fewer than two segments, or the second is not a Guid, the
                    // exception reaches the outer catch and nothing is bound.
                    Group objGrp = objTermStore.GetGroup(new Guid(smdValues[1]));

                    if (objGrp.TermSets.Count == 0)
                    {
                        // A group with no term sets sends the user to the error page instead of
                        // showing an empty grid.
                        Microsoft.SharePoint.Utilities.SPUtility.TransferToErrorPage(PageStrings.ErrorNoTermSets());
                    }
                    else
                    {
                    // This is the grid source: one row per term set, with the current web's title
                    // and the term set id, which is read back through DataKeys when saving.
                    DataTable objDataTable = new DataTable();
                    objDataTable.Columns.Add(PageStrings.ColumnWebTitle());
                    objDataTable.Columns.Add(PageStrings.ColumnTermSetId());
                    // All columns are added by name only, so they are string columns; the indexes
                    // and the boolean stored below are kept as text, and CheckState parses them
                    // back.
                    DataTable dtState = new DataTable();
                    dtState.Columns.Add(PageStrings.ColumnName());
                    dtState.Columns.Add(PageStrings.ColumnSelectedIndex());
                    dtState.Columns.Add(PageStrings.ColumnDescription());
                    dtState.Columns.Add(PageStrings.ColumnOwner());
                    dtState.Columns.Add(PageStrings.ColumnStakeholders());
                    dtState.Columns.Add(PageStrings.ColumnSubmission());
                    dtState.Columns.Add(PageStrings.ColumnAvailableForTagging());
                    // This is the grid row index of the term set being filled; it goes up only
                    // after that row's controls and snapshot are done.
                    int grdrowints = 0;
                    foreach (TermSet objTermset in objGrp.TermSets)
                    {
                        try
                        {
                            SPWeb currentWeb = Microsoft.SharePoint.SPContext.Current.Web;


                            DataRow objDataRow = objDataTable.NewRow();
                            objDataRow[PageStrings.ColumnWebTitle()] = Microsoft.SharePoint.SPContext.Current.Web.Title;
                            objDataRow[PageStrings.ColumnTermSetId()] = objTermset.Id.ToString();
                            // The row is appended and the whole grid is rebound, which recreates
                            // every row's controls with blank values. For the third term set, the
                            // bind yields three empty rows; CheckState refills rows 0 and 1 from
                            // the two snapshot rows, and the code below fills row 2.
                            objDataTable.Rows.Add(objDataRow);
                            objDataTable.AcceptChanges();
                            // The growing table is stored again on each pass, so ViewState always
                            // holds the source for every row bound so far.
                            ViewState[PageStrings.ViewStateGridSource()] = objDataTable;
                            SPGridView1.DataSource = objDataTable.DefaultView;
                            SPGridView1.DataBind();
                            // This must run after DataBind and before the new row is filled, so
                            // the earlier rows get their values back.
                            CheckState();
                            TextBox txtTermName = (TextBox)SPGridView1.Rows[grdrowints].FindControl(PageStrings.ControlTxtName());
                            DropDownList ddlTermGroup = (DropDownList)SPGridView1.Rows[grdrowints].FindControl(PageStrings.ControlDdlGroup());
                            TextBox txtTermDescription = (TextBox)SPGridView1.Rows[grdrowints].FindControl(PageStrings.ControlTxtDescription());
                            TextBox txtTermOwner = (TextBox)SPGridView1.Rows[grdrowints].FindControl(PageStrings.ControlTxtOwner());
                            TextBox txtTermStakeholders = (TextBox)SPGridView1.Rows[grdrowints].FindControl(PageStrings.ControlTxtStakeholders());
                            RadioButtonList rdbTermSubmission = (RadioButtonList)SPGridView1.Rows[grdrowints].FindControl(PageStrings.ControlRdbSubmission());
                            CheckBox chkTermAvailableTags = (CheckBox)SPGridView1.Rows[grdrowints].FindControl(PageStrings.ControlChkTags());
                            txtTermName.Text = objTermset.Name;
                            // The dropdown holds only the group being edited, so its selected
                            // index is always 0 here.
                            ListItem lstItem = new ListItem(objGrp.Name, objGrp.Id.ToString());
                            ddlTermGroup.Items.Add(lstItem);
                            txtTermDescription.Text = objTermset.Description;
                            txtTermOwner.Text = objTermset.Owner;
                            // Each stakeholder is appended followed by StakeholderSeparator. For
                            // stakeholders a and b the text is a, separator, b, separator.
                            foreach (string strValue in objTermset.Stakeholders)
                            {
                                txtTermStakeholders.Text = txtTermStakeholders.Text + strValue + PageStrings.StakeholderSeparator();
                            }

                            // Index 1 means open for term creation and index 0 means closed;
                            // btnEdit_OnClick reads the same mapping back.
                            if (objTermset.IsOpenForTermCreation == true)
                            {
                                rdbTermSubmission.ClearSelection();
                                rdbTermSubmission.SelectedIndex = 1;
                            }
                            else
                            {
                                rdbTermSubmission.ClearSelection();
                                rdbTermSubmission.SelectedIndex = 0;
                            }
                            if (objTermset.IsAvailableForTagging == true)
                            {
                                chkTermAvailableTags.Checked = true;
                            }
                            else
                            {
                                chkTermAvailableTags.Checked = false;
                            }
                            try
                            {
                                // The snapshot row takes its values from the controls just filled,
                                // in the column order CheckState reads.
                                DataRow objDRState = dtState.NewRow();
                                TextBox txtGTermName = (TextBox)SPGridView1.Rows[grdrowints].FindControl(PageStrings.ControlTxtName());
                                objDRState[PageStrings.ColumnName()] = txtTermName.Text;

                                DropDownList ddlSTermGroup = (DropDownList)SPGridView1.Rows[grdrowints].FindControl(PageStrings.ControlDdlGroup());
                                // The stored int becomes text in the string column; CheckState
                                // turns it back with int.Parse.
                                objDRState[PageStrings.ColumnSelectedIndex()] = ddlTermGroup.SelectedIndex;

                                TextBox txtGTermDescription = (TextBox)SPGridView1.Rows[grdrowints].FindControl(PageStrings.ControlTxtDescription());
                                objDRState[PageStrings.ColumnDescription()] = txtTermDescription.Text;

                                TextBox txtGTermOwner = (TextBox)SPGridView1.Rows[grdrowints].FindControl(PageStrings.ControlTxtOwner());
                                objDRState[PageStrings.ColumnOwner()] = txtTermOwner.Text;

                                TextBox txtGTermStakeholders = (TextBox)SPGridView1.Rows[grdrowints].FindControl(PageStrings.ControlTxtStakeholders());
                                objDRState[PageStrings.ColumnStakeholders()] = txtTermStakeholders.Text;

                                RadioButtonList rdbGTermSubmission = (RadioButtonList)SPGridView1.Rows[grdrowints].FindControl(PageStrings.ControlRdbSubmission());
                                objDRState[PageStrings.ColumnSubmission()] = rdbTermSubmission.SelectedIndex;

                                CheckBox chkGTermAvailableTags = (CheckBox)SPGridView1.Rows[grdrowints].FindControl(PageStrings.ControlChkTags());
                                // A bool in a string column is stored as True or False, which
                                // Boolean.Parse in CheckState accepts.
                                objDRState[PageStrings.ColumnAvailableForTagging()] = chkTermAvailableTags.Checked; 
                                dtState.Rows.Add(objDRState);
                                dtState.AcceptChanges(); 
                            }
                            catch (Exception ex)
                            {
                                global::SPOrganizer.Common.Model.LoggingService.LogError(PageStrings.ErrorEditTermSets(), ex.Message);
                            }
                            // The snapshot is saved after every row, so the next pass's CheckState
                            // sees all rows filled so far.
                            ViewState[PageStrings.ViewStateModifiedTermSets()] = dtState; 
                            grdrowints = grdrowints + 1; 

                        }
                        catch (Exception ex)
                        {
                            global::SPOrganizer.Common.Model.LoggingService.LogError(PageStrings.ErrorEditTermSets(), ex.Message);
                            // A term set that fails is logged, and the loop moves on to the next
                            // one.
                            continue;
                        } 
                    } 
                    }
                }
                
                
            }
            catch (Exception ex)
            {
                global::SPOrganizer.Common.Model.LoggingService.LogError(PageStrings.ErrorEditTermSets(), ex.Message);
            } 
        }

        /// <summary>
        /// Check state from viewstate
        /// </summary>
        private void CheckState()
        {
            try
            {
            TaxonomySession objTaxonomyssion = new TaxonomySession(Microsoft.SharePoint.SPContext.Current.Site);
            int gridviewCount = 0;
            SPWeb web = Microsoft.SharePoint.SPContext.Current.Web;
            // Check if the viewstate is empty
            if (ViewState[PageStrings.ViewStateModifiedTermSets()] != null)
            {
                
                DataTable dt = (DataTable)ViewState[PageStrings.ViewStateModifiedTermSets()];

                if (dt.Rows.Count > 0)
                {
                    // The loop is 1-based, so each row is read as i - 1; gridviewCount moves in
                    // step, but only when a row is restored without error.
                    for (int i = 1; i <= dt.Rows.Count; i++)
                    {
                        try
                        {
                            TextBox txtTermName = (TextBox)SPGridView1.Rows[gridviewCount].FindControl(PageStrings.ControlTxtName());
                            DropDownList ddlTermGroup = (DropDownList)SPGridView1.Rows[gridviewCount].FindControl(PageStrings.ControlDdlGroup());
                            TextBox txtTermDescription = (TextBox)SPGridView1.Rows[gridviewCount].FindControl(PageStrings.ControlTxtDescription());
                            TextBox txtTermOwner = (TextBox)SPGridView1.Rows[gridviewCount].FindControl(PageStrings.ControlTxtOwner());
                            TextBox txtTermStakeholders = (TextBox)SPGridView1.Rows[gridviewCount].FindControl(PageStrings.ControlTxtStakeholders());
                            RadioButtonList rdbTermSubmission = (RadioButtonList)SPGridView1.Rows[gridviewCount].FindControl(PageStrings.ControlRdbSubmission());
                            CheckBox chkTermAvailableTags = (CheckBox)SPGridView1.Rows[gridviewCount].FindControl(PageStrings.ControlChkTags());

                            string strSMD;
                            TermStore objTermStore = null;
                            strSMD = Request.QueryString[PageStrings.QueryKeySmd()];
                            // The store and group are worked out again for every row, in the same
                            // way as in Page_Load, with the first store as fallback.
                            objTermStore = objTaxonomyssion.TermStores[0];
                            string[] smdValues = strSMD.Split(new string[] { PageStrings.SmdSeparator() }, StringSplitOptions.RemoveEmptyEntries);
                            foreach (TermStore objStore in objTaxonomyssion.TermStores)
                            {
                                if (objStore.Id == new Guid(smdValues[0]))
                                {
                                    objTermStore = objStore;
                                }
                            }

                            // Clearing first keeps repeated calls from stacking duplicate group
                            // items in the dropdown.
                            ddlTermGroup.Items.Clear();
                            Group grp = objTermStore.GetGroup(new Guid(smdValues[1]));

                            ListItem lstItem = new ListItem(grp.Name, grp.Id.ToString());
                            ddlTermGroup.Items.Add(lstItem);
                            ddlTermGroup.ClearSelection();

                            // A saved index outside the one-item list throws, and that row is
                            // logged and skipped.
                            ddlTermGroup.Items[int.Parse(dt.Rows[i - 1][PageStrings.ColumnSelectedIndex()].ToString())].Selected = true;

                            txtTermName.Text = dt.Rows[i - 1][PageStrings.ColumnName()].ToString();

                            
                            txtTermDescription.Text = dt.Rows[i - 1][PageStrings.ColumnDescription()].ToString();

                            txtTermOwner.Text = dt.Rows[i - 1][PageStrings.ColumnOwner()].ToString();
                            
                            txtTermStakeholders.Text = dt.Rows[i - 1][PageStrings.ColumnStakeholders()].ToString();
                            
                            rdbTermSubmission.ClearSelection();

                            // The radio list is cleared first so that only the saved choice stays
                            // selected.
                            rdbTermSubmission.Items[int.Parse(dt.Rows[i - 1][PageStrings.ColumnSubmission()].ToString())].Selected = true;

                            string term_gtm_avlTags = dt.Rows[i - 1][PageStrings.ColumnAvailableForTagging()].ToString();
                            chkTermAvailableTags.Checked = Boolean.Parse(term_gtm_avlTags);

                            gridviewCount = gridviewCount + 1;
                        }
                        catch (Exception ex)
                        {
                            global::SPOrganizer.Common.Model.LoggingService.LogError(PageStrings.ErrorEditTermSets(), ex.Message);
                            continue;
                        }
                    }
                }
            }
            }
            catch (Exception ex)
            {
                global::SPOrganizer.Common.Model.LoggingService.LogError(PageStrings.ErrorEditTermSets(), ex.Message);
            }
        }

        /// <summary>
        /// Edit Button Click
        /// </summary>    
        /// <param name="sender">sender.</param>
        /// <param name="e">E.</param> 
        protected void btnEdit_OnClick(object sender, EventArgs e)
        {

            SPLongOperation.BeginOperation objLongOpertation = null;
            // The work runs inside a long operation, so the user sees a wait page while the term
            // sets are saved one by one.
            objLongOpertation = delegate(SPLongOperation longoperation)
            {
            TaxonomySession objTaxonomyssion = new TaxonomySession(Microsoft.SharePoint.SPContext.Current.Site);
            TermSet objTermSet = null;
            
            // The proxy is fetched again here, so every audit call in this delegate uses this
            // instance.
            objDORNEMEXServiceApplicationProxy = DORNEMEX.Service.DORNEMEXServiceClient.GetProxy();
           
            foreach (SPGridViewRow row in SPGridView1.Rows)
            {
                try
                {
                    // The variable is reset for each row, so a failure before GetTermSet is logged
                    // with empty names instead of the previous row's term set.
                    objTermSet = null;
                    CheckBox isSelected = row.FindControl(PageStrings.ControlChkTerm()) as CheckBox;
                    // Only rows whose selection checkbox is checked are written; all other rows
                    // are left unchanged.
                    if (isSelected.Checked)
                    {
                        TextBox txtTermName = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(PageStrings.ControlTxtName());
                        DropDownList ddlTermGroup = (DropDownList)SPGridView1.Rows[row.RowIndex].FindControl(PageStrings.ControlDdlGroup());
                        TextBox txtTermDescription = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(PageStrings.ControlTxtDescription());
                        TextBox txtTermOwner = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(PageStrings.ControlTxtOwner());
                        TextBox txtTermStakeholders = (TextBox)SPGridView1.Rows[row.RowIndex].FindControl(PageStrings.ControlTxtStakeholders());
                        RadioButtonList rdbTermSubmission = (RadioButtonList)SPGridView1.Rows[row.RowIndex].FindControl(PageStrings.ControlRdbSubmission());
                        CheckBox chkTermAvailableTags = (CheckBox)SPGridView1.Rows[row.RowIndex].FindControl(PageStrings.ControlChkTags());

                        
                        
                        string strSMD;
                        TermStore objTermStore = null;
                        strSMD = Request.QueryString[PageStrings.QueryKeySmd()];
                        objTermStore = objTaxonomyssion.TermStores[0];
                        string[] smdValues = strSMD.Split(new string[] { PageStrings.SmdSeparator() }, StringSplitOptions.RemoveEmptyEntries);
                        foreach (TermStore objStore in objTaxonomyssion.TermStores)
                        {
                            if (objStore.Id == new Guid(smdValues[0]))
                            {
                                objTermStore = objStore;
                            }
                        }

                        // The group is looked up from the dropdown's value; if that value is not a
                        // Guid, the row's catch logs the failure and writes a failed audit.
                        Group grp = objTermStore.GetGroup(new Guid(ddlTermGroup.SelectedValue));

                        // The term set id comes from the grid's DataKeys, which are filled from
                        // the term set id column bound in Page_Load.
                        string strSetId = SPGridView1.DataKeys[row.RowIndex].Values[PageStrings.ColumnTermSetId()].ToString();
                        objTermSet = objTermStore.GetTermSet(new Guid(strSetId));
                        
                        objTermSet.Name = txtTermName.Text;
                        
                        objTermSet.Description = txtTermDescription.Text;
                       
                       objTermSet.Owner = txtTermOwner.Text;

                       char[] charSeparators = new char[] { ';' };
                       // The stakeholder text is trimmed and split on semicolons, and empty pieces
                       // are dropped.
                       string[] strarraytxtTermStakeholders = txtTermStakeholders.Text.Trim().Split(charSeparators, StringSplitOptions.RemoveEmptyEntries);
                       try
                       {
                           // Each piece is resolved as a login name among the web's users. If this
                           // step throws, the error is logged and a failed audit is written, but
                           // the name, description, flags and commit below still go ahead.
                           Microsoft.SharePoint.SPUserCollection groupUsers = Microsoft.SharePoint.SPContext.Current.Web.AllUsers.GetCollection(strarraytxtTermStakeholders);
                           
                           foreach (Microsoft.SharePoint.SPUser value in groupUsers)
                           {
                               // Stakeholders are only added here; none already on the term set
                               // are removed.
                               objTermSet.AddStakeholder(value.LoginName);
                           }
                       }
                       catch (Exception ex)
                       {
                           global::SPOrganizer.Common.Model.LoggingService.LogError(PageStrings.ErrorEditTermSets(), ex.Message);
                           // A save is audited in three parts: an action entry, an object entry
                           // with the term set and group names, and a details entry.
                           objDORNEMEXServiceApplicationProxy.AddActionEntry(PageStrings.ActionUpdate(), "", Microsoft.SharePoint.SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, PageStrings.AuditTaxonomySaveFailed(), ex.Message);
                           objDORNEMEXServiceApplicationProxy.AddAuditObjectEntry(objTermSet.Name, objTermSet.Group.Name, PageStrings.ActionUpdate(), Microsoft.SharePoint.SPContext.Current.Site.Url);
                           objDORNEMEXServiceApplicationProxy.AddAuditDetailsEntry(PageStrings.ActionUpdate(), "", objTermSet.Name, DateTime.UtcNow, PageStrings.AuditTaxonomySaveFailed(), ex.Message);
                       }

                       if (rdbTermSubmission.SelectedIndex == 0)
                       {
                           objTermSet.IsOpenForTermCreation = false;
                       }
                       else
                       {
                           objTermSet.IsOpenForTermCreation = true;
                       }
                       if (chkTermAvailableTags.Checked == true)
                       {
                           objTermSet.IsAvailableForTagging = true;
                       }
                       else
                       {
                           objTermSet.IsAvailableForTagging = false;
                       }

                       // This commit saves all pending changes in the term store, once for each
                       // selected row, before the success audit is written.
                       objTermStore.CommitAll();
                       objDORNEMEXServiceApplicationProxy.AddActionEntry(PageStrings.ActionUpdate(), "", Microsoft.SharePoint.SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, PageStrings.AuditTaxonomySaveSucceeded(), PageStrings.AuditTaxonomySaveSucceededDetail());
                       objDORNEMEXServiceApplicationProxy.AddAuditObjectEntry(objTermSet.Name, objTermSet.Group.Name, PageStrings.ActionUpdate(), Microsoft.SharePoint.SPContext.Current.Site.Url);
                       objDORNEMEXServiceApplicationProxy.AddAuditDetailsEntry(PageStrings.ActionUpdate(), "", objTermSet.Name, DateTime.UtcNow, PageStrings.AuditTaxonomySaveSucceeded(), PageStrings.AuditTaxonomySaveSucceededDetail());
                        }
                }
                catch (Exception ex)
                {
                    global::SPOrganizer.Common.Model.LoggingService.LogError(PageStrings.ErrorEditTermSets(), ex.Message);
                    // The names are read only when the term set was loaded, so a failure earlier
                    // in the row is audited with empty names.
                    string strFailedSetName = objTermSet != null ? objTermSet.Name : "";
                    string strFailedGroupName = objTermSet != null ? objTermSet.Group.Name : "";
                    objDORNEMEXServiceApplicationProxy.AddActionEntry(PageStrings.ActionUpdate(), "", Microsoft.SharePoint.SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, PageStrings.AuditTaxonomySaveFailed(), ex.Message);
                    objDORNEMEXServiceApplicationProxy.AddAuditObjectEntry(strFailedSetName, strFailedGroupName, PageStrings.ActionUpdate(), Microsoft.SharePoint.SPContext.Current.Site.Url);
                    objDORNEMEXServiceApplicationProxy.AddAuditDetailsEntry(PageStrings.ActionUpdate(), "", strFailedSetName, DateTime.UtcNow, PageStrings.AuditTaxonomySaveFailed(), ex.Message);
                }
            }
            // The message script is registered once, after every row has been handled, whatever
            // the outcome of each row.
            ClientScript.RegisterClientScriptBlock(this.Page.GetType(), PageStrings.ScriptKeyMessage(), PageStrings.ScriptMessage(), true);
            if (isDialogMode())
            {
                // In dialog mode the response is ended by CloseDialog, so the long operation's End
                // with a redirect is not called.
                CloseDialog();
            }
            else
            {
                string sURL = Microsoft.SharePoint.SPContext.Current.Web.Url + PageStrings.UrlTermSetList();
                // Outside a dialog, ending the long operation sends the browser to the term set
                // list under the current web.
                longoperation.End(sURL); 
            }
            };
            // This starts the long operation, which then runs the delegate above.
            SPLongOperation.Begin(objLongOpertation);
        }

        /// <summary>
        /// Pop up check
        /// </summary>    
        private bool isDialogMode()
        {
            // Any non-empty value for the dialog key counts as dialog mode; its content is never
            // looked at.
            string popupStatus = Request.QueryString[PageStrings.QueryKeyIsDlg()];
            return !string.IsNullOrEmpty(popupStatus);
        }

        /// <summary>
        /// Closing popup javascript
        /// </summary>   
        private void CloseDialog()
        {
            string strScript = PageStrings.ScriptCloseDialog();
            // The close script is written and flushed straight to the response, and Response.End
            // stops further processing of the page.
            Context.Response.Write(strScript);
            Context.Response.Flush();
            Context.Response.End(); 
        }


    }
}
