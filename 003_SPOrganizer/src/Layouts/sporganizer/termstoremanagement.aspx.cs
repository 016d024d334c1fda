/*
 * Backs a SharePoint layouts page that shows the site's managed metadata term stores as a tree and
 * lets a user list, delete, copy, move and export groups, term sets and terms. The first request
 * checks the license state, builds the tree and fills the group grid for the first store.
 * Selecting a node fills one of three grids according to the node's depth. Copy and Move only
 * store the checked rows and the action in ViewState. Paste reads that state back and rebuilds the
 * items under the node selected now, deleting the sources for Move. Most steps catch their own
 * exceptions, log them and write action, object and detail audit entries through the service
 * proxy.
 */
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.Taxonomy;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.WebControls;
using DORNEMEX.Service;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Text;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI;
using ZalvaVik;
using SPOrganizer.Common.Model;
namespace SPOrganizer.Layouts.sporganizer
{
    /// <summary>
    /// Every handler finds taxonomy objects the same way. It creates a TaxonomySession for the
    /// current site collection, scans its TermStores for the Guid held in a tree node's Value, then
    /// walks down by Guid. Because each node's Value is an object Id, a node's ValuePath split on
    /// '/' gives the store, group, term set and term Ids in that order. Depth 0 is a store, 1 a
    /// group, 2 a term set, and 3 or more a term.
    /// </summary>
    public class termstoremanagement : SPOLayoutPageBase
    {
        /// <summary>
        /// Control fields bound to the page markup. The code below uses the license bar and its
        /// link, the tree, the three grids (groups, term sets, terms) and the empty-grid literal.
        /// The grids need checkbox templates and a TaggingID data key, because the delete, copy and
        /// move handlers read both.
        /// </summary>
        protected global::System.Web.UI.UserControl lictbar;
        protected global::Microsoft.SharePoint.WebControls.SPLinkButton licenseHyperLinkButton;
        protected global::System.Web.UI.UserControl ToolBar1;
        protected global::System.Web.UI.WebControls.Label lblPageTitle;
        protected global::System.Web.UI.WebControls.ImageButton ImageButton1;
        protected global::System.Web.UI.UserControl tldTermStore;
        protected global::Microsoft.SharePoint.WebControls.SPLinkButton lnkCreateTerm;
        protected global::Microsoft.SharePoint.WebControls.SPLinkButton lnkEditTerm;
        protected global::Microsoft.SharePoint.WebControls.SPLinkButton lnkExportTerm;
        protected global::Microsoft.SharePoint.WebControls.SPLinkButton lnkImportTerm;
        protected global::System.Web.UI.WebControls.Panel BulkPanel;
        protected global::System.Web.UI.UserControl fldsection;
        protected global::System.Web.UI.WebControls.TreeView TreeView1;
        protected global::System.Web.UI.UserControl ColumnNamesControl;
        protected global::Microsoft.SharePoint.WebControls.SPGridView SPGridView1;
        protected global::Microsoft.SharePoint.WebControls.SPGridView SPGridView2;
        protected global::Microsoft.SharePoint.WebControls.SPGridView SPGridView3;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral emptygridview;
        protected global::System.Web.UI.UserControl btnUpdateSection;
        protected global::System.Web.UI.WebControls.Button btnCopy;
        protected global::System.Web.UI.WebControls.Button btnMove;
        protected global::System.Web.UI.WebControls.Button btnPaste;
        protected global::System.Web.UI.WebControls.Button btnDelete;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral1;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral pEncodedLiteral1;
        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow1;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral pEncodedLiteral2;
        protected global::Microsoft.SharePoint.WebControls.ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow2;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral2;

        /// <summary>
        /// The group paste fills srcgrupname, taxstorename and deststorename before copying each
        /// group. If a later step fails, the paste catch block can still name the group and both
        /// stores in its error audit entries. deststorename starts as an empty string; the other
        /// two stay null until the first group is processed.
        /// </summary>
        public string srcgrupname;
        public string deststorename = string.Empty;
        public string taxstorename;

        /// <summary>
        /// Holds a proxy from GetProxy from the moment the page object is built. Most handlers
        /// reassign it with a fresh GetProxy call before they write audit entries. The Move handler
        /// and the paste helpers use whatever proxy the field holds at that point.
        /// </summary>
        DORNEMEXServiceApplicationProxy cs = DORNEMEXServiceClient.GetProxy();

        /// <summary>
        /// Backing field for action. A new page object is created for every postback, so this field
        /// does not survive from the Copy or Move click to the Paste click. The value travels in
        /// ViewState["Action"] instead, and Paste reads it back into this property.
        /// </summary>
        OrganizeAction ct;
        public OrganizeAction action
        {
            get
            {
                return ct;
            }
            set
            {
                ct = value;
            }
        }
        /// <summary>
        /// Backing field for selectedCount, the number of grid rows checked at the last Copy or
        /// Move click. popDialogue writes it into the dialog URL, and ViewState["SelectedCount"]
        /// carries it to Paste, which refuses to run when it is zero or missing.
        /// </summary>
        int cu;

        public int selectedCount
        {
            get { return cu; }
            set { cu = value; }
        }

        /// <summary>
        /// Set by the Copy or Move button. Paste builds copies in both cases; only Move then
        /// deletes the source objects, and only after their copies and the success audit entries
        /// have been made.
        /// </summary>
        public enum OrganizeAction
        {
            Copy,
            Move
        }

        /// <summary>
        /// Runs the license checks and the initial fill of the tree and grid only on the first
        /// request. On postbacks, such as a node selection or a button click, the tree and grids
        /// are rebuilt from their view state rather than from the term store. A change made
        /// elsewhere therefore shows only after the redirect that ends each long operation.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            if (!Page.IsPostBack)
            {
                Fennodex_LicWebEvaluation evblic = new Fennodex_LicWebEvaluation();
                EvalChecker objEvals = new EvalChecker();
                bool IsCorrupted = objEvals.CheckEval(false, false);
                // An expired evaluation sends the user to the registration page before any
                // taxonomy data is read. The remaining checks below run in order, so several of
                // them can apply to the same request.
                if (Product.EvalType == Product.EvalTypeEnum.Expired)
                {
                    SPUtility.Redirect("sporganizer/registration.aspx", SPRedirectFlags.RelativeToLayoutsPage, Context);
                }
                if (Product.EvalType == Product.EvalTypeEnum.Eval)
                {
                    // The link text joins the day and the trial length as strings. For example,
                    // values 5 and 30 give "Editor License Expires in 5 day(s),  (30 trial days)",
                    // with two spaces because ", " is followed directly by " (". The link points
                    // at the registration page under the current web's URL.
                    licenseHyperLinkButton.Text = "Editor License Expires in " + evblic.GetNthDay() + " day(s), " + " (" + evblic.GetTotalPeriod() + " trial days)";
                    licenseHyperLinkButton.NavigateUrl = SPContext.Current.Web.Url + "/_layouts/sporganizer/registration.aspx";
                    DORNEMEXServiceApplicationProxy Obj = DORNEMEXServiceClient.GetProxy();
                    // The license details list is read by position, so it must hold at least five
                    // entries. Entry 4 must equal the current site collection URL exactly, as an
                    // ordinal, case-sensitive comparison. Otherwise, or when the entry is "NA",
                    // the user is redirected to registration.
                    List<string> licenceArray = Obj.LicenseDetails();
                    string EditionUrl = licenceArray[4];
                    if (!string.Equals(SPContext.Current.Site.Url, EditionUrl))
                    {
                        SPUtility.Redirect("sporganizer/registration.aspx", SPRedirectFlags.RelativeToLayoutsPage, Context);
                    }
                    if (string.Equals(EditionUrl, "NA"))
                    {
                        SPUtility.Redirect("sporganizer/registration.aspx", SPRedirectFlags.RelativeToLayoutsPage, Context);
                    }
                }
                // An NFR license shows the same countdown text but skips the site collection URL
                // check used for evaluation licenses.
                if (Product.EvalType == Product.EvalTypeEnum.NFRLicense)
                {
                    licenseHyperLinkButton.Text = "Editor License Expires in " + evblic.GetNthDay() + " day(s), " + " (" + evblic.GetTotalPeriod() + " trial days)";
                }

                // When the license type is "NA" or "Expired", both the license bar and its link
                // are hidden, so no countdown is shown.
                if (Product.LicenseType == "NA" || Product.LicenseType == "Expired")
                {
                    lictbar.Visible = false;
                    licenseHyperLinkButton.Visible = false;
                }
                // A consulting license only redirects to registration once its evaluation period
                // is over; otherwise the page loads normally without changing the license link.
                if (Product.EvalType == Product.EvalTypeEnum.Consulting)
                {
                    if (Product.isEvalPeriodExpired)
                    {
                        SPUtility.Redirect("sporganizer/registration.aspx", SPRedirectFlags.RelativeToLayoutsPage, Context);
                    }
                }

                // The order matters: pageloadpopulate selects TreeView1.Nodes[0] and parses its
                // Value, so the tree must be filled first. With no term stores that index throws,
                // and the catch in pageloadpopulate only logs it, leaving the grid empty.
                PopulateTaxTree();

                pageloadpopulate();
            }
        }

