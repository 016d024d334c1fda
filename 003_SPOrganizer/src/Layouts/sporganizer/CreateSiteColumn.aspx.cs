/*
 * Lets a user define a new site column on the current web and optionally attach it to content
 * types. On the first request, Page_Load fills the group dropdown, the content type list boxes,
 * the lookup list dropdown and the lookup column choices from the current web, then builds a
 * managed metadata tree through PopulateTaxTree and the recursive CreateSubTerms. Postback
 * handlers move content types between the source and destination list boxes and refill the lookup
 * columns when another list is picked. The create button runs CreateConnection inside an
 * SPLongOperation: it turns the chosen data type into an IFieldCreation model, calls
 * CreateSiteColumn, writes audit entries through the service proxy and ends by redirecting to the
 * field list page.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.Taxonomy;
using System.IO;
using System.Data;
using SPOrganizer.Common.Model;
using System.Threading;
using SPOrganizer.Properties;
using DORNEMEX.Service;

namespace SPOrganizer.Layouts.sporganizer
{
    using Resources = global::SPOrganizer.Properties.Resources;
    public partial class CreateSiteColumn : SPOLayoutPageBase
    {

        #region Global Variable Declaration. 
        /// <summary>
        /// Taken from SPContext when the page object is constructed, so it is the web of the
        /// current request; nearly every handler and IsValueValid read the web through this field.
        /// </summary>
        SPWeb web = SPContext.Current.Web;
        /// <summary>
        /// Sent as the action-entry payload by the failure path at the end of CreateConnection.
        /// </summary>
        public string Definition;
        public string exception;
        public string ListName;
        public string ListUrl;
        /// <summary>
        /// Reset to false at the start of CreateConnection and set to true only by the data-type
        /// cases that check rdbRequireYes, so Boolean, Lookup, Taxonomy and default columns are
        /// always created as not required.
        /// </summary>
        public bool isrequired = false;
        #endregion

        #region Ribbon Codes

        /// <summary>
        /// Hides the ribbon if the page has been rendered from modal dialog else shows the ribbon.
        /// </summary>
        private void HideRibbonIfModalDialog()
        {
            // Dialog mode is detected from the IsDlg query-string parameter, not from how the page
            // was actually opened.
            if (IsRenderedFromModalDialog())
            {
                SPRibbon ribbon = SPRibbon.GetCurrent(this.Page);
                // GetCurrent can return null on a page without a ribbon, so the guard avoids a
                // null dereference.
                if (ribbon != null)
                {
                    ribbon.CommandUIVisible = false;
                }
            }
        }
        /// <summary>
        /// Additional events on pre render.
        /// </summary>
        /// <param name="e"></param>
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            // Runs in PreRender so that the ribbon is hidden after all postback handlers have run
            // and just before the page renders.
            HideRibbonIfModalDialog();
        }
        #endregion Ribbon Codes

        #region Page Load
        /// <summary>
        /// PageLoad Events
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void Page_Load(object sender, EventArgs e)
        {
            // Filling only on the first request matters: on postbacks the controls keep their
            // items through view state, so filling them again would duplicate entries and undo
            // content type moves made by the add and remove buttons.
            if (!Page.IsPostBack)
            {
                // Group names are collected from AvailableFields, which includes fields visible
                // from parent webs. Contains skips duplicates and the ToLower test drops the
                // custom columns group in any casing. Example: fields in "Base Columns", "Base
                // Columns" and "Custom Columns" produce the single entry "Base Columns".
                var existinggroup = new List<string>();
                //loading groups on full load
                foreach (SPField fld in web.AvailableFields)
                    if (!existinggroup.Contains(fld.Group) && fld.Group.ToLower() != "custom columns")
                        existinggroup.Add(fld.Group);
                drpExistingGroup.DataSource = existinggroup;
                drpExistingGroup.DataBind();



                // The source list box starts with every content type whose group is not "_hidden";
                // the destination box starts empty.
                foreach (SPContentType ct in web.ContentTypes)
                    if (ct.Group != "_hidden")
                        lstSrcCtype.Items.Add(ct.Name);
                //Loading Content Types

                var existingctypes = new List<string>();
                // "all groups" is a sentinel first entry that drpCtypeGrup_OnSelectedIndexChanged
                // compares against by exact text, so both strings must stay identical.
                existingctypes.Add("all groups");
                foreach (SPContentType ct in web.ContentTypes)
                    if (!existingctypes.Contains(ct.Group) && ct.Group != "_hidden")
                        existingctypes.Add(ct.Group);
                drpCtypeGrup.DataSource = existingctypes;
                drpCtypeGrup.DataBind();

                // Only visible, non-application, non-external lists are offered as lookup targets;
                // each is projected to its ID and title.
                var lists = from SPList lst in web.Lists
                            where lst.IsApplicationList == false &&
                            lst.Hidden == false &&
                            lst.BaseTemplate != SPListTemplateType.ExternalList
                            select new { lst.ID, Name = lst.Title };

                drplookuplist.DataSource = lists.ToList();
                drplookuplist.DataMember = "ID";
                // The list ID is the item value and the title is the display text, but the
                // handlers below look lists up by the text.
                drplookuplist.DataValueField = "ID";
                drplookuplist.DataTextField = "Name";


                drplookuplist.DataBind();


                // Uses the first list in the lookup dropdown so the column and additional-field
                // choices are filled on first load. With no list to offer, they stay empty.
                if (drplookuplist.Items.Count > 0)
                {
                    // The list is fetched by its title through the collection's string indexer,
                    // which is why the dropdown text, not the ID value, is used.
                    SPList lookUplist = web.Lists[drplookuplist.Items[0].Text];

                    foreach (SPField field in lookUplist.Fields)
                    {
                        // Standard columns are excluded by their resource-provided titles, as are
                        // hidden columns, columns that enforce unique values, and every listed
                        // field type. What remains (for example single-line text, number or date
                        // columns) becomes a lookup choice. drplookuplist_OnSelectedIndexChanged
                        // repeats this same filter, so both must be changed together.
                        if (field.Title != Resources.comment &&
                            field.Title != Resources.id &&
                            field.Title != Resources.title &&
                            field.Title != Resources.created &&
                            field.Title != Resources.modified &&
                            !field.Hidden &&
                            !field.EnforceUniqueValues &&
                            field.Type != SPFieldType.User &&
                            field.Type != SPFieldType.Invalid &&
                            field.Type != SPFieldType.Lookup &&
                            field.Type != SPFieldType.Note &&
                            field.Type != SPFieldType.Choice &&
                            field.Type != SPFieldType.MultiChoice &&
                            field.Type != SPFieldType.Attachments &&
                            field.Type != SPFieldType.Computed &&
                            field.Type != SPFieldType.Currency &&
                            field.Type != SPFieldType.URL &&
                            field.Type != SPFieldType.Boolean)
                        {
                            // Each qualifying title goes into both controls: the dropdown picks
                            // the target column and the checkbox list offers extra fields to show.
                            drplookupcolumn.Items.Add(field.Title);
                            chklookupadditional.Items.Add(field.Title);
                        }

                    }
                }

                // The metadata tree is built only on the first request; on postbacks its nodes and
                // selection come back from view state.
                PopulateTaxTree();
            }
        }
        #endregion

        #region Event Handlers
        protected void btnCreate_Click(object sender, EventArgs e)
        {
            // Adding CreateConnection to a null delegate yields a delegate with that single
            // method. Begin shows the wait page and runs it, and CreateConnection is responsible
            // for calling End.
            SPLongOperation.BeginOperation onCreate = null;
            onCreate += CreateConnection;

            SPLongOperation.Begin(onCreate);
        }

        protected void rdbGroup_OnCheckedChanged(object sender, EventArgs e)
        {
            // Only one group input is enabled at a time; CreateConnection reads whichever input
            // belongs to the checked radio button.
            if (rdbNewGroup.Checked)
            {
                txtNewGrupName.Enabled = true;
                drpExistingGroup.Enabled = false;
            }
            if (rdbExistingGroup.Checked)
            {
                txtNewGrupName.Enabled = false;
                drpExistingGroup.Enabled = true;
            }
        }
        protected void cusValid_Validate(object sender, ServerValidateEventArgs e)
        {
            // The validator fails when a column with the typed name already exists.
            e.IsValid = IsValueValid;
        }
        public bool IsValueValid
        {
            get
            {
                // The result is true only when no available field has exactly this trimmed title;
                // the comparison is case-sensitive string equality. Example: if "Region" exists,
                // "Region" is rejected but "region" passes. The same query runs again when
                // CreateConnection passes this property to CreateSiteColumn.
                var fldname = txtColumnName.Text.Trim();
                var fld = from SPField @field in web.AvailableFields where @field.Title == fldname select @field.Title;
                if (fld.ToList().Count == 0)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }
        /// <summary>
        /// Method to redirect to a site.
        /// </summary>
        private void RedirectToSite()
        {
            // The script closes the hosting modal dialog. Response.End then stops the request by
            // throwing ThreadAbortException, which CreateConnection's outer catch rethrows instead
            // of treating it as a failure.
            string strScript = "<script type='text/javascript'>" +
                          "window.frameElement.commonModalDialogClose(1, 1);" +
                          "</script>";

            Context.Response.Write(strScript);
            Context.Response.Flush();
            Context.Response.End();
        }
        /// <summary>
        /// Method to check whether the modal dialog has been opened.
        /// </summary>
        /// <returns></returns>
        private bool IsRenderedFromModalDialog()
        {
            string QureyStringValue = Request.QueryString["IsDlg"];
            // Any non-empty IsDlg value counts as dialog mode, for example "1" or "0".
            return (!string.IsNullOrEmpty(QureyStringValue));
        }
        #endregion
        protected void drpCtypeGrup_OnSelectedIndexChanged(object sender, EventArgs e)
        {
            // The source list is rebuilt from scratch for the chosen group. Names already in the
            // destination box are skipped so that content types the user has added do not appear
            // on both sides.
            lstSrcCtype.Items.Clear();
            // The sentinel entry lists every non-hidden content type regardless of group.
            if (drpCtypeGrup.SelectedItem.Text == "all groups")
            {
                foreach (SPContentType ct in web.ContentTypes)
                {
                    var cextsts = lstDstCtypes.Items.FindByText(ct.Name);
                    if (ct.Group != "_hidden" && cextsts == null)
                    {
                        lstSrcCtype.Items.Add(ct.Name);
                    }
                }
            }
            else
            {
                foreach (SPContentType ct in web.ContentTypes)
                {
                    var cextsts = lstDstCtypes.Items.FindByText(ct.Name);
                    // The match is on exact group text, so only content types of the selected
                    // group are listed.
                    if (ct.Group == drpCtypeGrup.SelectedItem.Text && ct.Group != "_hidden" && cextsts == null)
                    {
                        lstSrcCtype.Items.Add(ct.Name);
                    }
                }
            }


        }

        protected void btnAddCtype_Click(object sender, EventArgs e)
        {
            // Texts are gathered first and removed in a second loop, because removing items while
            // walking the selected indices would shift the positions of the items still to be
            // read.
            var selectedindices = lstSrcCtype.GetSelectedIndices();
            var itemstext = new List<string>();
            foreach (var Indice in selectedindices)
            {
                lstDstCtypes.Items.Add(lstSrcCtype.Items[Indice].Text);
                itemstext.Add(lstSrcCtype.Items[Indice].Text);
            }

            foreach (var txt in itemstext)
            {
                // Remove by text drops the item with that text from the source box, so each moved
                // content type ends up in exactly one box.
                lstSrcCtype.Items.Remove(txt);
            }
        }

        protected void btnRemoveCtype_Click(object sender, EventArgs e)
        {
            // Texts are copied before any removal for the same index-shifting reason as in
            // btnAddCtype_Click.
            var selectedindices = lstDstCtypes.GetSelectedIndices();
            var itemstext = new List<string>();
            foreach (var Indice in selectedindices)
            {
                itemstext.Add(lstDstCtypes.Items[Indice].Text);
            }
            foreach (var txt in itemstext)
            {
                // A returned item is added back to the source box only if that name is not already
                // there, which prevents duplicates. It is added whatever group filter is currently
                // selected.
                var item = lstSrcCtype.Items.FindByText(txt);
                if (item == null)
                {
                    lstSrcCtype.Items.Add(txt);
                }
                lstDstCtypes.Items.Remove(txt);
            }
        }

        protected void drplookuplist_OnSelectedIndexChanged(object sender, EventArgs e)
        {
            // Both controls are cleared before refilling; otherwise columns from the previously
            // selected list would accumulate.
            drplookupcolumn.Items.Clear();
            chklookupadditional.Items.Clear();
            // As on first load, the list is looked up by its title rather than by the ID stored as
            // the item value.
            SPList lookUplist = web.Lists[drplookuplist.SelectedItem.Text];
            foreach (SPField field in lookUplist.Fields)
            {
                if (field.Title != Resources.comment && field.Title != Resources.id && field.Title != Resources.title && field.Title != Resources.created &&
                    field.Title != Resources.modified && !field.Hidden && !field.EnforceUniqueValues && field.Type != SPFieldType.User && field.Type != SPFieldType.Invalid
                    && field.Type != SPFieldType.Lookup && field.Type != SPFieldType.Note
                    && field.Type != SPFieldType.Choice && field.Type != SPFieldType.MultiChoice && field.Type != SPFieldType.Attachments && field.Type != SPFieldType.Computed
            && field.Type != SPFieldType.Currency && field.Type != SPFieldType.URL && field.Type != SPFieldType.Boolean)
                {
                    drplookupcolumn.Items.Add(field.Title);
                    chklookupadditional.Items.Add(field.Title);
                }
            }

        }
        /// <summary>
        /// Method to populate metadata tree
        /// </summary>
        public void PopulateTaxTree()
        {
            // Any failure is caught and logged, so the page still renders with whatever nodes were
            // added before the error.
            try
            {


                // ExpandDepth 0 renders the tree fully collapsed at the term store level.
                TreeView1.ExpandDepth = 0;
                TreeView1.HoverNodeStyle.Font.Bold = true;
                TreeView1.HoverNodeStyle.Font.Underline = false;
                TreeView1.CollapseImageUrl = "../../_layouts/sporganizer/Nav_Down.gif";
                TreeView1.ExpandImageUrl = "../../_layouts/sporganizer/Nav_Right.gif";
                // The session is opened for the current site collection, and every term store it
                // exposes becomes a root node.
                TaxonomySession session = new TaxonomySession(SPContext.Current.Site);
                //Get all the term stores that are available with the Metadata Service Application
                TermStoreCollection termStores = session.TermStores;
                // The tree levels are term store (depth 0), group (1), term set (2), top-level
                // term (3) and deeper terms below. Every node value is the object's Id as a GUID
                // string, so the ValuePath that CreateConnection reads is a chain of these GUIDs.
                foreach (TermStore termStore in termStores)
                {
                    //foreach term store
                    TreeNode tsParentNode = new TreeNode(termStore.Name);
                    tsParentNode.Text = termStore.Name;
                    tsParentNode.Value = termStore.Id.ToString();
                    TreeView1.Nodes.Add(tsParentNode);
                    tsParentNode.ImageUrl = "../../_layouts/sporganizer/MMD_Closed.gif";
                    foreach (Group group in termStore.Groups)
                    {
                        //foreach group
                        if (!group.IsSystemGroup && !group.IsSiteCollectionGroup)
                        {
                            TreeNode groupParentNode = new TreeNode(group.Name);
                            groupParentNode.Text = group.Name;
                            groupParentNode.Value = group.Id.ToString();
                            tsParentNode.ChildNodes.Add(groupParentNode);
                            groupParentNode.ImageUrl = "../../_layouts/sporganizer/MMD_UnLocked.gif";
                            foreach (TermSet termset in group.TermSets)
                            {
                                //foreach termset
                                if (termset.Terms.Count != 0)
                                {
                                    TreeNode termsetParentNode = new TreeNode(termset.Name);
                                    termsetParentNode.Text = termset.Name;
                                    termsetParentNode.Value = termset.Id.ToString();
                                    groupParentNode.ChildNodes.Add(termsetParentNode);
                                    termsetParentNode.ImageUrl = "../../_layouts/sporganizer/MMD_Unlocked2.gif";
                                    foreach (Term term in termset.Terms)
                                    {
                                        //foreach parent term
                                        TreeNode termParentNode = new TreeNode(term.Name);
                                        termParentNode.Text = term.Name;
                                        termParentNode.Value = term.Id.ToString();
                                        termsetParentNode.ChildNodes.Add(termParentNode);
                                        // Reused terms get a separate icon, so they can be told
                                        // apart in the tree.
                                        if (term.IsReused) termParentNode.ImageUrl = "../../_layouts/sporganizer/ReusedLink.gif";
                                        else termParentNode.ImageUrl = "../../_layouts/sporganizer/MMD_Lock.gif";
                                        if (term.Terms.Count != 0)
                                        {
                                            foreach (Term subterm in term.Terms)
                                            {
                                                //foreach child term
                                                TreeNode childNode = new TreeNode(subterm.Name);
                                                childNode.Text = subterm.Name;
                                                childNode.Value = subterm.Id.ToString();
                                                termParentNode.ChildNodes.Add(childNode);
                                                if (subterm.IsReused) childNode.ImageUrl = "../../_layouts/sporganizer/ReusedLink.gif";
                                                else childNode.ImageUrl = "../../_layouts/sporganizer/MMD_Lock.gif";
                                                // CreateSubTerms adds the grandchildren and
                                                // everything below them for this child term.
                                                CreateSubTerms(subterm, childNode);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        //foreach sitecollection termset
                        if (group.IsSiteCollectionGroup)
                        {
                            // A site collection group is listed only when this site's ID is among
                            // its access IDs, so local term groups of other site collections stay
                            // hidden.
                            if (group.SiteCollectionAccessIds.Contains(SPContext.Current.Site.ID))
                            {
                                TreeNode groupParentNode = new TreeNode(group.Name);
                                groupParentNode.Text = group.Name;
                                groupParentNode.Value = group.Id.ToString();
                                tsParentNode.ChildNodes.Add(groupParentNode);
                                groupParentNode.ImageUrl = "../../_layouts/sporganizer/MMD_UnLocked.gif";
                                foreach (TermSet termset in group.TermSets)
                                {
                                    //foreach termset
                                    if (termset.Terms.Count != 0)
                                    {
                                        TreeNode termsetParentNode = new TreeNode(termset.Name);
                                        termsetParentNode.Text = termset.Name;
                                        termsetParentNode.Value = termset.Id.ToString();
                                        groupParentNode.ChildNodes.Add(termsetParentNode);
                                        // This branch repeats the ordinary group branch, apart
                                        // from the term set icon.
                                        termsetParentNode.ImageUrl = "../../_layouts/sporganizer/MMD_Unlocked1.gif";
                                        foreach (Term term in termset.Terms)
                                        {
                                            //foreach parent term
                                            TreeNode termParentNode = new TreeNode(term.Name);
                                            termParentNode.Text = term.Name;
                                            termParentNode.Value = term.Id.ToString();
                                            termsetParentNode.ChildNodes.Add(termParentNode);
                                            if (term.IsReused) termParentNode.ImageUrl = "../../_layouts/sporganizer/ReusedLink.gif";
                                            else termParentNode.ImageUrl = "../../_layouts/sporganizer/MMD_Lock.gif";
                                            if (term.Terms.Count != 0)
                                            {
                                                foreach (Term subterm in term.Terms)
                                                {
                                                    //foreach child term
                                                    TreeNode childNode = new TreeNode(subterm.Name);
                                                    childNode.Text = subterm.Name;
                                                    childNode.Value = subterm.Id.ToString();
                                                    termParentNode.ChildNodes.Add(childNode);
                                                    if (subterm.IsReused) childNode.ImageUrl = "../../_layouts/sporganizer/ReusedLink.gif";
                                                    else childNode.ImageUrl = "../../_layouts/sporganizer/MMD_Lock.gif";
                                                    CreateSubTerms(subterm, childNode);
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Only the exception message is logged; the stack trace is not passed on.
                LoggingService.LogError(Resources.PopulateTaxTree,
                    ex.Message);
            }
        }
        /// <summary>
        /// Method to recursively add terms into tree
        /// </summary>
        /// <param name="term"></param>
        /// <param name="treeNode"></param>
        public void CreateSubTerms(Term term, TreeNode treeNode)
        {
            // Recursion depth follows the depth of the term hierarchy. Unlike the two levels built
            // in PopulateTaxTree, these nodes always get the lock icon, even for reused terms.
            if (term.Terms.Count != 0)
            {
                foreach (Term subterm in term.Terms)
                {


                    //foreach child term
                    TreeNode childNode = new TreeNode(subterm.Name);
                    childNode.Text = subterm.Name;
                    childNode.Value = subterm.Id.ToString();
                    treeNode.ChildNodes.Add(childNode);
                    childNode.ImageUrl = "../../_layouts/sporganizer/MMD_Lock.gif";
                    if (subterm.Terms.Count != 0)
                    {
                        // The recursion stops at terms without children, because the Count check
                        // skips the call.
                        CreateSubTerms(subterm, childNode);
                    }
                }
            }
        }

        #region PremiumCode

        /// <summary>
        /// Runs inside the long operation and reads the values the user posted in the page's
        /// controls. Each path ends at longOperation.End at the bottom, except the dialog path,
        /// which ends the response itself.
        /// </summary>
        private void CreateConnection(SPLongOperation longOperation)
        {
            try
            {
                #region Site Column Details

                // The selected item's value drives the switch below and later becomes the model's
                // TypeAsString.
                var selectedFieldDataType = rdbDataTypes.SelectedItem;

                var fielddescription = txtDescription.Text;
                // Reset first, because the field keeps whatever value it was given earlier.
                isrequired = false;
                var fieldDisplayName = txtColumnName.Text.Trim();

                #endregion

                #region Site Column Type differentiation and

                IFieldCreation fieldCreationModel;

                switch (selectedFieldDataType.Value)
                {
                    case "Text":
                        // An empty box gives 255. Otherwise the text is parsed, for example "100"
                        // gives 100. Non-numeric text makes int.Parse throw, and the outer catch
                        // then logs it and records a failure audit.
                        var maxCharacter = string.IsNullOrEmpty(txtsingleMaxCharacter.Text.Trim()) ? 255 : int.Parse(txtsingleMaxCharacter.Text.Trim());
                        var txtDefaultValue = txtTextDefaultValue.Text;

                        fieldCreationModel = new TextFieldCreation
                        {
                            DefaultValue = txtTextDefaultValue.Text,
                            MaxLength = maxCharacter
                        };
                        if (rdbRequireYes.Checked) isrequired = true;
                        break;
                    case "Note":
                        // An empty row-limit box falls back to 6 lines, the box's own default.
                        var maxAvgLineLimit = string.IsNullOrEmpty(txtMultilinelimit.Text.Trim()) ? 6 : int.Parse(txtMultilinelimit.Text.Trim());
                        // Multi-line columns are always created without a default value.
                        fieldCreationModel = new MultiLineFieldCreation
                        {
                            DefaultValue = string.Empty,
                            MaxRowLimit = maxAvgLineLimit
                        };
                        if (rdbRequireYes.Checked) isrequired = true;
                        break;
                    case "Choice":
                        // The hidden field holds one choice per line. Splitting on both CR and LF
                        // with RemoveEmptyEntries keeps CRLF pairs and blank lines from producing
                        // empty choices, and each piece is then trimmed. Example: "Red\r\n Blue
                        // \r\n\r\nGreen" gives Red, Blue and Green.
                        var choices = hidChoiceFieldChoices.Value.Trim();
                        var choiceArray = choices.Split(new[] { '\n', '\r' }, StringSplitOptions.RemoveEmptyEntries);
                        var tempChoiceList = choiceArray.Select(ch => ch.Trim());
                        var choiceType = 0;
                        var selectedChoiceType = rdblistchodisplaytype.SelectedItem;
                        var isMultiChoice = false;
                        // Dropdown and radio map to ChoiceType 0 or 1 as single-choice. Any
                        // other display value, such as checkboxes, keeps ChoiceType 0 but is
                        // marked multi-choice.
                        if (string.Equals(selectedChoiceType.Value, "Dropdown", StringComparison.InvariantCultureIgnoreCase)) choiceType = 0;
                        else if (string.Equals(selectedChoiceType.Value, "RadioButtons", StringComparison.InvariantCultureIgnoreCase)) choiceType = 1;
                        else
                        {
                            choiceType = 0;
                            isMultiChoice = true;
                        }
                        // The choices are materialized into an array here, so the split and trim
                        // happen once.
                        fieldCreationModel = new ChoiceFieldCreation
                        {
                            Choices = tempChoiceList.ToArray(),
                            ChoiceType = choiceType,
                            DefaultValue = txtChoiceDefaultValue.Text.Trim(),
                            IsMultiChoiceField = isMultiChoice
                        };
                        if (rdbRequireYes.Checked) isrequired = true;
                        break;
                    case "Number":
                        // Empty min or max bounds become long.MinValue or long.MaxValue, meaning
                        // unbounded. An empty default takes min; with no min there is no default.
                        var min = string.IsNullOrEmpty(txtMin.Text.Trim()) ? long.MinValue : long.Parse(txtMin.Text.Trim());
                        var max = string.IsNullOrEmpty(txtMax.Text.Trim()) ? long.MaxValue : long.Parse(txtMax.Text.Trim());
                        // Example: min "5" with an empty default gives a default of 5; min and
                        // default both empty give null; a default of "7.5" gives 7.5 whatever min
                        // is. Bound or default texts that are not numeric throw and go to the
                        // outer catch.
                        var defaultValue = string.IsNullOrEmpty(txtNumDefaultValue.Text.Trim()) ? (min == long.MinValue ? (double?)null : min) : double.Parse(txtNumDefaultValue.Text.Trim());
                        var decimalvalue = drpdownDecimal.SelectedItem;
                        var decimalCountValue = SPNumberFormatTypes.NoDecimal;
                        // "Auto" maps to automatic decimals. Any other dropdown value is parsed as
                        // an integer and cast straight to the enum, so those values must be
                        // numeric enum values; for example "2" becomes (SPNumberFormatTypes)2.
                        if (string.Equals(decimalvalue.Value, "Auto", StringComparison.InvariantCultureIgnoreCase))
                        {
                            decimalCountValue = SPNumberFormatTypes.Automatic;
                        }
                        else
                        {
                            decimalCountValue = (SPNumberFormatTypes)int.Parse(decimalvalue.Value);
                        }
                        fieldCreationModel = new NumberFieldCreattion
                        {
                            DefaultValue = defaultValue,
                            MaxValue = max,
                            MinValue = min,
                            NumberFormatType = decimalCountValue
                        };
                        if (rdbRequireYes.Checked) isrequired = true;
                        break;
                    case "Boolean":

                        // The yes/no default comes from the dropdown value. TypeAsString is set
                        // here and set again to the same value in the common block below.
                        fieldCreationModel = new BooleanFieldCreation()
                        {
                            TypeAsString = selectedFieldDataType.Value,
                            DefaultValue = drpyesno.SelectedItem.Value
                        };

                        break;
                    case "DateTime":

                        // An empty default date leaves the column without a default.
                        var defaultdate = string.IsNullOrEmpty(txtDateDefaultValue.Text.Trim())
                                            ? (System.DateTime?)null
                                            : System.DateTime.Parse(txtDateDefaultValue.Text.Trim());
                        fieldCreationModel = new DateTimeFieldCreation
                        {
                            DefaultValue = defaultdate,
                            IsDateOnly = rdbDateOnly.Checked
                        };
                        if (rdbRequireYes.Checked) isrequired = true;
                        break;
                    case "User":

                        // The user column's multi-value, people-only and shown-field settings come
                        // straight from the form.
                        fieldCreationModel = new UserFieldCreation()
                        {
                            AllowMultipleValues = rdbMultiUserYes.Checked,
                            UserSelectionMode = rdbUserPeopleOnly.Checked,
                            SHowField = drpShowField.SelectedItem.Value
                        };
                        if (rdbRequireYes.Checked) isrequired = true;
                        break;
                    case "Lookup":
                        // This local web applies only inside this case and hides the page-level
                        // field of the same name.
                        SPWeb web = SPContext.Current.Web;
                        SPList lookUplist = web.Lists[drplookuplist.SelectedItem.Text];
                        // Every checked additional field is collected by its display title.
                        var additionallookupchexked = from ListItem item in chklookupadditional.Items where item.Selected select item;
                        List<String> lookupadditional = new List<string>();
                        if (additionallookupchexked != null)
                            foreach (ListItem item in additionallookupchexked)
                            {
                                lookupadditional.Add(item.Text);
                            }
                        // The target column is passed by its internal name, resolved from its
                        // title, while the additional fields are passed as titles.
                        fieldCreationModel = new LookupFieldCreation()
                        {
                            lookupListId = lookUplist.ID,
                            AllowMultipleValues = chklookupMulti.Checked,
                            lookupField = lookUplist.Fields[drplookupcolumn.SelectedItem.Text].InternalName,
                            lookupAdditionalFields = lookupadditional
                        };

                        break;
                    case "Taxonomy":
                        // The selected node's GUID, depth and value path describe the chosen term
                        // set or term. With no node selected, or with a root term store node
                        // selected (it has no parent), these reads throw and the outer catch
                        // records a failure.
                        fieldCreationModel = new TaxonomyFieldCreation
                        {
                            selectedtaxTermset = TreeView1.SelectedNode.Value,
                            taxTreeDepth = TreeView1.SelectedNode.Depth,
                            taxTreeValuePath = TreeView1.SelectedNode.ValuePath,
                            taxAllowMultipleValues = chkTaxMulValues.Checked,
                            taxtreeparenttext = TreeView1.SelectedNode.Parent.Text
                        };
                        break;
                    default:
                        // Any other data type value gets a plain FieldCreation, filled only with
                        // the common settings below.
                        fieldCreationModel = new FieldCreation();
                        break;
                }
                #endregion

                #region Create Site Column Code

                if (fieldCreationModel != null)
                {
                    // The common settings are applied after the type-specific ones, so
                    // TypeAsString always ends up as the selected data type value.
                    fieldCreationModel.IsRequired = isrequired;
                    fieldCreationModel.Description = fielddescription;
                    fieldCreationModel.DisplayName = fieldDisplayName;
                    fieldCreationModel.TypeAsString = selectedFieldDataType.Value;
                    fieldCreationModel.IsEnforceUnique = false;
                    fieldCreationModel.HasCreateFieldAlreadyExists = false;
                    var existinggroup = string.Empty;
                    try
                    {
                        // The group comes from the dropdown or the new-name box, whichever radio
                        // button is checked; a blank new name is passed on as is.
                        if (rdbExistingGroup.Checked)
                        {
                            existinggroup = drpExistingGroup.SelectedItem.Text;
                        }
                        else
                        {
                            existinggroup = txtNewGrupName.Text.Trim();
                        }
                        // The availability of the name is evaluated again at this point and passed
                        // along with the group.
                        fieldCreationModel.CreateSiteColumn(existinggroup, IsValueValid);
                    }
                    catch (System.TimeoutException)
                    {
                        // On a timeout the page redirects to the field list without ending the
                        // response, so the audit code below still runs.
                        Response.Redirect(Resources.FieldList, false);
                    }
                    catch (ThreadAbortException timexception)
                    {
                        // At the end of this catch block the runtime raises ThreadAbortException
                        // again, so it still reaches the outer catch, which rethrows it.
                        LoggingService.LogError(Resources.CmdCreateclick, timexception.Message);
                    }

                    catch (Exception ex)
                    {
                        // Logged here and rethrown, so the outer catch logs the same error again
                        // and writes the failure audit.
                        LoggingService.LogError(Resources.CmdCreateclick, ex.Message);
                        throw;
                    }
                }
                // A failed CreateSiteColumn goes on to the outer catch, so the audit and
                // AddNewColumn calls below run only for a created column (or after a timeout).
                var siosvcproxy = DORNEMEXServiceClient.GetProxy();
                //Added for Audit Trail
                System.IO.StringWriter writer = new StringWriter();
                // The success audit payload is a one-row table with the web and the column name,
                // serialized to XML.
                DataTable dt = new DataTable("Connection");
                dt.Columns.Add("Web");
                dt.Columns.Add("ColName");
                DataRow dr = dt.NewRow();
                dr["Web"] = SPContext.Current.Web;
                dr["ColName"] = fieldDisplayName;
                dt.Rows.Add(dr);
                dt.WriteXml(writer);
                var xmlstrng = writer.ToString();
                // The audit calls and AddNewColumn happen only when at least one content type was
                // chosen. With none, the column is created but nothing is audited or sent to the
                // service.
                if (lstDstCtypes.Items.Count != 0)
                {
                    var ctypetext = new List<string>();
                    foreach (ListItem item in lstDstCtypes.Items)
                    {
                        ctypetext.Add(item.Text);
                    }
                    var istrue = true;
                    // The text is compared to the radio item's display text, so renaming that item
                    // in the markup changes the value sent. "Update List & Content Types" sends
                    // true; any other choice sends false.
                    if (rdbInheritance.SelectedItem.Text != "Update List & Content Types")
                    {
                        istrue = false;
                    }
                    else
                    {
                        istrue = true;
                    }

                    siosvcproxy.AddActionEntry("Connection", xmlstrng, SPContext.Current.Web.CurrentUser.LoginName, System.DateTime.UtcNow, "No Error", "CreateSiteColumn");
                    siosvcproxy.AddAuditObjectEntry(fieldDisplayName, web.Title, "Site Column", web.Url);
                    siosvcproxy.AddAuditDetailsEntry(fieldDisplayName, "", "", System.DateTime.UtcNow, "No Error", "CreateSiteColumn");
                    // The service gets the site and web IDs, the user's login, every content type
                    // name in the destination box, the trimmed column name and the inheritance
                    // flag.
                    siosvcproxy.AddNewColumn(SPContext.Current.Site.ID, SPContext.Current.Web.ID, SPContext.Current.Web.CurrentUser.LoginName, ctypetext, txtColumnName.Text.Trim(), istrue);
                }
                // The close-dialog script is registered on the page, but the dialog case is still
                // closed explicitly by RedirectToSite below.
                Page.ClientScript.RegisterClientScriptBlock(this.Page.GetType(), "onClosingMenu", "SP.UI.ModalDialog.commonModalDialogClose(1);", true);


                #endregion
                // In dialog mode, RedirectToSite ends the response by throwing
                // ThreadAbortException, so longOperation.End below is never reached on that path.
                if (IsRenderedFromModalDialog())
                {
                    RedirectToSite();
                    return;
                }
            }
            catch (ThreadAbortException)
            {
                // Rethrown so that a deliberate end of the response is not logged or audited as a
                // failed creation.
                throw;
            }
            catch (Exception fieldexception)
            {
                // The failure audit uses the operation name "SiteColumn" instead of
                // "CreateSiteColumn" and stores the exception message where the success path
                // writes "No Error".
                var siosvcproxy = DORNEMEXServiceClient.GetProxy();
                LoggingService.LogError(Resources.CmdCreateclick, fieldexception.Message);
                siosvcproxy.AddActionEntry("Connection", Definition, SPContext.Current.Web.CurrentUser.LoginName, System.DateTime.UtcNow, fieldexception.Message, "SiteColumn");
                siosvcproxy.AddAuditObjectEntry(txtColumnName.Text.Trim(), web.Title, "Site Column", web.Url);
                siosvcproxy.AddAuditDetailsEntry(txtColumnName.Text.Trim(), "", "", System.DateTime.UtcNow, fieldexception.Message, "SiteColumn");
            }
            // Reached after success outside a dialog and after any handled failure; it redirects
            // to the field list page, resolved relative to the layouts folder.
            longOperation.End(Resources.FieldList, SPRedirectFlags.CheckUrl | SPRedirectFlags.RelativeToLayoutsPage, Context, "");
        }



        #endregion PremiumCode
    }
}