        /// <summary>
        /// Builds the tree one store at a time, adding term stores, their groups, term sets and
        /// terms, with each node's Value set to the object's Guid. Groups appear when they are
        /// neither system nor site-collection groups, or when they are site-collection groups that
        /// grant access to this site collection. Nested try blocks at each level mean a failing
        /// term, term set or group is logged and skipped while its siblings still load.
        /// </summary>
        public void PopulateTaxTree()
        {
            //Fetch the root node(s)
            try
            {
                // The field is refreshed here because every catch block below writes audit entries
                // through it.
                cs = DORNEMEXServiceClient.GetProxy();
                // ExpandDepth 1 renders stores with their group level expanded and everything
                // deeper collapsed on the first load. The plus and minus images replace the
                // default expand and collapse icons.
                TreeView1.ExpandDepth = 1;
                TreeView1.HoverNodeStyle.Font.Bold = true;
                TreeView1.HoverNodeStyle.Font.Underline = false;
                TreeView1.CollapseImageUrl = "/_layouts/images/sporganizer/minus.gif";
                TreeView1.ExpandImageUrl = "/_layouts/images/sporganizer/plus.gif";

                // The session is bound to the current site collection. The stores it returns are
                // the same ones every handler on this page searches by Id.
                var taxsession = new TaxonomySession(SPContext.Current.Site);
                var taxstores = taxsession.TermStores;

                foreach (TermStore taxstore in taxstores)
                {
                    try
                    {
                        // The Guid string in Value is what later handlers parse back with new
                        // Guid(...). It must stay the plain Id, or every lookup by node value
                        // fails.
                        var storenode = new TreeNode(taxstore.Name);
                        storenode.Text = taxstore.Name;
                        storenode.Value = taxstore.Id.ToString();

                        TreeView1.Nodes.Add(storenode);

                        storenode.ImageUrl = "/_layouts/images/sporganizer/termstore.png";

                        foreach (Group taxgroup in taxstore.Groups)
                        {
                            try
                            {
                                // Shared groups are added here. The site-collection branch further
                                // down adds local groups. A group passes at most one of the two
                                // tests, so it is never added twice, and a system group that is
                                // not a site-collection group is never shown.
                                if (taxgroup.IsSystemGroup == false && taxgroup.IsSiteCollectionGroup == false)
                                {
                                    var groupnode = new TreeNode(taxgroup.Name);
                                    groupnode.Text = taxgroup.Name;
                                    groupnode.Value = taxgroup.Id.ToString();

                                    storenode.ChildNodes.Add(groupnode);

                                    groupnode.ImageUrl = "/_layouts/images/sporganizer/group.png";

                                    // Each term set becomes a depth-2 node. Its terms are added
                                    // under it, two levels inline and the rest through
                                    // CreateSubTerms.
                                    foreach (TermSet termset in taxgroup.TermSets)
                                    {
                                        try
                                        {
                                            var tsnode = new TreeNode(termset.Name);
                                            tsnode.Text = termset.Name;
                                            tsnode.Value = termset.Id.ToString();

                                            groupnode.ChildNodes.Add(tsnode);

                                            tsnode.ImageUrl = "/_layouts/images/sporganizer/termset.png";

                                            // An empty term set is still shown as a node, just
                                            // without children.
                                            if (termset.Terms.Count != 0)
                                            {
                                                foreach (Term term in termset.Terms)
                                                {
                                                    try
                                                    {
                                                        var term1node = new TreeNode(term.Name);
                                                        term1node.Text = term.Name;
                                                        term1node.Value = term.Id.ToString();

                                                        tsnode.ChildNodes.Add(term1node);

                                                        // Reused terms get the instance icon and all others
                                                        // the plain term icon. The same rule is applied at
                                                        // every term level, including inside CreateSubTerms.
                                                        if (term.IsReused == true)
                                                        {
                                                            term1node.ImageUrl = "/_layouts/images/sporganizer/terminstance.png";
                                                        }
                                                        else
                                                        {
                                                            term1node.ImageUrl = "/_layouts/images/sporganizer/taxonomyitemsmall.png";
                                                        }

                                                        // The first two term levels are built inline, and
                                                        // CreateSubTerms recurses from the third level down.
                                                        // A term at any depth therefore ends up in the tree,
                                                        // for example term set, term, subterm, then
                                                        // sub-subterms added recursively.
                                                        if (term.Terms.Count != 0)
                                                        {
                                                            foreach (Term subterm in term.Terms)
                                                            {
                                                                try
                                                                {
                                                                    var term2node = new TreeNode(subterm.Name);
                                                                    term2node.Text = subterm.Name;
                                                                    term2node.Value = subterm.Id.ToString();

                                                                    term1node.ChildNodes.Add(term2node);

                                                                    if (subterm.IsReused == true)
                                                                    {
                                                                        term2node.ImageUrl = "/_layouts/images/sporganizer/terminstance.png";
                                                                    }
                                                                    else
                                                                    {
                                                                        term2node.ImageUrl = "/_layouts/images/sporganizer/taxonomyitemsmall.png";
                                                                    }
                                                                    // Fills term2node with the subterm's descendants.
                                                                    // CreateSubTerms checks the child count itself, so
                                                                    // it is called even for a leaf.
                                                                    CreateSubTerms(subterm, term2node);
                                                                }
                                                                catch (Exception ex)
                                                                {
                                                                    // A failure for one subterm is logged and written to
                                                                    // the action, object and detail audit entries. The
                                                                    // loop then continues with the next sibling.
                                                                    LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                                                    cs.AddActionEntry(Constants.TERMSTORENAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                                                                    cs.AddAuditObjectEntry(subterm.Name, subterm.TermSet.Name, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Site.Url);
                                                                    cs.AddAuditDetailsEntry(Constants.TERMSTORENAMESPACE, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                                                                }
                                                            }
                                                        }
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        // A term-level failure drops that term and any of
                                                        // its children not yet added. The next top-level
                                                        // term is processed normally.
                                                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                                        cs.AddActionEntry(Constants.TERMSTORENAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                                                        cs.AddAuditObjectEntry(term.Name, term.TermSet.Name, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Site.Url);
                                                        cs.AddAuditDetailsEntry(Constants.TERMSTORENAMESPACE, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                                                    }
                                                }
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // A term set failure is logged against the owning
                                            // group's name, and the group's remaining term sets
                                            // are still processed.
                                            LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                            cs.AddActionEntry(Constants.AUDIT_TERMSETMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                                            cs.AddAuditObjectEntry(termset.Name, termset.Group.Name, Constants.AUDIT_GROUPOBJECTTYPE, SPContext.Current.Site.Url);
                                            cs.AddAuditDetailsEntry(Constants.AUDIT_TERMSETMETHODNAMESPACE, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                                        }
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // Catches only failures from the shared-group branch above. The
                                // site-collection branch below sits outside this try, so its
                                // direct errors reach the store-level catch, which ends processing
                                // of that store's remaining groups.
                                LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                cs.AddActionEntry(Constants.AUDIT_GROUPMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                                cs.AddAuditObjectEntry(taxgroup.Name, taxgroup.TermStore.Name, Constants.AUDIT_GROUPMETHODNAMESPACE, SPContext.Current.Site.Url);
                                cs.AddAuditDetailsEntry(Constants.AUDIT_GROUPMETHODNAMESPACE, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                            }

                            // Site-collection groups are shown only when SiteCollectionAccessIds
                            // contains the current site collection's Id. Their term sets get the
                            // local term set icon instead of the shared one.
                            if (taxgroup.IsSiteCollectionGroup == true)
                            {
                                if (taxgroup.SiteCollectionAccessIds.Contains(SPContext.Current.Site.ID))
                                {
                                    var groupnode = new TreeNode(taxgroup.Name);
                                    groupnode.Text = taxgroup.Name;
                                    groupnode.Value = taxgroup.Id.ToString();

                                    storenode.ChildNodes.Add(groupnode);

                                    groupnode.ImageUrl = "/_layouts/images/sporganizer/group.png";

                                    foreach (TermSet termset in taxgroup.TermSets)
                                    {
                                        try
                                        {
                                            var tsnode = new TreeNode(termset.Name);
                                            tsnode.Text = termset.Name;
                                            tsnode.Value = termset.Id.ToString();

                                            groupnode.ChildNodes.Add(tsnode);

                                            tsnode.ImageUrl = "/_layouts/images/sporganizer/localtermset.png";

                                            // From here the term levels are built exactly as for
                                            // shared groups, using the same icons, the same
                                            // recursion through CreateSubTerms and the same
                                            // per-item logging.
                                            if (termset.Terms.Count != 0)
                                            {
                                                foreach (Term term in termset.Terms)
                                                {
                                                    try
                                                    {
                                                        var term1node = new TreeNode(term.Name);
                                                        term1node.Text = term.Name;
                                                        term1node.Value = term.Id.ToString();

                                                        tsnode.ChildNodes.Add(term1node);

                                                        if (term.IsReused == true)
                                                        {
                                                            term1node.ImageUrl = "/_layouts/images/sporganizer/terminstance.png";
                                                        }
                                                        else
                                                        {
                                                            term1node.ImageUrl = "/_layouts/images/sporganizer/taxonomyitemsmall.png";
                                                        }
                                                        if (term.Terms.Count != 0)
                                                        {
                                                            foreach (Term subterm in term.Terms)
                                                            {
                                                                try
                                                                {
                                                                    var term2node = new TreeNode(subterm.Name);
                                                                    term2node.Text = subterm.Name;
                                                                    term2node.Value = subterm.Id.ToString();
                                                                    term1node.ChildNodes.Add(term2node);

                                                                    if (subterm.IsReused == true)
                                                                    {
                                                                        term2node.ImageUrl = "/_layouts/images/sporganizer/terminstance.png";
                                                                    }
                                                                    else
                                                                    {
                                                                        term2node.ImageUrl = "/_layouts/images/sporganizer/taxonomyitemsmall.png";
                                                                    }
                                                                    CreateSubTerms(subterm, term2node);
                                                                }
                                                                catch (Exception ex)
                                                                {
                                                                    LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                                                    cs.AddActionEntry(Constants.TERMSTORENAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                                                                    cs.AddAuditObjectEntry(subterm.Name, subterm.TermSet.Name, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Site.Url);
                                                                    cs.AddAuditDetailsEntry(Constants.TERMSTORENAMESPACE, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                                                                }
                                                            }
                                                        }
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                                        cs.AddActionEntry(Constants.TERMSTORENAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                                                        cs.AddAuditObjectEntry(term.Name, term.TermSet.Name, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Site.Url);
                                                        cs.AddAuditDetailsEntry(Constants.TERMSTORENAMESPACE, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                                                    }
                                                }
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                            cs.AddActionEntry(Constants.AUDIT_TERMSETMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                                            cs.AddAuditObjectEntry(termset.Name, termset.Group.Name, Constants.AUDIT_GROUPOBJECTTYPE, SPContext.Current.Site.Url);
                                            cs.AddAuditDetailsEntry(Constants.AUDIT_TERMSETMETHODNAMESPACE, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                                        }
                                    }
                                }
                            }
                        }

                    }
                    catch (Exception ex)
                    {
                        // A store-level failure is recorded against the root web's title. The loop
                        // then moves on to the next term store.
                        LoggingService.LogError(Constants.AUDITTERMSETOBJECTTYPE, ex.Message);
                        cs.AddActionEntry(Constants.GROUP, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                        cs.AddAuditObjectEntry(taxstore.Name, SPContext.Current.Site.RootWeb.Title, Constants.AUDITTAXONOMYSTORETYPE, SPContext.Current.Site.Url);
                        cs.AddAuditDetailsEntry(Constants.GROUP, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                    }

                }

            }
            catch (Exception ex)
            {
                // Failures before the store loop, such as creating the session, are only logged.
                // The tree keeps whatever nodes were already added.
                LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
            }
        }

        /// <summary>
        /// Depth-first recursion. Each child of term becomes a child node of treeNode, and the
        /// method calls itself for that child when it has children. For a term with children A and
        /// B, where A has a child A1, nodes are added in the order A, A1, B. The recursion goes as
        /// deep as the deepest term nesting.
        /// </summary>
        public void CreateSubTerms(Term term, TreeNode treeNode)
        {
            cs = DORNEMEXServiceClient.GetProxy();
            if (term.Terms.Count != 0)
            {
                // Indexed access to term.Terms lets the catch block name the failing child through
                // i.
                for (int i = 0; i < term.Terms.Count; i++)
                {
                    try
                    {
                        TreeNode node;
                        node = new TreeNode(term.Terms[i].Name);
                        node.Text = term.Terms[i].Name;
                        node.Value = term.Terms[i].Id.ToString();

                        treeNode.ChildNodes.Add(node);

                        if (term.Terms[i].IsReused == true)
                        {
                            node.ImageUrl = "/_layouts/images/sporganizer/terminstance.png";
                        }
                        else
                        {
                            node.ImageUrl = "/_layouts/images/sporganizer/taxonomyitemsmall.png";
                        }

                        // The count check avoids a call for leaves. CreateSubTerms would also do
                        // nothing for them, because it checks the count first.
                        if (term.Terms[i].Terms.Count != 0)
                        {
                            CreateSubTerms(term.Terms[i], node);
                        }
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                        cs.AddActionEntry(Constants.TERMSTORENAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                        cs.AddAuditObjectEntry(term.Terms[i].Name, term.Terms[i].TermSet.Name, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Site.Url);
                        cs.AddAuditDetailsEntry(Constants.TERMSTORENAMESPACE, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                    }
                }
            }
        }

        /// <summary>
        /// Picks the grid by the selected node's depth. Depth 0 lists the store's groups, 1 the
        /// group's term sets, and 2 the term set's top-level terms. Deeper levels list a term's
        /// children, or for a leaf the term itself. Each branch makes exactly one grid visible,
        /// hides the empty-grid literal and binds a fresh DataTable, so the grid always matches the
        /// node just clicked.
        /// </summary>
        protected void TreeView1_OnSelectedNodeChanged(object sender, EventArgs e)
        {
            cs = DORNEMEXServiceClient.GetProxy();
            if (TreeView1.SelectedNode.Depth == 0)
            {
                SPGridView1.Visible = true;
                SPGridView2.Visible = false;
                SPGridView3.Visible = false;
                emptygridview.Visible = false;

                var mdt = new DataTable();

                var taxsession = new TaxonomySession(SPContext.Current.Site);
                TermStore taxstore = null;
                try
                {
                    // Linear scan of all stores for the Guid in the node's Value. If no store
                    // matches, taxstore stays null, the group loop below throws, and the catch
                    // around it only logs the error. The grid is then bound with an empty table.
                    foreach (TermStore taxstores in taxsession.TermStores)
                    {
                        try
                        {
                            if (taxstores.Id == new Guid(TreeView1.SelectedNode.Value))
                            {
                                taxstore = taxstores;
                            }
                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                            cs.AddActionEntry(Constants.TERMSTORENAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                            cs.AddAuditObjectEntry(taxstores.Name, taxstores.Name, Constants.AUDITTAXONOMYSTORETYPE, SPContext.Current.Site.Url);
                            cs.AddAuditDetailsEntry(Constants.TERMSTORENAMESPACE, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                        }
                    }
                }
                catch (Exception ex)
                {
                    LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                }

                // The column names must match the grid's bound fields and DataKeyNames. Delete,
                // Copy and Move read the TaggingID key of each checked row to find the group again
                // by its Guid.
                mdt.Columns.Add("GroupName");
                mdt.Columns.Add("Description");
                mdt.Columns.Add("CreatedDate");
                mdt.Columns.Add("ModifiedDate");
                mdt.Columns.Add("IsSiteCollectionGroup");
                mdt.Columns.Add("IsSystemGroup");
                mdt.Columns.Add("TaggingID");
                try
                {
                    foreach (Group taxgroup in taxstore.Groups)
                    {
                        try
                        {
                            // The same visibility rule as the tree: shared non-system groups, plus
                            // site-collection groups that grant access to this site collection.
                            // This keeps the grid rows in line with the group nodes under the
                            // store.
                            if (taxgroup.IsSystemGroup == false && taxgroup.IsSiteCollectionGroup == false)
                            {
                                DataRow dr = mdt.NewRow();
                                dr["GroupName"] = taxgroup.Name;
                                dr["Description"] = taxgroup.Description;
                                // Dates are converted to the server's local time and stored as
                                // strings, so the grid shows them in the server culture's format
                                // rather than sorting them as dates.
                                dr["CreatedDate"] = taxgroup.CreatedDate.ToLocalTime().ToString();
                                dr["ModifiedDate"] = taxgroup.LastModifiedDate.ToLocalTime().ToString();
                                dr["IsSiteCollectionGroup"] = taxgroup.IsSiteCollectionGroup.ToString();
                                dr["IsSystemGroup"] = taxgroup.IsSystemGroup.ToString();
                                dr["TaggingID"] = taxgroup.Id.ToString();
                                mdt.Rows.Add(dr);
                                mdt.AcceptChanges();
                            }

                            if (taxgroup.IsSiteCollectionGroup == true)
                            {
                                if (taxgroup.SiteCollectionAccessIds.Contains(SPContext.Current.Site.ID))
                                {
                                    DataRow dr = mdt.NewRow();
                                    dr["GroupName"] = taxgroup.Name;
                                    dr["Description"] = taxgroup.Description;
                                    dr["CreatedDate"] = taxgroup.CreatedDate.ToLocalTime().ToString();
                                    dr["ModifiedDate"] = taxgroup.LastModifiedDate.ToLocalTime().ToString();
                                    dr["IsSiteCollectionGroup"] = taxgroup.IsSiteCollectionGroup.ToString();
                                    dr["IsSystemGroup"] = taxgroup.IsSystemGroup.ToString();
                                    dr["TaggingID"] = taxgroup.Id.ToString();
                                    mdt.Rows.Add(dr);
                                    mdt.AcceptChanges();
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                            cs.AddActionEntry(Constants.AUDITTERMSETOBJECTTYPE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                            cs.AddAuditObjectEntry(taxgroup.Name, taxgroup.TermStore.Name, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Site.Url);
                            cs.AddAuditDetailsEntry(Constants.AUDITTERMSETOBJECTTYPE, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                        }
                    }

                }
                catch (Exception ex)
                {
                    LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                }

                // The grid is bound to the table's DefaultView. A fresh table is built on every
                // selection, so no rows carry over from the previous node.
                SPGridView1.DataSource = mdt.DefaultView;
                SPGridView1.DataBind();
            }

            if (TreeView1.SelectedNode.Depth == 1)
            {
                try
                {
                    SPGridView1.Visible = false;
                    SPGridView2.Visible = true;
                    SPGridView3.Visible = false;
                    emptygridview.Visible = false;

                    var mdt = new DataTable();

                    var taxsession = new TaxonomySession(SPContext.Current.Site);
                    TermStore taxstore = null;
                    Group taxgroup = null;
                    foreach (TermStore taxstores in taxsession.TermStores)
                    {
                        try
                        {
                            // At depth 1 the parent node is the store, so its Value gives the
                            // store Id while the selected node's own Value gives the group Id.
                            if (taxstores.Id == new Guid(TreeView1.SelectedNode.Parent.Value))
                            {
                                taxstore = taxstores;
                            }
                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                            cs.AddActionEntry(Constants.TERMSTORENAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                            cs.AddAuditObjectEntry(taxstores.Name, taxstores.Name, Constants.AUDITTAXONOMYSTORETYPE, SPContext.Current.Site.Url);
                            cs.AddAuditDetailsEntry(Constants.TERMSTORENAMESPACE, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                        }
                    }

                    // If the store was not found, taxstore is null here, and the exception goes to
                    // the outer catch of this branch, which only logs it and leaves the grid
                    // unbound.
                    foreach (Group grup in taxstore.Groups)
                    {
                        try
                        {
                            if (grup.Id == new Guid(TreeView1.SelectedNode.Value))
                            {
                                taxgroup = grup;
                            }
                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                            cs.AddActionEntry(Constants.AUDITTERMSETOBJECTTYPE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                            cs.AddAuditObjectEntry(grup.Name, grup.TermStore.Name, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Site.Url);
                            cs.AddAuditDetailsEntry(Constants.AUDITTERMSETOBJECTTYPE, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                        }
                    }
                    // TermSetName and GroupName are both stored, because the term set grid shows
                    // each row's group next to its name.
                    mdt.Columns.Add("TermSetName");
                    mdt.Columns.Add("GroupName");
                    mdt.Columns.Add("Description");
                    mdt.Columns.Add("CreatedDate");
                    mdt.Columns.Add("ModifiedDate");
                    mdt.Columns.Add("Owner");
                    mdt.Columns.Add("IsOpen");
                    mdt.Columns.Add("TaggingID");

                    foreach (TermSet termSet in taxgroup.TermSets)
                    {
                        try
                        {
                            DataRow dr = mdt.NewRow();
                            dr["TermSetName"] = termSet.Name;
                            dr["GroupName"] = termSet.Group.Name;
                            dr["Description"] = termSet.Description;
                            dr["CreatedDate"] = termSet.CreatedDate.ToLocalTime().ToString();
                            dr["ModifiedDate"] = termSet.LastModifiedDate.ToLocalTime().ToString();
                            dr["Owner"] = termSet.Owner;
                            // IsOpen holds the term set's IsOpenForTermCreation flag as text, as
                            // "True" or "False".
                            dr["IsOpen"] = termSet.IsOpenForTermCreation.ToString();
                            dr["TaggingID"] = termSet.Id.ToString();
                            mdt.Rows.Add(dr);
                            mdt.AcceptChanges();
                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                            cs.AddActionEntry(Constants.GROUP, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                            cs.AddAuditObjectEntry(termSet.Name, termSet.Group.Name, Constants.AUDITGROUPOBJECTTYPE, SPContext.Current.Site.Url);
                            cs.AddAuditDetailsEntry(Constants.GROUP, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                        }

                    }
                    SPGridView2.DataSource = mdt.DefaultView;
                    SPGridView2.DataBind();
                }
                catch (Exception ex)
                {
                    LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                }
            }

            if (TreeView1.SelectedNode.Depth == 2)
            {
                try
                {
                    SPGridView1.Visible = false;
                    SPGridView2.Visible = false;
                    SPGridView3.Visible = true;
                    emptygridview.Visible = false;

                    var mdt = new DataTable();

                    var taxsession = new TaxonomySession(SPContext.Current.Site);
                    TermStore taxstore = null;
                    TermSet taxts = null;
                    Group taxgroup = null;
                    // ValuePath is the tree's Guid values joined by '/'. For a term set node it
                    // reads "storeId/groupId/termSetId", so indexes 0, 1 and 2 give the store,
                    // group and term set Ids used by the three lookups below.
                    string[] valuepath = TreeView1.SelectedNode.ValuePath.Split('/');

                    foreach (TermStore taxstores in taxsession.TermStores)
                    {
                        try
                        {
                            if (taxstores.Id == new Guid(valuepath[0]))
                            {
                                taxstore = taxstores;
                            }
                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                            cs.AddActionEntry(Constants.TERMSTORENAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                            cs.AddAuditObjectEntry(taxstores.Name, taxstores.Name, Constants.AUDITTAXONOMYSTORETYPE, SPContext.Current.Site.Url);
                            cs.AddAuditDetailsEntry(Constants.TERMSTORENAMESPACE, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                        }
                    }

                    foreach (Group groups in taxstore.Groups)
                    {
                        try
                        {
                            if (groups.Id == new Guid(valuepath[1]))
                            {
                                taxgroup = groups;
                            }
                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                            cs.AddActionEntry(Constants.GROUP, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                            cs.AddAuditObjectEntry(groups.Name, groups.TermStore.Name, Constants.AUDITGROUPOBJECTTYPE, SPContext.Current.Site.Url);
                            cs.AddAuditDetailsEntry(Constants.GROUP, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                        }
                    }

                    foreach (TermSet termsetss in taxgroup.TermSets)
                    {
                        try
                        {
                            if (termsetss.Id == new Guid(valuepath[2]))
                            {
                                taxts = termsetss;
                            }
                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                            cs.AddActionEntry(Constants.GROUP, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                            cs.AddAuditObjectEntry(termsetss.Name, termsetss.Group.Name, Constants.GROUP, SPContext.Current.Site.Url);
                            cs.AddAuditDetailsEntry(Constants.GROUP, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                        }
                    }

                    mdt.Columns.Add("TermName");
                    mdt.Columns.Add("TermSetName");
                    mdt.Columns.Add("Reused");
                    mdt.Columns.Add("ReusedTerms");
                    mdt.Columns.Add("CreatedDate");
                    mdt.Columns.Add("ModifiedDate");
                    mdt.Columns.Add("Owner");
                    mdt.Columns.Add("TaggingID");

                    // Only the term set's top-level terms are listed. Deeper terms are reached by
                    // selecting a term node, which falls into the depth-above-2 branch.
                    foreach (Term terms in taxts.Terms)
                    {
                        try
                        {
                            DataRow dr = mdt.NewRow();
                            dr["TermName"] = terms.Name;
                            dr["TermSetName"] = terms.TermSet.Name;
                            dr["Reused"] = terms.IsReused.ToString();
                            // ReusedTerms stores the number of reused instances of the term, not
                            // the instances themselves.
                            dr["ReusedTerms"] = terms.ReusedTerms.Count;
                            dr["CreatedDate"] = terms.CreatedDate.ToLocalTime().ToString();
                            dr["ModifiedDate"] = terms.LastModifiedDate.ToLocalTime().ToString();
                            dr["Owner"] = terms.Owner;
                            dr["TaggingID"] = terms.Id.ToString();
                            mdt.Rows.Add(dr);
                            mdt.AcceptChanges();
                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                            cs.AddActionEntry(Constants.TERMSTORENAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                            cs.AddAuditObjectEntry(terms.Name, terms.TermSet.Name, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Site.Url);
                            cs.AddAuditDetailsEntry(Constants.TERMSTORENAMESPACE, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                        }
                    }
                    SPGridView3.DataSource = mdt.DefaultView;
                    SPGridView3.DataBind();
                }
                catch (Exception ex)
                {
                    LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                }
            }

            if (TreeView1.SelectedNode.Depth > 2)
            {
                try
                {
                    // A term with children lists those children in the term grid. A leaf term
                    // lists a single row for itself, so the grid shows a row for any selected
                    // term.
                    if (TreeView1.SelectedNode.ChildNodes.Count != 0)
                    {
                        SPGridView1.Visible = false;
                        SPGridView2.Visible = false;
                        SPGridView3.Visible = true;
                        emptygridview.Visible = false;

                        var mdt = new DataTable();

                        var taxsession = new TaxonomySession(SPContext.Current.Site);
                        TermStore taxstore = null;
                        string[] valuepath = TreeView1.SelectedNode.ValuePath.Split('/');

                        foreach (TermStore taxstores in taxsession.TermStores)
                        {
                            try
                            {
                                if (taxstores.Id == new Guid(valuepath[0]))
                                {
                                    taxstore = taxstores;
                                }
                            }
                            catch (Exception ex)
                            {
                                LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                cs.AddActionEntry(Constants.TERMSTORENAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                                cs.AddAuditObjectEntry(taxstores.Name, SPContext.Current.Web.Title, Constants.AUDITTAXONOMYSTORETYPE, SPContext.Current.Site.Url);
                                cs.AddAuditDetailsEntry(Constants.TERMSTORENAMESPACE, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                            }
                        }

                        // Terms are fetched straight from the store by Id, so the group and term
                        // set in the path are not needed. Only the first ValuePath segment, the
                        // store Id, is used.
                        Term term = taxstore.GetTerm(new Guid(TreeView1.SelectedNode.Value));

                        mdt.Columns.Add("TermName");
                        mdt.Columns.Add("TermSetName");
                        mdt.Columns.Add("Reused");
                        mdt.Columns.Add("ReusedTerms");
                        mdt.Columns.Add("CreatedDate");
                        mdt.Columns.Add("ModifiedDate");
                        mdt.Columns.Add("Owner");
                        mdt.Columns.Add("TaggingID");

                        foreach (Term terms in term.Terms)
                        {
                            try
                            {
                                DataRow dr = mdt.NewRow();
                                dr["TermName"] = terms.Name;
                                dr["TermSetName"] = terms.TermSet.Name;
                                dr["Reused"] = terms.IsReused.ToString();
                                dr["ReusedTerms"] = terms.ReusedTerms.Count;
                                dr["CreatedDate"] = terms.CreatedDate.ToLocalTime().ToString();
                                dr["ModifiedDate"] = terms.LastModifiedDate.ToLocalTime().ToString();
                                dr["Owner"] = terms.Owner;
                                dr["TaggingID"] = terms.Id.ToString();
                                mdt.Rows.Add(dr);
                                mdt.AcceptChanges();
                            }
                            catch (Exception ex)
                            {
                                LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                cs.AddActionEntry(Constants.TERMSTORENAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                                cs.AddAuditObjectEntry(terms.Name, terms.TermSet.Name, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Site.Url);
                                cs.AddAuditDetailsEntry(Constants.TERMSTORENAMESPACE, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                            }

                        }

                        SPGridView3.DataSource = mdt.DefaultView;
                        SPGridView3.DataBind();
                    }
                    else
                    {
                        try
                        {
                            SPGridView1.Visible = false;
                            SPGridView2.Visible = false;
                            SPGridView3.Visible = true;
                            emptygridview.Visible = false;

                            var mdt = new DataTable();

                            var taxsession = new TaxonomySession(SPContext.Current.Site);
                            TermStore taxstore = null;
                            string[] valuepath = TreeView1.SelectedNode.ValuePath.Split('/');

                            // This store scan has no try around each store, so a bad Guid goes
                            // straight to the catch just below, which only logs it.
                            foreach (TermStore taxstores in taxsession.TermStores)
                            {
                                if (taxstores.Id == new Guid(valuepath[0]))
                                {
                                    taxstore = taxstores;
                                }
                            }

                            Term term = taxstore.GetTerm(new Guid(TreeView1.SelectedNode.Value));

                            mdt.Columns.Add("TermName");
                            mdt.Columns.Add("TermSetName");
                            mdt.Columns.Add("Reused");
                            mdt.Columns.Add("ReusedTerms");
                            mdt.Columns.Add("CreatedDate");
                            mdt.Columns.Add("ModifiedDate");
                            mdt.Columns.Add("Owner");
                            mdt.Columns.Add("TaggingID");

                            // One row is built from the leaf term itself, with the same columns as
                            // the child-term rows, so the term grid's bindings work in both cases.
                            DataRow dr = mdt.NewRow();
                            dr["TermName"] = term.Name;
                            dr["TermSetName"] = term.TermSet.Name;
                            dr["Reused"] = term.IsReused.ToString();
                            dr["ReusedTerms"] = term.ReusedTerms.Count;
                            dr["CreatedDate"] = term.CreatedDate.ToLocalTime().ToString();
                            dr["ModifiedDate"] = term.LastModifiedDate.ToLocalTime().ToString();
                            dr["Owner"] = term.Owner;
                            dr["TaggingID"] = term.Id.ToString();
                            mdt.Rows.Add(dr);
                            mdt.AcceptChanges();

                            SPGridView3.DataSource = mdt.DefaultView;
                            SPGridView3.DataBind();
                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                        }
                    }
                }
                catch (Exception ex)
                {
                    LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                }
            }
        }

        /// <summary>
        /// Fills the group grid for the first store in the tree and marks that node as selected, so
        /// the page opens as if the first store had been clicked. It repeats the depth-0 branch of
        /// the selection handler, with the same columns and visibility rule.
        /// </summary>
        public void pageloadpopulate()
        {
            cs = DORNEMEXServiceClient.GetProxy();
            try
            {
                SPGridView1.Visible = true;
                SPGridView2.Visible = false;

                var mdt = new DataTable();

                // Selecting Nodes[0] matters for later postbacks. Delete, Copy, Move, Paste and
                // Export all read TreeView1.SelectedNode, which is null until some node is
                // selected.
                TreeView1.Nodes[0].Select();
                var taxsession = new TaxonomySession(SPContext.Current.Site);
                TermStore taxstore = null;
                foreach (TermStore taxStores in taxsession.TermStores)
                {
                    if (taxStores.Id == new Guid(TreeView1.Nodes[0].Value))
                    {
                        taxstore = taxStores;
                    }
                }

                mdt.Columns.Add("GroupName");
                mdt.Columns.Add("Description");
                mdt.Columns.Add("CreatedDate");
                mdt.Columns.Add("ModifiedDate");
                mdt.Columns.Add("IsSiteCollectionGroup");
                mdt.Columns.Add("IsSystemGroup");
                mdt.Columns.Add("TaggingID");

                // If the first node's Guid matches no store, taxstore is null and this loop throws
                // into the outer catch. That catch only logs, so the grid is left unbound.
                foreach (Group taxgroup in taxstore.Groups)
                {
                    try
                    {
                        if (taxgroup.IsSystemGroup == false && taxgroup.IsSiteCollectionGroup == false)
                        {
                            DataRow dr = mdt.NewRow();
                            dr["GroupName"] = taxgroup.Name;
                            dr["Description"] = taxgroup.Description;
                            dr["CreatedDate"] = taxgroup.CreatedDate.ToLocalTime().ToString();
                            dr["ModifiedDate"] = taxgroup.LastModifiedDate.ToLocalTime().ToString();
                            dr["IsSiteCollectionGroup"] = taxgroup.IsSiteCollectionGroup.ToString();
                            dr["IsSystemGroup"] = taxgroup.IsSystemGroup.ToString();
                            dr["TaggingID"] = taxgroup.Id.ToString();
                            mdt.Rows.Add(dr);
                            mdt.AcceptChanges();
                        }

                        if (taxgroup.IsSiteCollectionGroup == true)
                        {
                            if (taxgroup.SiteCollectionAccessIds.Contains(SPContext.Current.Site.ID))
                            {
                                DataRow dr = mdt.NewRow();
                                dr["GroupName"] = taxgroup.Name;
                                dr["Description"] = taxgroup.Description;
                                dr["CreatedDate"] = taxgroup.CreatedDate.ToLocalTime().ToString();
                                dr["ModifiedDate"] = taxgroup.LastModifiedDate.ToLocalTime().ToString();
                                dr["IsSiteCollectionGroup"] = taxgroup.IsSiteCollectionGroup.ToString();
                                dr["IsSystemGroup"] = taxgroup.IsSystemGroup.ToString();
                                dr["TaggingID"] = taxgroup.Id.ToString();
                                mdt.Rows.Add(dr);
                                mdt.AcceptChanges();
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                        cs.AddActionEntry(Constants.AUDIT_TERMSETMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                        cs.AddAuditObjectEntry(taxgroup.Name, taxgroup.TermStore.Name, Constants.AUDIT_TERMSETMETHODNAMESPACE, SPContext.Current.Site.Url);
                        cs.AddAuditDetailsEntry(Constants.AUDIT_TERMSETMETHODNAMESPACE, "", "", DateTime.UtcNow, Constants.ERROR, ex.Message);
                    }
                }

                SPGridView1.DataSource = mdt.DefaultView;
                SPGridView1.DataBind();
            }
            catch (Exception ex)
            {
                LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
            }
        }

        /// <summary>
        /// Deletes the checked rows of the grid that matches the selected node's depth, inside an
        /// SPLongOperation that shows a progress page and then redirects back here. Depth 0 deletes
        /// checked groups, depth 1 checked term sets of the selected group, and any deeper depth
        /// checked terms. Each object is deleted and committed in turn, with a success or error
        /// audit entry per row.
        /// </summary>
        protected void btnDelete_Click(object sender, EventArgs e)
        {
            cs = DORNEMEXServiceClient.GetProxy();
            try
            {
                var taxsession = new TaxonomySession(SPContext.Current.Site);
                TermStore taxstore = null;
                Group taxGroup = null;
                TermSet taxTermset = null;

                SPLongOperation.BeginOperation bopr = null;

                // ValuePath is read before the long operation starts. The delegate captures
                // valuepath, the session and the lookup variables and fills them in as it runs.
                string[] valuepath = TreeView1.SelectedNode.ValuePath.Split('/');

                bopr = new SPLongOperation.BeginOperation(longoperation =>
                {
                    if (TreeView1.SelectedNode.Depth == 0)
                    {
                        foreach (TermStore taxstores in taxsession.TermStores)
                        {
                            if (taxstores.Id == new Guid(valuepath[0]))
                            {
                                taxstore = taxstores;
                            }
                        }

                        foreach (GridViewRow row in SPGridView1.Rows)
                        {
                            try
                            {
                                // Each branch finds its checkbox by a different id: a literal
                                // "chkdelete" here, and constants in the term set and term
                                // branches. The grid templates must use the same ids, or
                                // FindControl returns null and that row's catch logs the failure.
                                CheckBox chckbox = row.FindControl("chkdelete") as CheckBox;
                                if (chckbox.Checked)
                                {
                                    Group grup = null;
                                    String TermSetName = string.Empty;
                                    try
                                    {
                                        // The row's TaggingID data key holds the group Guid. This
                                        // maps the checked row back to the group without relying
                                        // on its displayed name.
                                        string gvalue = SPGridView1.DataKeys[row.RowIndex].Values["TaggingID"].ToString();
                                        grup = taxstore.GetGroup(new Guid(gvalue));
                                        // TermSetName actually holds the group name here. It is
                                        // captured before any delete, so the audit entries after
                                        // grup.Delete still have a name to record.
                                        TermSetName = grup.Name;
                                        // Removal goes from the bottom up: each top-level term,
                                        // then its term set, then the group, with a commit after
                                        // every delete. Only top-level terms are visited before
                                        // their term set is deleted.
                                        foreach (TermSet termset in grup.TermSets)
                                        {
                                            if (termset.Terms.Count != 0)
                                            {
                                                foreach (Term term in termset.Terms)
                                                {
                                                    term.Delete();
                                                    taxstore.CommitAll();
                                                }
                                            }
                                            termset.Delete();
                                            taxstore.CommitAll();
                                        }
                                        grup.Delete();
                                        taxstore.CommitAll();
                                        // The success audit entries are written only after the
                                        // group's final commit. A failure at any earlier delete
                                        // goes to the error entries instead, while the deletes
                                        // already committed remain.
                                        cs.AddActionEntry(Constants.AUDIT_GROUPMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);
                                        cs.AddAuditObjectEntry(TermSetName, taxstore.Name, Constants.AUDIT_GROUPMETHODNAMESPACE, SPContext.Current.Site.Url);
                                        cs.AddAuditDetailsEntry(Constants.TERMSTORENAMESPACE, "", TermSetName, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);
                                    }
                                    catch (Exception ex)
                                    {
                                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                        cs.AddActionEntry(Constants.AUDIT_GROUPMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                                        cs.AddAuditObjectEntry(TermSetName, taxstore.Name, Constants.AUDIT_GROUPMETHODNAMESPACE, SPContext.Current.Site.Url);
                                        cs.AddAuditDetailsEntry(Constants.AUDIT_GROUPMETHODNAMESPACE, "", TermSetName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // This outer catch covers a missing checkbox or data key for the
                                // row. It only logs, then the loop moves on to the next row.
                                LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                            }
                        }
                    }
                    else if (TreeView1.SelectedNode.Depth == 1)
                    {
                        foreach (TermStore taxstores in taxsession.TermStores)
                        {
                            if (taxstores.Id == new Guid(valuepath[0]))
                            {
                                taxstore = taxstores;
                            }
                        }

                        // At depth 1 the second ValuePath segment is the selected group's Id. The
                        // checked term sets are searched only within that group.
                        foreach (Group grup in taxstore.Groups)
                        {
                            if (grup.Id == new Guid(valuepath[1]))
                            {
                                taxGroup = grup;
                            }
                        }

                        // TermSetName is declared outside the row loop. A row that fails before
                        // its name is read is audited with the previous row's term set name, or an
                        // empty string if none has been deleted yet.
                        string TermSetName = string.Empty;
                        foreach (GridViewRow row in SPGridView2.Rows)
                        {
                            try
                            {
                                CheckBox chckbox = row.FindControl(Constants.SEASONHEADERSCHECKBOXID) as CheckBox;
                                if (chckbox.Checked)
                                {
                                    string tsvalue = SPGridView2.DataKeys[row.RowIndex].Values["TaggingID"].ToString();
                                    // The term set is found by scanning the selected group's term
                                    // sets for the row's Guid, rather than by a store-wide lookup.
                                    foreach (TermSet termset in taxGroup.TermSets)
                                    {
                                        if (termset.Id == new Guid(tsvalue))
                                        {
                                            taxTermset = termset;
                                        }
                                    }
                                    if (taxTermset.Terms.Count != 0)
                                    {
                                        foreach (Term term in taxTermset.Terms)
                                        {
                                            term.Delete();
                                            taxstore.CommitAll();
                                        }
                                    }
                                    // The name is read before Delete so the audit entries after
                                    // the commit can still report it.
                                    TermSetName = taxTermset.Name;
                                    taxTermset.Delete();
                                    taxstore.CommitAll();
                                    cs.AddActionEntry(Constants.AUDIT_TERMSETMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);
                                    cs.AddAuditObjectEntry(TermSetName, taxGroup.Name, Constants.AUDIT_TERMSETMETHODNAMESPACE, SPContext.Current.Site.Url);
                                    cs.AddAuditDetailsEntry(Constants.AUDIT_TERMSETMETHODNAMESPACE, "", TermSetName, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);
                                }
                            }
                            catch (Exception ex)
                            {
                                LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                cs.AddActionEntry(Constants.DELETETERMSETMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                                cs.AddAuditObjectEntry(TermSetName, taxGroup.Name, Constants.DELETETERMSETMETHODNAMESPACE, SPContext.Current.Site.Url);
                                cs.AddAuditDetailsEntry(Constants.DELETETERMSETMETHODNAMESPACE, "", TermSetName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                            }
                        }
                    }
                    else
                    {
                        // The final branch covers term set nodes and term nodes. Both show the
                        // term grid, and terms are looked up store-wide by Id.
                        foreach (TermStore taxstores in taxsession.TermStores)
                        {
                            if (taxstores.Id == new Guid(valuepath[0]))
                            {
                                taxstore = taxstores;
                            }
                        }

                        Term term = null;
                        string TermName = string.Empty;
                        string TermSetName = string.Empty;
                        foreach (GridViewRow row in SPGridView3.Rows)
                        {
                            try
                            {
                                CheckBox chckbox = row.FindControl(Constants.TERMCHECKBOXID) as CheckBox;
                                if (chckbox.Checked)
                                {
                                    string tvalue = SPGridView3.DataKeys[row.RowIndex].Values[Constants.TAGGINGID].ToString();
                                    // GetTerm on the store finds the term wherever it sits. This
                                    // works whether the grid listed a term set's top-level terms
                                    // or a term's children.
                                    term = taxstore.GetTerm(new Guid(tvalue));
                                    TermSetName = term.TermSet.Name;
                                    // Both names are captured before Delete because the audit
                                    // entries after the commit need them.
                                    TermName = term.Name;
                                    term.Delete();
                                    taxstore.CommitAll();
                                    cs.AddActionEntry(Constants.TERMSTORENAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);
                                    cs.AddAuditObjectEntry(TermName, TermSetName, Constants.TERMSTORENAMESPACE, SPContext.Current.Site.Url);
                                    cs.AddAuditDetailsEntry(Constants.TERMSTORENAMESPACE, "", TermName, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);
                                }
                            }
                            catch (Exception ex)
                            {
                                LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                cs.AddActionEntry(Constants.TERMSTORENAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                                cs.AddAuditObjectEntry(TermName, TermSetName, Constants.TERMSTORENAMESPACE, SPContext.Current.Site.Url);
                                cs.AddAuditDetailsEntry(Constants.TERMSTORENAMESPACE, "", TermName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                            }
                        }
                    }

                    // End redirects the browser back to this page once every checked row has been
                    // handled. The fresh request rebuilds the tree from the store, so deleted
                    // nodes disappear.
                    string redirected = SPContext.Current.Web.Url + "/_layouts/sporganizer/termstoremanagement.aspx";
                    longoperation.End(redirected);
                }
                    );
                SPLongOperation.Begin(bopr);
            }
            catch (Exception ex) { LoggingService.LogError(Constants.PRODUCTNAME, ex.Message); }
        }

        /// <summary>
        /// Leaves for the reports list page under _layouts.
        /// </summary>
        protected void ImageButton1_OnClick(object sender, EventArgs e)
        {
            SPUtility.Redirect("sporganizer/listofreports.aspx", SPRedirectFlags.RelativeToLayoutsPage, Context);
        }

        /// <summary>
        /// Copy does not change the taxonomy. It records the selected node's depth and ValuePath,
        /// the Guids of the checked rows and the action in ViewState, then opens the organize
        /// dialog; Paste replays this state later. Example: with a group node selected and two term
        /// sets checked, ViewState holds NodeDepth 1, the "storeId/groupId" path, two term set
        /// Guids and Copy.
        /// </summary>
        protected void btnCopy_OnClick(object sender, EventArgs e)
        {
            action = OrganizeAction.Copy;
            int depth = TreeView1.SelectedNode.Depth;
            string valuepath = TreeView1.SelectedNode.ValuePath;
            List<string> selectedvalue = new List<string>();
            string value = string.Empty;
            // A local proxy shadows the field, so the error audits in this handler go through a
            // proxy fetched for this click.
            DORNEMEXServiceApplicationProxy cs = DORNEMEXServiceClient.GetProxy();
            if (TreeView1.SelectedNode.Depth == 0)
            {
                try
                {
                    foreach (GridViewRow row in SPGridView1.Rows)
                    {
                        try
                        {
                            CheckBox chckbox = row.FindControl(Constants.CHECKBOXID) as CheckBox;
                            if (chckbox.Checked == true)
                            {
                                string gvalue = SPGridView1.DataKeys[row.RowIndex].Values[Constants.TAGGINGID].ToString();
                                selectedvalue.Add(gvalue);
                            }
                        }
                        catch (Exception ex) { LoggingService.LogError(Constants.PRODUCTNAME, ex.Message); }
                    }

                    // These four keys are the contract with btnPaste_OnClick, which casts them
                    // back to int, string, List<string> and OrganizeAction. The stored values must
                    // stay serializable for view state.
                    ViewState["NodeDepth"] = depth;
                    ViewState["ValuePath"] = valuepath;
                    ViewState["SelectedValue"] = selectedvalue;
                    ViewState["Action"] = action;
                }
                catch (Exception ex)
                {
                    LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                    cs.AddActionEntry(Constants.COPYMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, ex.Message, Constants.ERROR);
                    cs.AddAuditObjectEntry("", "", Constants.AUDIT_GROUPOBJECTTYPE, SPContext.Current.Web.Url);
                    cs.AddAuditDetailsEntry(Constants.COPYMETHODNAMESPACE, "", "", DateTime.UtcNow, ex.Message, Constants.ERROR);
                }
            }
            else if(TreeView1.SelectedNode.Depth == 1)
            {
                // For a group node the term set grid's checkbox id and TaggingID key select term
                // sets. A failing row is audited as a term set copy error.
                foreach (GridViewRow row in SPGridView2.Rows)
                {
                    try
                    {
                        CheckBox chckbox = row.FindControl(Constants.SEASONHEADERSCHECKBOXID) as CheckBox;
                        if (chckbox.Checked == true)
                        {
                            string gvalue = SPGridView2.DataKeys[row.RowIndex].Values["TaggingID"].ToString();
                            selectedvalue.Add(gvalue);
                        }
                    }
                    catch (Exception ex) 
                    { 
                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                        cs.AddActionEntry(Constants.COPYSUBTERMSETMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, ex.Message, Constants.ERROR);
                        cs.AddAuditObjectEntry("", "", Constants.AUDIT_TERMSETOBJECTTYPE, SPContext.Current.Web.Url);
                        cs.AddAuditDetailsEntry(Constants.COPYSUBTERMSETMETHODNAMESPACE, "", "", DateTime.UtcNow, ex.Message, Constants.ERROR);
                    }
                }
                ViewState["NodeDepth"] = depth;
                ViewState["ValuePath"] = valuepath;
                ViewState["SelectedValue"] = selectedvalue;
                ViewState["Action"] = action;
            }
            else
            {
                // Any depth of 2 or more reads the term grid, so this branch covers term set nodes
                // and term nodes alike.
                foreach (GridViewRow row in SPGridView3.Rows)
                {
                    try
                    {
                        CheckBox chckbox = row.FindControl(Constants.TERMCHECKBOXID) as CheckBox;
                        if (chckbox.Checked == true)
                        {
                            string gvalue = SPGridView3.DataKeys[row.RowIndex].Values[Constants.TAGGINGID].ToString();
                            selectedvalue.Add(gvalue);
                        }
                    }
                    catch (Exception ex) 
                    { 
                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                        cs.AddActionEntry(Constants.COPYTERMMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, ex.Message, Constants.ERROR);
                        cs.AddAuditObjectEntry("", "", Constants.AUDIT_TERMSETMETHODNAMESPACE, SPContext.Current.Web.Url);
                        cs.AddAuditDetailsEntry( Constants.COPYTERMMETHODNAMESPACE, "", "", DateTime.UtcNow, ex.Message, Constants.ERROR);
                    }
                }
                ViewState["NodeDepth"] = depth;
                ViewState["ValuePath"] = valuepath;
                ViewState["SelectedValue"] = selectedvalue;
                ViewState["Action"] = action;
            }  
            // The count is stored separately so Paste can reject an empty selection before reading
            // the list.
            selectedCount = selectedvalue.Count;
            ViewState["SelectedCount"] = selectedCount;
            // The dialog opens from script added to this response, so it appears in the browser
            // after the postback's page loads, not during the click.
            popDialogue();
            
        }

        /// <summary>
        /// Mirrors the Copy handler but stores the Move action. Nothing is deleted here; the
        /// sources are removed only in Paste, after each copy succeeds.
        /// </summary>
        protected void btnMove_OnClick(object sender, EventArgs e)
        {
            action = OrganizeAction.Move;
            int depth = TreeView1.SelectedNode.Depth;
            string valuepath = TreeView1.SelectedNode.ValuePath;
            List<string> selectedvalue = new List<string>();
            string value = string.Empty;
            if (TreeView1.SelectedNode.Depth == 0)
            {
                foreach (GridViewRow row in SPGridView1.Rows)
                {
                    try
                    {
                        CheckBox chckbox = row.FindControl(Constants.CHECKBOXID) as CheckBox;
                        if (chckbox.Checked == true)
                        {
                            string gvalue = SPGridView1.DataKeys[row.RowIndex].Values[Constants.TAGGINGID].ToString();
                            selectedvalue.Add(gvalue);
                        }

                    }
                    catch (Exception ex) 
                    { 
                        // The audit calls here use the page's proxy field, because this handler
                        // does not fetch its own proxy.
                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                        cs.AddActionEntry(Constants.MOVEMETHORDNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, ex.Message, Constants.ERROR);
                        cs.AddAuditObjectEntry("", "", Constants.AUDITGROUPOBJECTTYPE, SPContext.Current.Web.Url);
                        cs.AddAuditDetailsEntry( Constants.MOVEMETHORDNAMESPACE, "", "", DateTime.UtcNow, ex.Message, Constants.ERROR);
                    }
                }
                ViewState["NodeDepth"] = depth;
                ViewState["ValuePath"] = valuepath;
                ViewState["SelectedValue"] = selectedvalue;
                ViewState["Action"] = action;
            }
            else if(TreeView1.SelectedNode.Depth == 1)
            {
                foreach (GridViewRow row in SPGridView2.Rows)
                {
                    try
                    {
                        CheckBox chckbox = row.FindControl(Constants.SEASONHEADERSCHECKBOXID) as CheckBox;
                        if (chckbox.Checked == true)
                        {
                            string gvalue = SPGridView2.DataKeys[row.RowIndex].Values[Constants.TAGGINGID].ToString();
                            selectedvalue.Add(gvalue);
                        }

                    }
                    catch (Exception ex) 
                    { 
                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                        cs.AddActionEntry(Constants.MOVESUBTERMSETMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, ex.Message, Constants.ERROR);
                        cs.AddAuditObjectEntry("", "", Constants.AUDIT_TERMSETOBJECTTYPE, SPContext.Current.Web.Url);
                        cs.AddAuditDetailsEntry(Constants.MOVESUBTERMSETMETHODNAMESPACE, "", "", DateTime.UtcNow, ex.Message, Constants.ERROR);
                    }
                }
                ViewState["NodeDepth"] = depth;
                ViewState["ValuePath"] = valuepath;
                ViewState["SelectedValue"] = selectedvalue;
                ViewState["Action"] = action;
            }
            else
            {
                foreach (GridViewRow row in SPGridView3.Rows)
                {
                    try
                    {
                        CheckBox chckbox = row.FindControl(Constants.TERMCHECKBOXID) as CheckBox;
                        if (chckbox.Checked == true)
                        {
                            string gvalue = SPGridView3.DataKeys[row.RowIndex].Values[Constants.TAGGINGID].ToString();
                            selectedvalue.Add(gvalue);
                        }

                    }
                    catch (Exception ex) 
                    { 
                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                        cs.AddActionEntry(Constants.MOVETERMMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, ex.Message, Constants.ERROR);
                        cs.AddAuditObjectEntry("", "", Constants.AUDIT_TERMSETMETHODNAMESPACE, SPContext.Current.Web.Url);
                        cs.AddAuditDetailsEntry( Constants.MOVETERMMETHODNAMESPACE, "", "", DateTime.UtcNow, ex.Message, Constants.ERROR);
                    }
                }
                ViewState["NodeDepth"] = depth;
                ViewState["ValuePath"] = valuepath;
                ViewState["SelectedValue"] = selectedvalue;
                ViewState["Action"] = action;
            }
            // As with Copy, the count and the dialog together carry the selection to the user and,
            // through ViewState, to Paste.
            selectedCount = selectedvalue.Count;
            ViewState["SelectedCount"] = selectedCount;
            popDialogue();           
        }

        /// <summary>
        /// Runs the stored Copy or Move against the node selected now. The stored source depth and
        /// the current depth choose the case: groups into a store (0 and 0), term sets into a group
        /// (1 and 1), or terms into a term set or term (both 2 or more). Any other pairing shows an
        /// alert instead. Each case runs in an SPLongOperation that redirects back here when it
        /// ends.
        /// </summary>
        protected void btnPaste_OnClick(object sender, EventArgs e)
        {
            // A zero count and a missing key are separate states, both caught here. A missing key
            // means no Copy or Move click happened on this page's view state.
            if (ViewState["SelectedCount"] != null)
            {
                int getselectedCount = (int)ViewState["SelectedCount"];
                if (getselectedCount == 0)
                {
                    SPUtility.TransferToErrorPage("Please select an item to perform the required action");
                }
            }
            if (ViewState["SelectedCount"] == null)
            {
                SPUtility.TransferToErrorPage("Please select an item to perform the required action");
            }
            // The session is created outside the long operation. The delegates capture it together
            // with the ViewState values, so every lookup inside works against this one session.
            var session = new TaxonomySession(SPContext.Current.Site);
            TermStore taxStore = null;
            int nodedepth = (int)ViewState["NodeDepth"];
            string valuepath = (string)ViewState["ValuePath"];
            List<string> selectedvalue = (List<string>)ViewState["SelectedValue"];
            // The action comes back from ViewState. Whether sources are deleted depends on the
            // button clicked before, not on this click.
            action = (OrganizeAction)ViewState["Action"];

            if ((TreeView1.SelectedNode.Depth == 0) && (nodedepth == 0))
            {
                try
                {
                    SPLongOperation.BeginOperation bopr = null;
                    if (bopr == null)
                        bopr = new SPLongOperation.BeginOperation(LongOperation =>
                        {
                            TermStore tstore = null;
                            // RemoveEmptyEntries drops empty segments, so index 0 is still the
                            // source store Id even if the path has a trailing '/'.
                            string[] namepath = valuepath.Split(new string[] { "/" }, StringSplitOptions.RemoveEmptyEntries);
                            foreach (TermStore taxstores in session.TermStores)
                            {
                                try
                                {
                                    if (taxstores.Id == new Guid(namepath[0]))
                                    {
                                        taxStore = taxstores;
                                    }
                                }
                                catch (Exception ex) 
                                { 
                                    LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                }
                            }

                            // The destination store is the one selected now. For a depth-0 node,
                            // TreeView1.SelectedValue is that store's Guid.
                            foreach (TermStore storename in session.TermStores)
                            {
                                try
                                {
                                    if (storename.Id == new Guid(TreeView1.SelectedValue))
                                    {
                                        tstore = storename;
                                    }
                                }
                                catch (Exception ex) 
                                { 
                                    LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                }
                            }
                            // Each checked group is rebuilt in the destination store under its own
                            // name. Its settings, each term set, each top-level term and its
                            // children are copied, and deeper levels go through CopySubTerms. New
                            // items are created in the source store's default language.
                            for (int i = 0; i <= (selectedvalue.Count - 1); i++)
                            {
                                try
                                {
                                    Group grup = taxStore.GetGroup(new Guid(selectedvalue[i]));
                                    Group destGroup = tstore.CreateGroup(grup.Name);
                                    srcgrupname = grup.Name;
                                    taxstorename = taxStore.Name;
                                    deststorename = tstore.Name;

                                    // CopyGroup copies the description, managers and contributors
                                    // before any term set is created under the new group.
                                    CopyGroup(grup, destGroup);
                                    foreach (TermSet termset in grup.TermSets)
                                    {
                                        // CopyTermSet then copies the description, flags, owner
                                        // and stakeholders onto each new term set.
                                        TermSet destTermSet = destGroup.CreateTermSet(termset.Name, taxStore.DefaultLanguage);
                                        CopyTermSet(termset, destTermSet);

                                        foreach (Term term in termset.Terms)
                                        {
                                            Term destTerm = destTermSet.CreateTerm(term.Name, taxStore.DefaultLanguage);
                                            CopyTerm(term, destTerm);
                                            if (term.Terms.Count != 0)
                                            {
                                                foreach (Term subterm in term.Terms)
                                                {
                                                    Term destsubterm = destTerm.CreateTerm(subterm.Name, taxStore.DefaultLanguage);
                                                    CopyTerm(subterm, destsubterm);
                                                    if (subterm.Terms.Count != 0)
                                                    {
                                                        CopySubTerms(subterm, destsubterm);
                                                    }
                                                }
                                            }

                                        }
                                    }
                                    // Success audit entries are written once the whole group has
                                    // been copied, and before any source delete for Move.
                                    cs.AddActionEntry(Constants.COPYGROUPMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);
                                    cs.AddAuditObjectEntry(grup.Name, grup.TermStore.Name, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Web.Url);
                                    cs.AddAuditDetailsEntry(Constants.COPYGROUPMETHODNAMESPACE, taxStore.Name, tstore.Name, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);
                                    // For Move, the source is emptied and removed only after its
                                    // copy was built. Each delete has its own catch, so one
                                    // failure is logged and the remaining deletes still run.
                                    if (action == OrganizeAction.Move)
                                    {
                                        try
                                        {
                                            foreach (TermSet termset in grup.TermSets)
                                            {
                                                try
                                                {
                                                    foreach (Term term in termset.Terms)
                                                    {
                                                        try
                                                        {
                                                            term.Delete();
                                                            taxStore.CommitAll();
                                                        }
                                                        catch (Exception ex)
                                                        {
                                                            LoggingService.LogError(Constants.COPYGROUPMETHODNAMESPACE, ex.Message);
                                                        }
                                                    }
                                                    termset.Delete();
                                                    taxStore.CommitAll();
                                                }
                                                catch (Exception ex)
                                                {
                                                    LoggingService.LogError(Constants.COPYGROUPMETHODNAMESPACE, ex.Message);
                                                }
                                            }

                                            grup.Delete();
                                            taxStore.CommitAll();
                                        }
                                        catch (Exception ex)
                                        {
                                            LoggingService.LogError(Constants.COPYGROUPMETHODNAMESPACE, ex.Message);
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                    cs.AddActionEntry(Constants.COPYGROUPMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.ERROR, ex.Message);
                                    cs.AddAuditObjectEntry(srcgrupname, taxstorename, Constants.AUDIT_GROUPOBJECTTYPE, SPContext.Current.Web.Url);
                                    cs.AddAuditDetailsEntry(Constants.COPYGROUPMETHODNAMESPACE, taxstorename, deststorename, DateTime.UtcNow, Constants.ERROR, ex.Message);
                                }
                            }

                            // One CommitAll on the destination store saves all created groups,
                            // term sets and terms after the loop. The source deletes were
                            // committed as they happened.
                            tstore.CommitAll();
                            string redirected = SPContext.Current.Web.Url + "/_layouts/sporganizer/termstoremanagement.aspx";
                            LongOperation.End(redirected);
                        });
                    SPLongOperation.Begin(bopr);
                }
                catch (Exception ex) { LoggingService.LogError(Constants.PRODUCTNAME, ex.Message); }
            }
            else if (TreeView1.SelectedNode.Depth == 1 && nodedepth == 1)
            {
                try
                {
                    SPLongOperation.BeginOperation bopr1 = null;
                    if (bopr1 == null)
                        bopr1 = new SPLongOperation.BeginOperation(LongOperation =>
                        {
                            TermStore tstore = null;
                            string[] namepath = valuepath.Split(new string[] { "/" }, StringSplitOptions.RemoveEmptyEntries);
                            foreach (TermStore taxstores in session.TermStores)
                            {
                                try
                                {
                                    if (taxstores.Id == new Guid(namepath[0]))
                                    {
                                        taxStore = taxstores;
                                    }
                                }
                                catch (Exception ex) 
                                { 
                                    LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                }
                            }
                            foreach (TermStore storename in session.TermStores)
                            {
                                try
                                {
                                    // At depth 1 the destination store Id is the parent node's
                                    // Value, and the destination group Id is the selected node's
                                    // own Value.
                                    if (storename.Id == new Guid(TreeView1.SelectedNode.Parent.Value))
                                    {
                                        tstore = storename;
                                    }
                                }
                                catch (Exception ex) 
                                { 
                                    LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                }
                            }
                            for (int i = 0; i <= (selectedvalue.Count - 1); i++)
                            {
                                string tssname = "";
                                string grname = "";
                                try
                                {
                                    // Each checked term set is found in the source store by Guid.
                                    // Its name and group name are saved first, so the error audit
                                    // can name them if a later step fails.
                                    TermSet termset = taxStore.GetTermSet(new Guid(selectedvalue[i]));
                                    tssname = termset.Name;
                                    grname = termset.Group.Name;

                                    Group grup = tstore.GetGroup(new Guid(TreeView1.SelectedNode.Value));
                                    TermSet destTermSet = grup.CreateTermSet(termset.Name, taxStore.DefaultLanguage);
                                    CopyTermSet(termset, destTermSet);
                                    foreach (Term term in termset.Terms)
                                    {
                                        Term destTerm = destTermSet.CreateTerm(term.Name, taxStore.DefaultLanguage);
                                        CopyTerm(term, destTerm);
                                        if (term.Terms.Count != 0)
                                        {
                                            foreach (Term subterm in term.Terms)
                                            {
                                                Term destsubterm = destTerm.CreateTerm(subterm.Name, taxStore.DefaultLanguage);
                                                CopyTerm(subterm, destsubterm);
                                                if (subterm.Terms.Count != 0)
                                                {
                                                    CopySubTerms(subterm, destsubterm);
                                                }
                                            }
                                        }
                                    }
                                    cs.AddActionEntry(Constants.COPYSUBTERMSETMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);
                                    cs.AddAuditObjectEntry(termset.Name, termset.Group.Name, Constants.AUDIT_GROUPOBJECTTYPE, SPContext.Current.Web.Url);
                                    cs.AddAuditDetailsEntry(Constants.COPYSUBTERMSETMETHODNAMESPACE, termset.Group.Name, grup.Name, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);

                                    // For Move, the source's top-level terms are deleted and
                                    // committed one at a time, then the term set itself.
                                    if (action == OrganizeAction.Move)
                                    {
                                        foreach (Term term in termset.Terms)
                                        {
                                            term.Delete();
                                            taxStore.CommitAll();
                                        }
                                        termset.Delete();
                                        taxStore.CommitAll();
                                    }
                                }
                                catch (Exception ex)
                                {
                                    LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                    cs.AddActionEntry(Constants.COPYSUBTERMSETMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, ex.Message, Constants.ERROR);
                                    cs.AddAuditObjectEntry(tssname, grname, Constants.AUDIT_GROUPOBJECTTYPE, SPContext.Current.Web.Url);
                                    cs.AddAuditDetailsEntry(Constants.COPYSUBTERMSETMETHODNAMESPACE, grname, "", DateTime.UtcNow, ex.Message, Constants.ERROR);
                                }
                            }
                            tstore.CommitAll();
                            string redirected = SPContext.Current.Web.Url + "/_layouts/sporganizer/termstoremanagement.aspx";
                            LongOperation.End(redirected);
                        });
                    SPLongOperation.Begin(bopr1);
                }
                catch (Exception ex) { LoggingService.LogError(Constants.PRODUCTNAME, ex.Message); }
            }

            else if (TreeView1.SelectedNode.Depth >= 2 && nodedepth >= 2)
            {
                try
                {
                    Term srcterm = null;
                    SPLongOperation.BeginOperation bopr2 = null;
                    if (bopr2 == null)
                        bopr2 = new SPLongOperation.BeginOperation(LongOperation =>
                        {
                            // Terms can be pasted between term sets and terms in either direction,
                            // so four depth pairings are handled below, each with its own
                            // destination lookup.
                            string[] namepath = valuepath.Split(new string[] { "/" }, StringSplitOptions.RemoveEmptyEntries);
                            foreach (TermStore taxstores in session.TermStores)
                            {
                                try
                                {
                                    if (taxstores.Id == new Guid(namepath[0]))
                                    {
                                        taxStore = taxstores;
                                    }
                                }
                                catch (Exception ex) 
                                { 
                                    LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                }
                            }
                            // Term set to term set: the checked terms become top-level terms of
                            // the selected term set. The source term set is read from the third
                            // segment of the stored path, for audit names only.
                            if ((TreeView1.SelectedNode.Depth == 2) && (nodedepth == 2))
                            {
                                TermStore ts1 = null;
                                string[] strTerms = TreeView1.SelectedNode.ValuePath.Split(new string[] { "/" }, StringSplitOptions.RemoveEmptyEntries);
                                foreach (TermStore storename in session.TermStores)
                                {
                                    try
                                    {
                                        if (storename.Id == new Guid(strTerms[0]))
                                        {
                                            ts1 = storename;
                                        }
                                    }
                                    catch (Exception ex) 
                                    { 
                                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                    }
                                }
                                for (int i = 0; i <= (selectedvalue.Count - 1); i++)
                                {
                                    string tssname = "";
                                    string destTernNAme = "";
                                    string origTermName = "";
                                    try
                                    {
                                        TermSet srcts = taxStore.GetTermSet(new Guid(namepath[2]));
                                        // The destination term set is looked up in the store named
                                        // by the current node's path, so terms can be pasted into
                                        // a term set of another store.
                                        TermSet destts = ts1.GetTermSet(new Guid(TreeView1.SelectedValue));
                                        srcterm = taxStore.GetTerm(new Guid(selectedvalue[i]));
                                        tssname = srcts.Name;
                                        destTernNAme = destts.Name;
                                        origTermName = srcterm.Name;

                                        // The copied term is created at the top level of the
                                        // destination term set. Its first child level is copied
                                        // inline and deeper levels through CopySubTerms.
                                        Term destTerm = destts.CreateTerm(srcterm.Name, taxStore.DefaultLanguage);
                                        CopyTerm(srcterm, destTerm);
                                        if (srcterm.Terms.Count != 0)
                                        {
                                            foreach (Term subterm in srcterm.Terms)
                                            {
                                                Term destsubterm = destTerm.CreateTerm(subterm.Name, taxStore.DefaultLanguage);
                                                CopyTerm(subterm, destsubterm);
                                                if (subterm.Terms.Count != 0)
                                                {
                                                    CopySubTerms(subterm, destsubterm);
                                                }
                                            }
                                        }
                                        cs.AddActionEntry(Constants.COPYTERMMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);
                                        cs.AddAuditObjectEntry(srcterm.Name, srcts.Name, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Web.Url);
                                        cs.AddAuditDetailsEntry(Constants.COPYTERMMETHODNAMESPACE, srcts.Name, destts.Name, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);
                                        if (action == OrganizeAction.Move)
                                        {
                                            srcterm.Delete();
                                            taxStore.CommitAll();
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                        cs.AddActionEntry(Constants.COPYTERMMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, ex.Message, Constants.ERROR);
                                        cs.AddAuditObjectEntry(origTermName, origTermName, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Web.Url);
                                        cs.AddAuditDetailsEntry(Constants.COPYTERMMETHODNAMESPACE, tssname, destTernNAme, DateTime.UtcNow, ex.Message, Constants.ERROR);
                                    }
                                }
                                // One commit saves every term created in the destination store
                                // during this loop.
                                ts1.CommitAll();
                            }
                            else if ((TreeView1.SelectedNode.Depth > 2) && (nodedepth > 2))
                            {
                                TermStore tstore = null;
                                foreach (TermStore taxstores in session.TermStores)
                                {
                                    try
                                    {
                                        if (taxstores.Id == new Guid(namepath[0]))
                                        {
                                            taxStore = taxstores;
                                        }
                                    }
                                    catch (Exception ex) 
                                    { 
                                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                    }
                                }
                                string[] strTerms = TreeView1.SelectedNode.ValuePath.Split(new string[] { "/" }, StringSplitOptions.RemoveEmptyEntries);
                                foreach (TermStore storename in session.TermStores)
                                {
                                    try
                                    {
                                        if (storename.Id == new Guid(strTerms[0]))
                                        {
                                            tstore = storename;
                                        }
                                    }
                                    catch (Exception ex) 
                                    { 
                                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                    }
                                }
                                for (int i = 0; i <= (selectedvalue.Count - 1); i++)
                                {
                                    string tterm1 = "";
                                    string destTermName = "";
                                    string origTermName = "";
                                    try
                                    {
                                        // Term to term: the selected term is the destination, so
                                        // every copied term becomes its child.
                                        Term term2 = tstore.GetTerm(new Guid(TreeView1.SelectedNode.Value));
                                        srcterm = taxStore.GetTerm(new Guid(selectedvalue[i]));
                                        Term destTerm = term2.CreateTerm(srcterm.Name, taxStore.DefaultLanguage);
                                        tterm1 = srcterm.TermSet.Name;
                                        destTermName = destTerm.TermSet.Name;
                                        origTermName = srcterm.Name;
                                        CopyTerm(srcterm, destTerm);
                                        if (srcterm.Terms.Count != 0)
                                        {
                                            foreach (Term subterm in srcterm.Terms)
                                            {
                                                Term destsubterm = destTerm.CreateTerm(subterm.Name, taxStore.DefaultLanguage);
                                                CopyTerm(subterm, destsubterm);
                                                if (subterm.Terms.Count != 0)
                                                {
                                                    CopySubTerms(subterm, destsubterm);
                                                }
                                            }
                                        }
                                        cs.AddActionEntry(Constants.COPYTERMMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);
                                        cs.AddAuditObjectEntry(srcterm.Name, srcterm.TermSet.Name, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Web.Url);
                                        cs.AddAuditDetailsEntry(Constants.COPYTERMMETHODNAMESPACE, srcterm.TermSet.Name, destTerm.TermSet.Name, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);
                                        if (action == OrganizeAction.Move)
                                        {
                                            srcterm.Delete();
                                            taxStore.CommitAll();
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                        cs.AddActionEntry(Constants.COPYTERMMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, ex.Message, Constants.ERROR);
                                        cs.AddAuditObjectEntry(origTermName, tterm1, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Web.Url);
                                        cs.AddAuditDetailsEntry(Constants.COPYTERMMETHODNAMESPACE, tterm1, "", DateTime.UtcNow, ex.Message, Constants.ERROR);
                                    }
                                }
                                // The destination store is committed once after all checked terms
                                // have been processed.
                                tstore.CommitAll();
                            }
                            else if ((TreeView1.SelectedNode.Depth == 2) && (nodedepth > 2))
                            {
                                TermStore tstore = null;
                                foreach (TermStore taxstores in session.TermStores)
                                {
                                    try
                                    {
                                        if (taxstores.Id == new Guid(namepath[0]))
                                        {
                                            taxStore = taxstores;
                                        }
                                    }
                                    catch (Exception ex) 
                                    { 
                                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                    }
                                }
                                string[] strTerms = TreeView1.SelectedNode.ValuePath.Split(new string[] { "/" }, StringSplitOptions.RemoveEmptyEntries);
                                foreach (TermStore storename in session.TermStores)
                                {
                                    try
                                    {
                                        if (storename.Id == new Guid(strTerms[0]))
                                        {
                                            tstore = storename;
                                        }
                                    }
                                    catch (Exception ex) 
                                    { 
                                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                    }
                                }
                                for (int i = 0; i <= (selectedvalue.Count - 1); i++)
                                {
                                    try
                                    {
                                        // Term to term set: the sources were children of a term
                                        // and become top-level terms of the selected term set.
                                        TermSet tterm1 = tstore.GetTermSet(new Guid(TreeView1.SelectedNode.Value));
                                        srcterm = taxStore.GetTerm(new Guid(selectedvalue[i]));
                                        Term destTerm = tterm1.CreateTerm(srcterm.Name, taxStore.DefaultLanguage);
                                        CopyTerm(srcterm, destTerm);
                                        if (srcterm.Terms.Count != 0)
                                        {
                                            foreach (Term subterm in srcterm.Terms)
                                            {
                                                Term destsubterm = destTerm.CreateTerm(subterm.Name, taxStore.DefaultLanguage);
                                                CopyTerm(subterm, destsubterm);
                                                if (subterm.Terms.Count != 0)
                                                {
                                                    CopySubTerms(subterm, destsubterm);
                                                }
                                            }
                                        }
                                        cs.AddActionEntry(Constants.COPYTERMMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);
                                        cs.AddAuditObjectEntry(srcterm.Name, srcterm.TermSet.Name, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Web.Url);
                                        cs.AddAuditDetailsEntry(Constants.COPYTERMMETHODNAMESPACE, srcterm.TermSet.Name, tterm1.Name, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);
                                        // The move deletes the source after the success audit,
                                        // which reads the term's name and term set.
                                        if (action == OrganizeAction.Move)
                                        {
                                            srcterm.Delete();
                                            taxStore.CommitAll();
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                        cs.AddActionEntry(Constants.COPYTERMMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, ex.Message, Constants.ERROR);
                                        cs.AddAuditObjectEntry(srcterm.Name, srcterm.TermSet.Name, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Web.Url);
                                        cs.AddAuditDetailsEntry(Constants.COPYTERMMETHODNAMESPACE, srcterm.TermSet.Name, "", DateTime.UtcNow, ex.Message, Constants.ERROR);
                                    }
                                }
                                tstore.CommitAll();
                            }
                            else if ((TreeView1.SelectedNode.Depth > 2) && (nodedepth == 2))
                            {
                                TermStore tstore = null;
                                foreach (TermStore taxstores in session.TermStores)
                                {
                                    try
                                    {
                                        if (taxstores.Id == new Guid(namepath[0]))
                                        {
                                            taxStore = taxstores;
                                        }
                                    }
                                    catch (Exception ex) 
                                    { 
                                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                    }
                                }
                                string[] strTerms = TreeView1.SelectedNode.ValuePath.Split(new string[] { "/" }, StringSplitOptions.RemoveEmptyEntries);
                                foreach (TermStore storename in session.TermStores)
                                {
                                    try
                                    {
                                        if (storename.Id == new Guid(strTerms[0]))
                                        {
                                            tstore = storename;
                                        }
                                    }
                                    catch (Exception ex) 
                                    { 
                                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                    }
                                }
                                for (int i = 0; i <= (selectedvalue.Count - 1); i++)
                                {
                                    string tsname = "";
                                    string origTerm = "";
                                    string tname = "";
                                    try
                                    {
                                        // Term set to term: the sources were top-level terms of a
                                        // term set and become children of the selected term.
                                        Term tterm1 = tstore.GetTerm(new Guid(TreeView1.SelectedNode.Value));
                                        srcterm = taxStore.GetTerm(new Guid(selectedvalue[i]));
                                        Term destTerm = tterm1.CreateTerm(srcterm.Name, taxStore.DefaultLanguage);
                                        origTerm = srcterm.Name;
                                        tsname = srcterm.TermSet.Name;
                                        tname = destTerm.TermSet.Name;
                                        CopyTerm(srcterm, destTerm);
                                        if (srcterm.Terms.Count != 0)
                                        {
                                            foreach (Term subterm in srcterm.Terms)
                                            {
                                                Term destsubterm = destTerm.CreateTerm(subterm.Name, taxStore.DefaultLanguage);
                                                CopyTerm(subterm, destsubterm);
                                                if (subterm.Terms.Count != 0)
                                                {
                                                    CopySubTerms(subterm, destsubterm);
                                                }
                                            }
                                        }
                                        // This case commits the destination after each term and
                                        // before its audit entries, rather than once after the
                                        // loop.
                                        tstore.CommitAll();
                                        cs.AddActionEntry(Constants.COPYTERMMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);
                                        cs.AddAuditObjectEntry(origTerm, tsname, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Web.Url);
                                        cs.AddAuditDetailsEntry(Constants.COPYTERMMETHODNAMESPACE, tsname, destTerm.TermSet.Name, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);
                                        if (action == OrganizeAction.Move)
                                        {
                                            srcterm.Delete();
                                            taxStore.CommitAll();
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                                        cs.AddActionEntry(Constants.COPYTERMMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, ex.Message, Constants.ERROR);
                                        cs.AddAuditObjectEntry(origTerm, tsname, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Web.Url);
                                        cs.AddAuditDetailsEntry(Constants.COPYTERMMETHODNAMESPACE, tsname, "", DateTime.UtcNow, ex.Message, Constants.ERROR);
                                    }
                                }
                            }
                            // Every term pairing ends with the same redirect, whether or not any
                            // term was copied.
                            string redirected = SPContext.Current.Web.Url + "/_layouts/sporganizer/termstoremanagement.aspx";
                            LongOperation.End(redirected);
                        });

                    SPLongOperation.Begin(bopr2);
                }
                catch (Exception ex) { LoggingService.LogError(Constants.PRODUCTNAME, ex.Message); }
            }
            else
            {
                // Mismatched depths end here with an alert and no change, for example groups
                // copied from a store node and pasted on a term set node (0 and 2).
                Page.ClientScript.RegisterStartupScript(GetType(), Constants.ALERTMSGHEADER, Constants.ALERTMSGFORPASTE, true);
            }
        }

        /// <summary>
        /// Recursive deep copy. For each child of orig it creates a child with the same name under
        /// copy, in the source store's default language, then copies the description and tagging
        /// flag through CopyTerm. It recurses when that child has children. Each copied child gets
        /// a success audit entry. A failing child is logged with names captured before the attempt,
        /// and its siblings continue.
        /// </summary>
        private void CopySubTerms(Term orig, Term copy)
        {
            try
            {
                if (orig.Terms.Count != 0)
                {
                    foreach (Term subterm in orig.Terms)
                    {
                        // Both names are read before the try so the error audit can use them even
                        // if creating the copy fails.
                        string termName = subterm.Name;
                        string termSetName = subterm.TermSet.Name;
                        try
                        {
                            Term destTerm = copy.CreateTerm(subterm.Name, orig.TermStore.DefaultLanguage);
                            CopyTerm(subterm, destTerm);
                            if (subterm.Terms.Count != 0)
                            {
                                CopySubTerms(subterm, destTerm);
                            }
                            cs.AddActionEntry(Constants.COPYTERMMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);
                            cs.AddAuditObjectEntry(subterm.Name, subterm.TermSet.Name, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Web.Url);
                            cs.AddAuditDetailsEntry(Constants.COPYTERMMETHODNAMESPACE, subterm.TermSet.Name, destTerm.TermSet.Name, DateTime.UtcNow, Constants.SUCCESS, Constants.SUCCESSMSG);
                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
                            cs.AddActionEntry(Constants.COPYTERMMETHODNAMESPACE, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, ex.Message, Constants.ERROR);
                            cs.AddAuditObjectEntry(termName, termSetName, Constants.AUDITTERMSETOBJECTTYPE, SPContext.Current.Web.Url);
                            cs.AddAuditDetailsEntry(Constants.COPYTERMMETHODNAMESPACE, termSetName, "", DateTime.UtcNow, ex.Message, Constants.ERROR);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
            }
        }

        /// <summary>
        /// Adds an inline script that, when the window loads, opens the "custWnd" window through
        /// radopen and then points it at the organize popup with the method and count in the query
        /// string. With selectedCount 3 and Copy, the {0} slot receives "3" followed by the copy
        /// constant's text, placed after the JavaScript "+". Neither URL line is written when
        /// action is neither value.
        /// </summary>
        private void popDialogue()
        {
            StringBuilder sbuilder = new StringBuilder();

            sbuilder.AppendLine("<script type=\"text/javascript\">");
            sbuilder.AppendLine("window.onload = function () {");
            sbuilder.AppendLine("var oWnd = radopen(null, \"custWnd\");");
            // The zero-delay setTimeout runs setUrl on a later turn of the browser's event loop,
            // after the radopen call has returned.
            sbuilder.AppendLine("setTimeout(function () {");

            if (action == OrganizeAction.Copy)
            {
                sbuilder.AppendLine(string.Format("oWnd.setUrl(\"Popups/Organize.aspx?Method=Copy&CopiedNos=\" + {0});",selectedCount + Constants.PLACETOCOPYPARAATE));
            }

            if (action == OrganizeAction.Move)
            {
                sbuilder.AppendLine(string.Format("oWnd.setUrl(\"Popups/Organize.aspx?Method=Move&MovedNos=\" + {0});",selectedCount + Constants.PLACETOMOVEPARAATE));
            }
            sbuilder.AppendLine("}, 0);");
            sbuilder.AppendLine("return false;");
            sbuilder.AppendLine("}");
            sbuilder.AppendLine("</script>");

            // The script is added as a LiteralControl at the end of the page's controls. Assigning
            // window.onload replaces any onload handler set earlier on the page.
            this.Page.Controls.Add(new LiteralControl(sbuilder.ToString()));
        }

        /// <summary>
        /// Copies the description, group managers and contributors onto the new group. Each account
        /// name is the entry's DisplayName with one constant substring replaced by another.
        /// EnsureUser resolves that name on the current web, and the resulting LoginName is added.
        /// Any failure stops the rest of the copying for this group and is only logged, so the new
        /// group stays in place with whatever was copied so far.
        /// </summary>
        private void CopyGroup(Group orig, Group Copy)
        {

            try
            {
                SPWeb oWeb = SPContext.Current.Web;
                Copy.Description = orig.Description;
                foreach (SPAce<TaxonomyRights> gm in orig.GroupManagers)
                {
                    String ownr = gm.DisplayName.Replace(Constants.AUDITSPLITTERR, Constants.HYPENSEPERATOR);
                    SPUser spu = oWeb.EnsureUser(ownr);
                    Copy.AddGroupManager(spu.LoginName);
                }
                foreach (SPAce<TaxonomyRights> con in orig.Contributors)
                {
                    String ownr = con.DisplayName.Replace(Constants.AUDITSPLITTERR, Constants.HYPENSEPERATOR);
                    SPUser spu = oWeb.EnsureUser(ownr);
                    Copy.AddContributor(spu.LoginName);
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
            }
        }

        /// <summary>
        /// Copies the description, the open-for-creation and tagging flags, the owner and the
        /// stakeholders onto the new term set. Owner and stakeholder names are resolved through
        /// EnsureUser on the current web before they are assigned. A failure stops the remaining
        /// assignments and is only logged.
        /// </summary>
        private void CopyTermSet(TermSet orig, TermSet Copy)
        {
            try
            {
                SPWeb oWeb = SPContext.Current.Web;
                Copy.Description = orig.Description;
                Copy.IsOpenForTermCreation = orig.IsOpenForTermCreation;
                Copy.IsAvailableForTagging = orig.IsAvailableForTagging;
                SPUser spu = oWeb.EnsureUser(orig.Owner);
                Copy.Owner = spu.LoginName;
                foreach (string stake in orig.Stakeholders)
                {
                    SPUser spu1 = oWeb.EnsureUser(stake);
                    Copy.AddStakeholder(spu1.LoginName);
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
            }
        }

        /// <summary>
        /// Sets only the description in the source store's default language and the tagging flag.
        /// The term's name was already given by the CreateTerm call that made copy.
        /// </summary>
        private void CopyTerm(Term orig, Term copy)
        {
            try
            {
                copy.SetDescription(orig.GetDescription().ToString(), orig.TermStore.DefaultLanguage);
                copy.IsAvailableForTagging = orig.IsAvailableForTagging;
            }

            catch (Exception ex)
            {
                LoggingService.LogError(Constants.PRODUCTNAME, ex.Message);
            }
        }

        /// <summary>
        /// Export allows store, group and term set nodes that have children. Term nodes (depth
        /// above 2) and nodes without children get an alert instead. ExportTermStore returns a file
        /// path, or a constant meaning the export was aborted. The file is sent as the response
        /// body, deleted, and the response is ended.
        /// </summary>
        protected void lnkExportTerm_OnClick(object sender, EventArgs e)
        {
            try
            {
                if (TreeView1.SelectedNode.Depth > 2)
                {
                    Page.ClientScript.RegisterStartupScript(GetType(), Constants.ALERTMSGHEADER, Constants.ALERTNOSELECTEXPORT, true);
                }
                else if (TreeView1.SelectedNode.ChildNodes.Count == 0)
                {
                    Page.ClientScript.RegisterStartupScript(GetType(), Constants.ALERTMSGHEADER, Constants.ALERTNOCHILDEXPORT, true);
                }
                else
                {
                    ExportTermStore obj = new ExportTermStore();
                    // The node's depth, Guid, ValuePath and display text are passed so the
                    // exporter knows which object and which level to write.
                    string Outputlocation = obj.exportMethod(TreeView1.SelectedNode.Depth, new Guid(TreeView1.SelectedNode.Value), TreeView1.SelectedNode.ValuePath, TreeView1.SelectedNode.Text);
                    if (Outputlocation != Constants.OPERATIONABORT)
                    {
                        // Content-Length is taken from the file size before sending. The file is
                        // deleted only after Flush has pushed the transmitted content to the
                        // client.
                        FileInfo file = new System.IO.FileInfo(Outputlocation);
                        Response.Clear();
                        Response.AddHeader(Constants.FILEHEADER, Constants.FILEHEADERNAME + file.Name);
                        Response.AddHeader(Constants.LENGTHHEADER, file.Length.ToString());
                        Response.ContentType = Constants.CONTENTTYPE;
                        Response.TransmitFile(file.FullName);
                        Response.Flush();
                        file.Delete();
                        Response.End();
                    }
                }
            }
            catch (Exception ex) { LoggingService.LogError(Constants.PRODUCTNAME, ex.Message); }
        }
    }
}
