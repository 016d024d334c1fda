 /*
  * Runs a SharePoint application page where the user picks a destination list through cascading
  * pickers (web application, site collection, web, list), collects source lists of a compatible
  * type, maps their default-view columns to destination columns in a grid, and optionally sets up
  * to five filter rows. The merge itself is handed to a service proxy inside a long-running
  * operation, which then redirects. Each picker handler rebuilds every control below it from the
  * current selections, so handlers must run in picker order to stay consistent. Every selected
  * source list stores its web and site collection IDs in its item Value, which later handlers
  * parse to reopen the list. Every SPSite and SPWeb opened is registered with Track and released
  * when the page unloads.
  */
 using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.WebPartPages;
using System.Web;
using SPOrganizer.CONTROLTEMPLATES.sporganizer;
namespace SPOrganizer.Layouts.sporganizer
{
    public partial class MergeLists : SPOLayoutPageBase
    {
        /// <summary>
        /// Holds one CAML query string per selected source list, in the order of lstSelectedLsts.
        /// btnMerge_Click fills it only when chkFilterQuery is checked; otherwise the empty list
        /// created here is what reaches the merge service.
        /// </summary>
        List<string> filterQueries = new List<string>();

        /// <summary>
        /// Matches the five filter controls Filter1 to Filter5 inside pnl. The add and hide
        /// handlers compare the count of visible filter controls against it to decide which link to
        /// show.
        /// </summary>
        const int totalControls = 5;
        protected UserControl lictbar;
        protected SPLinkButton licenseHyperLinkButton;

        protected UserControl tlbPageTitle;
        protected Label lblPageTitle;
        protected ImageButton ImageButton1;
        protected Panel importpanel;
        protected UserControl lstSelectSection1;
        protected EncodedLiteral lstselectionliteral1;
        protected UserControl lstctrlSection1;
        protected DropDownList drpwebapp;
        protected DropDownList drpDestSite;
        protected DropDownList drpDestinationWeb;
        protected DropDownList drpDestList;
        protected UserControl lstSelectSection;
        protected EncodedLiteral lstselectionliteral;
        protected EncodedLiteral litNote;
        protected BulletedList blist;
        protected UserControl lstctrlSection;
        protected DropDownList drpsrcwebapp;
        protected DropDownList drpsrcsite;
        protected DropDownList drpSrcWeb;
        protected ListBox lstSrcList;
        protected Button btnAdd;
        protected Button btnRemove;
        protected ListBox lstSelectedLsts;
        protected UserControl columnmappingsection;
        protected EncodedLiteral columnmappingliteral;
        protected UserControl columnmappingcontrol;
        protected EncodedLiteral emptyLiteral;
        protected SPGridView grdUpdateDetails;
        protected UserControl overwritesection;
        protected EncodedLiteral literalOverwrite;
        protected UserControl overwriteControls;
        protected RadioButtonList RadioButtonList1;
        protected UserControl lookupsection;
        protected EncodedLiteral literallookuplist;
        protected UserControl InputFormControl1;
        protected RadioButton rdblookupYes;
        protected RadioButton RadioButton1;
        protected UserControl Referencesection;
        protected EncodedLiteral literalReference;
        protected UserControl ReferenceControl;
        protected DropDownList drpReferenceColumn;
        protected UserControl filtersection;
        protected CheckBox chkFilterQuery;
        protected EncodedLiteral EncodedLiteral1;
        protected BulletedList blistfilter;
        protected UserControl filtercontrols;
        protected UpdatePanel up1;
        protected Panel pnl;
        protected UserControl Filter1;
        protected UserControl Filter2;
        protected UserControl Filter3;
        protected UserControl Filter4;
        protected UserControl Filter5;
        protected LinkButton lnkBtnAddMoreColumn;
        protected LinkButton lnkBtnHideColumn;
        protected UserControl btnsection;
        protected Button btnMerge;
        protected EncodedLiteral EncodedLiteral2;
        protected ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow1;
        protected EncodedLiteral EncodedLiteral3;
        protected ClusteredDirectionalSeparatorArrow ClusteredDirectionalSeparatorArrow2;
        protected EncodedLiteral EncodedLiteral4;
        
        public Guid srcListId { get; set; }
        public Guid destlistId { get; set; }
        public string FieldDisplayName { get; set; }
        public string FieldValue { get; set; }
        public string MappingValue { get; set; }
        public string url { get; set; }
        public List<string> mappcol { get; set; }
        /// <summary>
        /// srcmappingColumns and destmappingColumns are filled together from the checked grid rows
        /// in btnMerge_Click, so entry i of one pairs with entry i of the other.
        /// </summary>
        public List<string> srcmappingColumns { get; set; }
        public List<string> destmappingColumns { get; set; }


        #region "constructor"
        public MergeLists()
        {
        }
        #endregion

        /// <summary>
        /// Sites and webs opened while handling the request. They are released in reverse order
        /// when the page unloads.
        /// </summary>
        private readonly List<IDisposable> openedObjects = new List<IDisposable>();

        /// <summary>
        /// Registers a disposable with openedObjects and hands the same object back, so a call can
        /// wrap an expression in place, including inside a LINQ select where each SPWeb is
        /// registered as the query is enumerated.
        /// </summary>
        private T Track<T>(T item) where T : IDisposable
        {
            openedObjects.Add(item);
            return item;
        }

        protected override void OnUnload(EventArgs e)
        {
            // Walks backwards so objects opened later, such as webs opened from a site, are
            // disposed before the objects they came from.
            for (int i = openedObjects.Count - 1; i >= 0; i--)
            {
                openedObjects[i].Dispose();
            }
            // Emptying the list means a second unload pass finds nothing and disposes nothing
            // twice.
            openedObjects.Clear();
            base.OnUnload(e);
        }
        /// <summary>
        /// On the first request only, applies the licence checks (which may redirect away), then
        /// seeds every picker: web applications, the sites of the first web application, the webs
        /// of the first site, the lists of the first web, the reference-column dropdown and the
        /// source list box. Postbacks skip all of this and rely on view state, leaving each handler
        /// to rebuild what lies below the control that changed.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            
            if (!Page.IsPostBack)
            {
                // The hide link starts hidden; lnkBtnAddMoreColumn_Click turns it on once another
                // filter row is shown, and lnkBtnHideColumn_Click hides it again when only one row
                // is left.
                lnkBtnHideColumn.Visible = false;
                ZalvaVik.Fennodex_LicWebEvaluation myeval = new ZalvaVik.Fennodex_LicWebEvaluation();
               SPOrganizer.Common.Model.EvalChecker check = new global::SPOrganizer.Common.Model.EvalChecker();
                bool valid1 = check.CheckEval(false, false);
                // The licence state is read from Product.EvalType after the CheckEval call. An
                // expired state sends the user to the price page; these redirect flags resolve the
                // path against the layouts folder and honour a Source query parameter.
                if (SPOrganizer.Common.Model.Product.EvalType == SPOrganizer.Common.Model.Product.EvalTypeEnum.Expired)
                {
                    SPUtility.Redirect(GlobalVariable.PricePageRedirectUrl, SPRedirectFlags.RelativeToLayoutsPage | SPRedirectFlags.Trusted | SPRedirectFlags.UseSource, Context);
                }
                if (SPOrganizer.Common.Model.Product.EvalType == SPOrganizer.Common.Model.Product.EvalTypeEnum.Eval)
                {
                    // Builds the banner by joining the day constant text with the current day and
                    // the total period, for example day 12 of a 30-day period gives the prefix,
                    // "12", the day text, "30" and the remaining-licence text, in that order.
                    licenseHyperLinkButton.Text = string.Concat(GlobalVariable.ProductDaysLeftConst,
                        myeval.GetNthDay().ToString(), GlobalVariable.DayConst, myeval.GetTotalPeriod().ToString(), GlobalVariable.RemainingLicenseConst);
                    licenseHyperLinkButton.NavigateUrl = SPContext.Current.Web.Url + GlobalVariable.LicensePagePath;
                    var prox = DORNEMEX.Service.DORNEMEXServiceClient.GetProxy();
                    List<string> licensedetails = prox.LicenseDetails();
                    // The fifth entry of the licence details is compared with the current site
                    // collection URL; any mismatch redirects to the price page, and a value equal
                    // to GlobalVariable.TrialVersion redirects to the Expirediv page instead.
                    string licensesitecollection = licensedetails[4];
                    if (!string.Equals(SPContext.Current.Site.Url, licensesitecollection))
                    {
                        SPUtility.Redirect(GlobalVariable.PricePageRedirectUrl, SPRedirectFlags.RelativeToLayoutsPage | SPRedirectFlags.Trusted | SPRedirectFlags.UseSource, Context);
                    }
                    if (string.Equals(licensesitecollection, GlobalVariable.TrialVersion))
                    {
                        SPUtility.Redirect(GlobalVariable.Expirediv, SPRedirectFlags.RelativeToLayoutsPage | SPRedirectFlags.Trusted | SPRedirectFlags.UseSource, Context);
                    }

                }
                if (SPOrganizer.Common.Model.Product.EvalType == SPOrganizer.Common.Model.Product.EvalTypeEnum.NFRLicense)
                {
                    licenseHyperLinkButton.Text = string.Concat(GlobalVariable.ProductDaysLeftConst,
                        myeval.GetNthDay().ToString(), GlobalVariable.DayConst, myeval.GetTotalPeriod().ToString(), GlobalVariable.RemainingLicenseConst);


                }

                // With either the overall or the library licence type, the licence bar and its
                // link are hidden, whatever the evaluation branch above set as text.
                if (SPOrganizer.Common.Model.Product.LicenseType == GlobalVariable.License_overall || SPOrganizer.Common.Model.Product.LicenseType == GlobalVariable.License_Library)
                {
                    lictbar.Visible = false;
                    licenseHyperLinkButton.Visible = false;
                }
                if (SPOrganizer.Common.Model.Product.EvalType == SPOrganizer.Common.Model.Product.EvalTypeEnum.Consulting)
                {
                    // A consulting licence only redirects once its evaluation period flag reports
                    // expiry; otherwise the page loads normally.
                    if (SPOrganizer.Common.Model.Product.isEvalPeriodExpired)
                        SPUtility.Redirect(GlobalVariable.PricePageRedirectUrl, SPRedirectFlags.RelativeToLayoutsPage | SPRedirectFlags.Trusted | SPRedirectFlags.UseSource, Context);

                }
                drpwebapp.Items.Clear();
                drpsrcwebapp.Items.Clear();
                var webapps = SPWebService.ContentService.WebApplications;
                // Only web applications that contain at least one site collection are offered,
                // ordered by Name descending, and projected to anonymous Id/Name pairs for
                // binding.
                var webapplist = from webappname in webapps.Cast<SPWebApplication>().Where(webappname => webappname.Sites.Count != 0)
                                 orderby webappname.Name descending
                                 select new { Id = webappname.Id, Name = webappname.Name };
                drpwebapp.DataSource = webapplist.ToList();
                drpwebapp.DataMember = GlobalVariable.Id;
                drpwebapp.DataTextField = GlobalVariable.Name;
                // The value field is the name, and handlers later look the web application up by
                // the item text through the WebApplications name indexer, so text and name must
                // stay the same.
                drpwebapp.DataValueField = GlobalVariable.Name;
                drpwebapp.DataBind();
                // ToList runs the deferred query a second time; both dropdowns receive the same
                // web applications in the same order.
                drpsrcwebapp.DataSource = webapplist.ToList();
                drpsrcwebapp.DataMember = GlobalVariable.Id;
                drpsrcwebapp.DataTextField = GlobalVariable.Name;
                drpsrcwebapp.DataValueField = GlobalVariable.Name;
                drpsrcwebapp.DataBind();

                // The first entry of drpwebapp supplies the site list for both the destination and
                // the source pickers, so both sides start on the same web application, matching
                // the first entry of drpsrcwebapp.
                SPWebApplication webapp = SPWebService.ContentService.WebApplications[drpwebapp.Items[0].Text];
                foreach (SPSite site in webapp.Sites)
                {
                    drpDestSite.Items.Add(site.Url);
                    drpsrcsite.Items.Add(site.Url);
                    // Only the URL is kept, so each site object from the enumeration is released
                    // straight away instead of being tracked.
                    site.Dispose();
                }
                emptyLiteral.Visible = true;
                // Both pickers were filled from the same site list, so the destination and source
                // start on the same site collection URL.
                SPSite destsite = Track(new SPSite(drpDestSite.Items[0].Text));
                SPSite srcsite = Track(new SPSite(drpsrcsite.Items[0].Text));
                // The query is deferred; each web is tracked only when ToList enumerates it during
                // binding below, so every web in AllWebs stays open until the page unloads.
                var alldestweb = from web in destsite.AllWebs.Cast<SPWeb>()
                                 select new { Id = Track(web).ID, Url = web.Url, RelURL = web.ServerRelativeUrl };
                var allsrcweb = from web in srcsite.AllWebs.Cast<SPWeb>()
                                select new { Id = Track(web).ID, Url = web.Url, RelURL = web.ServerRelativeUrl };


                // Each web entry shows its absolute URL but carries its server-relative URL as
                // value, which is the form OpenWeb receives throughout the page.
                drpSrcWeb.DataSource = allsrcweb.ToList();
                drpSrcWeb.DataMember = GlobalVariable.RelURL;
                drpSrcWeb.DataTextField = GlobalVariable.Url;
                drpSrcWeb.DataValueField = GlobalVariable.RelURL;
                drpSrcWeb.DataBind();
                drpDestinationWeb.DataSource = alldestweb.ToList();
                drpDestinationWeb.DataMember = GlobalVariable.RelURL;
                drpDestinationWeb.DataTextField = GlobalVariable.Url;
                drpDestinationWeb.DataValueField = GlobalVariable.RelURL;
                drpDestinationWeb.DataBind();
                // Opens the first web on each side; since both sides list the same site's webs in
                // the same order, these are the same web on first load.
                SPWeb srcweb = Track(srcsite.OpenWeb(drpSrcWeb.Items[0].Value));
                SPWeb destweb = Track(destsite.OpenWeb(drpDestinationWeb.Items[0].Value));
                srcweb.AllowUnsafeUpdates = true;
                destweb.AllowUnsafeUpdates = true;
                // Destination candidates are the visible lists that are not application lists and
                // not the user information list.
                var destliststmp = from lst in destweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && !lst.Hidden && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                   select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                var srclists = from lst in srcweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && !lst.Hidden && lst.BaseTemplate != SPListTemplateType.UserInfo)
                               select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                drpDestList.DataSource = destliststmp.ToList();
                // The list ID is the value, but every later lookup goes through the list title
                // held in the item text.
                drpDestList.DataMember = GlobalVariable.ID;
                drpDestList.DataValueField = GlobalVariable.ID;
                drpDestList.DataTextField = GlobalVariable.Title;
                drpDestList.DataBind();



                // The first destination list in the bound order is the initial selection, fetched
                // from the web by its title.
                SPList destList_ = destweb.Lists[drpDestList.Items[0].Text];

                // A reference column can only be picked when the destination is not a document
                // library; for libraries the dropdown stays filled but disabled.
                if (destList_.BaseType != SPBaseType.DocumentLibrary)
                {
                    drpReferenceColumn.Enabled = true;
                }
                else
                {
                    drpReferenceColumn.Enabled = false;
                }
                drpReferenceColumn.Items.Clear();
                SPView view = destList_.DefaultView;
                SPViewFieldCollection viewfieldcol = view.ViewFields;
                StringCollection dv = viewfieldcol.ToStringCollection();



                // Lists the titles of the destination's default-view fields, skipping any field
                // whose lowercased name equals GlobalVariable.ContentType; GetField resolves each
                // view field name to its field object.
                foreach (var item in dv)
                {
                    if (item.ToLower() != GlobalVariable.ContentType)
                    {
                        var field = destList_.Fields.GetField(item);
                        drpReferenceColumn.Items.Add(field.Title);
                    }


                }



                // The source list box only offers lists with the same base type as the destination
                // list. On first load it reads the destination web, which here is the same web the
                // source picker points at.
                switch ((destList_.BaseType))
                {
                    case SPBaseType.GenericList:
                        var genericlist = from lst in destweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.GenericList && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                          select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                        lstSrcList.DataSource = genericlist.ToList();
                        lstSrcList.DataMember = GlobalVariable.ID;
                        lstSrcList.DataValueField = GlobalVariable.ID;
                        lstSrcList.DataTextField = GlobalVariable.Title;
                        lstSrcList.DataBind();
                        break;
                    case SPBaseType.DocumentLibrary:
                        var doclibtype = from lst in destweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.DocumentLibrary && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                         select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                        lstSrcList.DataSource = doclibtype.ToList();
                        lstSrcList.DataMember = GlobalVariable.ID;
                        lstSrcList.DataValueField = GlobalVariable.ID;
                        lstSrcList.DataTextField = GlobalVariable.Title;
                        lstSrcList.DataBind();
                        break;
                    case SPBaseType.UnspecifiedBaseType:
                        // For the unspecified base type the base type alone is too broad, so
                        // sources must also share the destination's base template.
                        var completeList = from lst in destweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.UnspecifiedBaseType && lst.BaseTemplate == destList_.BaseTemplate && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                           select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                        lstSrcList.DataSource = completeList.ToList();
                        lstSrcList.DataMember = GlobalVariable.ID;
                        lstSrcList.DataValueField = GlobalVariable.ID;
                        lstSrcList.DataTextField = GlobalVariable.Title;
                        lstSrcList.DataBind();
                        break;
                    case SPBaseType.Survey:
                        var survey = from lst in destweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.Survey && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                     select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                        lstSrcList.DataSource = survey.ToList();
                        lstSrcList.DataMember = GlobalVariable.ID;
                        lstSrcList.DataValueField = GlobalVariable.ID;
                        lstSrcList.DataTextField = GlobalVariable.Title;
                        lstSrcList.DataBind();
                        break;
                    case SPBaseType.DiscussionBoard:
                        var discussi = from lst in destweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.DiscussionBoard && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                       select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                        lstSrcList.DataSource = discussi.ToList();
                        lstSrcList.DataMember = GlobalVariable.ID;
                        lstSrcList.DataValueField = GlobalVariable.ID;
                        lstSrcList.DataTextField = GlobalVariable.Title;
                        lstSrcList.DataBind();
                        break;
                    default:
                        // Any other base type falls back to every visible, non-application list
                        // except the user information list, with no type match required.
                        var defaultlist = from lst in destweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                          select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                        lstSrcList.DataSource = defaultlist.ToList();
                        lstSrcList.DataMember = GlobalVariable.ID;
                        lstSrcList.DataValueField = GlobalVariable.ID;
                        lstSrcList.DataTextField = GlobalVariable.Title;
                        lstSrcList.DataBind();
                        break;
                }



            }
        }



        /// <summary>
        /// When the destination list changes, the chosen sources and the mapping grid are dropped
        /// because their mappings referred to the previous list's columns. The reference-column
        /// dropdown is rebuilt from the new list's default view and the source list box is refilled
        /// from the source web, filtered by the new list's base type.
        /// </summary>
        protected void drpDestList_OnSelectedIndexChanged(object sender, EventArgs e)
        {

            lstSelectedLsts.Items.Clear();
            grdUpdateDetails.Visible = false;
            emptyLiteral.Visible = true;
            SPSite srcsite = Track(new SPSite(drpsrcsite.SelectedItem.Text));
            SPSite destsite = Track(new SPSite(drpDestSite.SelectedItem.Text));
            SPWeb srcweb = Track(srcsite.OpenWeb(drpSrcWeb.SelectedItem.Value));
            SPWeb destweb = Track(destsite.OpenWeb(drpDestinationWeb.SelectedItem.Value));
            // The destination list is found by the title shown in the dropdown, not by its ID
            // value.
            var destList = destweb.Lists[drpDestList.SelectedItem.Text];
            if (destList.BaseType != SPBaseType.DocumentLibrary)
            {
                drpReferenceColumn.Enabled = true;
            }
            else
            {
                drpReferenceColumn.Enabled = false;
            }
            drpReferenceColumn.Items.Clear();
            SPView view = destList.DefaultView;
            SPViewFieldCollection viewfieldcol = view.ViewFields;
            StringCollection dv = viewfieldcol.ToStringCollection();



            foreach (var item in dv)
            {
                if (item.ToLower() != GlobalVariable.ContentType)
                {
                    var field = destList.Fields.GetField(item);
                    drpReferenceColumn.Items.Add(field.Title);
                }


            }
            // Same type filter as on first load, but now the candidates come from the currently
            // selected source web rather than the destination web.
            switch ((destList.BaseType))
            {
                case SPBaseType.GenericList:
                    var genericlist = from lst in srcweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.GenericList && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                      select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = genericlist.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.DocumentLibrary:
                    var doclibtype = from lst in srcweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.DocumentLibrary && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                     select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = doclibtype.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.UnspecifiedBaseType:
                    // Unspecified-type sources must also share the destination's base template, as
                    // on first load.
                    var completeList = from lst in srcweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.UnspecifiedBaseType && lst.BaseTemplate == destList.BaseTemplate && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                       select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = completeList.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.Survey:
                    var survey = from lst in srcweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.Survey && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                 select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = survey.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.DiscussionBoard:
                    var discussi = from lst in srcweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.DiscussionBoard && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                   select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = discussi.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                default:
                    var defaultlist = from lst in srcweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                      select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = defaultlist.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;


            }

        }



        /// <summary>
        /// Gathers the column mappings, optional filter queries and the chosen source lists from
        /// the page controls, then calls MergeLists on the service proxy inside an SPLongOperation.
        /// On success the page redirects to the merge page; on failure the message is logged and
        /// shown on the error page.
        /// </summary>
        protected void btnMerge_Click(object sender, EventArgs e)
        {
            Microsoft.SharePoint.SPLongOperation.BeginOperation lt = null;
          
            emptyLiteral.Visible = false;
            lt = null;
                     
            SPSite srcsite = Track(new SPSite(drpsrcsite.SelectedItem.Text));
            SPSite destsite = Track(new SPSite(drpDestSite.SelectedItem.Text));
            // This web is opened from the selected item text; it is replaced inside the delegate
            // before its ID is used.
            var destWeb = Track(destsite.OpenWeb(drpDestinationWeb.SelectedItem.Text));

            // The delegate runs after SPLongOperation.Begin starts its progress page, so
            // everything the merge needs is read from the page controls inside it.
            lt = new SPLongOperation.BeginOperation(delegate(SPLongOperation longoperation)
            {
                try
                {
                    this.destmappingColumns = new List<string>();
                    this.srcmappingColumns = new List<string>();
                    // Only rows whose selection checkbox is ticked produce a mapping; the
                    // destination column comes from the row's dropdown, which
                    // grdUpdateDetails_OnRowDataBound filled with destination field titles.
                    foreach (SPGridViewRow GridViewRow in this.grdUpdateDetails.Rows)
                    {
                        bool chkcolumn = ((CheckBox)(this.grdUpdateDetails.Rows[GridViewRow.RowIndex].FindControl(GlobalVariable.chkselect))).Checked;
                        if (chkcolumn == true)
                        {
                            var drp = (DropDownList)(this.grdUpdateDetails.Rows[GridViewRow.RowIndex].FindControl(GlobalVariable.destColumnDropdown));
                            this.destmappingColumns.Add(drp.SelectedItem.Text);
                            string srclst = string.Empty;
                            // The source side of a mapping joins three data-key values with
                            // GlobalVariable.Delimiter, for example a web URL, then the list name
                            // "Tasks", then the column "Title", so the service receives site, list
                            // and column in that order.
                            srclst = this.grdUpdateDetails.DataKeys[GridViewRow.RowIndex].Values[GlobalVariable.SrcSiteName] + GlobalVariable.Delimiter + this.grdUpdateDetails.DataKeys[GridViewRow.RowIndex].Values[GlobalVariable.SrcListName] +
                                GlobalVariable.Delimiter + this.grdUpdateDetails.DataKeys[GridViewRow.RowIndex].Values[GlobalVariable.ListSrcColumn];
                            this.srcmappingColumns.Add(srclst);
                        }
                    }
                    // Filter queries are built only when the checkbox is ticked, giving one query
                    // per selected list in list-box order.
                    if (chkFilterQuery.Checked)
                    {
                        filterQueries = this.GetFilterQueries();
                    }
                    // Titles are collected in list-box order, which is also the order of the two
                    // ID lists below and of the filter queries, so index i refers to the same
                    // source list in all four.
                    List<string> selectedListName = new List<string>();
                    foreach (ListItem li in lstSelectedLsts.Items)
                    {
                        selectedListName.Add(li.Text);
                    }
                    List<Guid> srclistguidlst = new List<Guid>();
                    List<Guid> srcsitecollguidlst = new List<Guid>();

                    SPWeb srcweb = Track(srcsite.OpenWeb(this.drpSrcWeb.SelectedItem.Value));
                    // The destination web is reopened from the server-relative value, and this
                    // web's ID is the one passed to the service.
                    destWeb = Track(destsite.OpenWeb(this.drpDestinationWeb.SelectedItem.Value));
                    foreach (ListItem li in lstSelectedLsts.Items)
                    {
                        // Each selected entry's Value is read as underscore-separated parts: the
                        // part before the last is the source web ID and the last part is the source
                        // site collection ID. This only holds if the separator written in
                        // btnAdd_Click splits on '_'. Guid strings use hyphens, so they never split.
                        String[] ids = li.Value.Split('_');
                        string srcweb1 = ids[ids.Length - 2];
                        // The second-last part goes into srclistguidlst and the last into
                        // srcsitecollguidlst; new Guid throws FormatException on a part that is
                        // not a GUID, which the general handler below logs.
                        srclistguidlst.Add(new Guid(srcweb1));
                        srcsitecollguidlst.Add(new Guid(ids.Last()));


                    }
                    var proxy = DORNEMEX.Service.DORNEMEXServiceClient.GetProxy();
                    // Arguments include the destination site and web IDs, the per-list ID lists,
                    // the current user's login, the destination list title, the selected titles,
                    // queries, the parallel mapping lists, the overwrite option index (minus one
                    // if none is chosen), the lookup choice and the reference column text.
                    proxy.MergeLists(destsite.ID, srcsitecollguidlst, destWeb.ID, srclistguidlst,
                        SPContext.Current.Web.CurrentUser.LoginName, this.drpDestList.SelectedItem.Text, selectedListName, this.filterQueries, true, this.srcmappingColumns, this.destmappingColumns,
                        this.RadioButtonList1.SelectedIndex, this.rdblookupYes.Checked, this.drpReferenceColumn.SelectedItem.Text);
                    // On success the user goes back to the merge page, which ends the request
                    // before longoperation.End is reached.
                    SPUtility.Redirect(GlobalVariable.MergePageUrl, SPRedirectFlags.UseSource|SPRedirectFlags.RelativeToLayoutsPage, Context);

                   
                   
                }

                catch (System.Threading.ThreadAbortException)
                {
                    // Rethrown untouched: the abort raised when a redirect ends the response must
                    // not reach the general handler below, which would log it and send the user to
                    // the error page.
                    throw;
                }
                catch (Exception ex)
                {
                    // Only the message is logged and shown; the stack trace is not kept.
                    global::SPOrganizer.Common.Model.LoggingService.LogError(GlobalVariable.Category, ex.Message);
                    SPUtility.TransferToErrorPage(ex.Message);
                }
             // A failure is shown on the error page; otherwise the redirect above ends the request.
             string LongOperationURL = SPContext.Current.Web.Url + GlobalVariable.LongOperationURL;
             longoperation.End(LongOperationURL);
            });
            // Starts the long operation; the delegate above does the work.
            Microsoft.SharePoint.SPLongOperation.Begin(lt);

            
        }


        /// <summary>
        /// For each data row of the mapping grid, fills the row's destination-column dropdown with
        /// the destination list's default-view field titles, skipping the content type field. The
        /// site and web are opened again on every row event, header and footer rows included, and
        /// all stay tracked until unload.
        /// </summary>
        protected void grdUpdateDetails_OnRowDataBound(object sender, GridViewRowEventArgs e)
        {
            SPSite destsite = Track(new SPSite(drpDestSite.SelectedItem.Text));
            SPWeb destweb = Track(destsite.OpenWeb(drpDestinationWeb.SelectedItem.Value));
            emptyLiteral.Visible = false;
            if (e.Row.RowType == DataControlRowType.DataRow)
            {
                DropDownList destcolDropdown = (DropDownList)e.Row.FindControl(GlobalVariable.destColumnDropdown);
                // The destination list is looked up by the selected title on each call.
                SPList destList = destweb.Lists[drpDestList.SelectedItem.Text];
                SPView view = destList.DefaultView;
                SPViewFieldCollection viewfieldcol = view.ViewFields;
                StringCollection dv = viewfieldcol.ToStringCollection();
                List<string> str = new List<string>();



                foreach (var item in dv)
                {
                    if (item.ToLower() != GlobalVariable.ContentType)
                    {
                        var field = destList.Fields.GetField(item);
                        str.Add(field.Title);
                    }


                }
                // Binding a plain list of strings makes each title both text and value of its
                // dropdown item.
                destcolDropdown.DataSource = str;
                destcolDropdown.DataBind();
            }
        }
        /// <summary>
        /// Returns a table with one row per default-view field of each selected source list,
        /// holding the field title, the list title and the source web URL. The destination column
        /// of every row ends up as the title of the last non-content-type destination view field,
        /// because the inner loop overwrites it each pass; for destination view fields Title then
        /// Status, every row gets Status.
        /// </summary>
        protected DataTable GetDropDownData()
        {
            emptyLiteral.Visible = false;
            SPSite srcsite = Track(new SPSite(drpsrcsite.SelectedItem.Text));
            SPSite destsite = Track(new SPSite(drpDestSite.SelectedItem.Text));
            SPWeb srcweb = Track(srcsite.OpenWeb(drpSrcWeb.SelectedItem.Value));
            SPWeb destweb = Track(destsite.OpenWeb(drpDestinationWeb.SelectedItem.Value));
            DataTable dt = new DataTable();
            dt.Columns.Add(GlobalVariable.ListDstColumnName);
            dt.Columns.Add(GlobalVariable.ListSrcColumn);
            dt.Columns.Add(GlobalVariable.SrcListName);
            dt.Columns.Add(GlobalVariable.SrcSiteName);
            DataRow workrow;
            SPList destList = destweb.Lists[drpDestList.SelectedItem.Text];
            SPView view = destList.DefaultView;
            SPViewFieldCollection viewfieldcol = view.ViewFields;
            StringCollection dv = viewfieldcol.ToStringCollection();
            // Each selected entry is reopened from the IDs in its value: the site collection from
            // the last part, the web from the part before it.
            foreach (ListItem li in lstSelectedLsts.Items)
            {

                String[] ids = li.Value.Split('_');
                string srcwebid = ids[ids.Length - 2];
                SPSite srcsitecoll = Track(new SPSite(new Guid(ids.Last())));
                SPWeb srcweb1 = Track(srcsitecoll.OpenWeb(new Guid(srcwebid)));
                // The list is found in that web by the entry text, which btnAdd_Click set to the
                // list title.
                SPList srcList = srcweb1.Lists[li.Text];
                SPView view1 = srcList.DefaultView;
                SPViewFieldCollection viewfieldcol1 = view1.ViewFields;
                StringCollection dv1 = viewfieldcol1.ToStringCollection();
                foreach (var item in dv1)
                {
                    if (item.ToLower() != GlobalVariable.ContentType)
                    {
                        var srcfield = srcList.Fields.GetField(item);
                        workrow = dt.NewRow();
                        workrow[GlobalVariable.ListSrcColumn] = srcfield.Title;
                        workrow[GlobalVariable.SrcListName] = srcList.Title;
                        workrow[GlobalVariable.SrcSiteName] = srcweb1.Url;
                        foreach (var destitem in dv)
                        {
                            if (destitem.ToLower() != GlobalVariable.ContentType)
                            {
                                var destfield = destList.Fields.GetField(destitem);
                                workrow[GlobalVariable.ListDstColumnName] = destfield.Title;
                            }
                        }
                        dt.Rows.Add(workrow);
                        // Accepting changes after each add marks the row unchanged, so the
                        // returned table carries no pending row states.
                        dt.AcceptChanges();
                    }


                }
            }

            return (dt);
        }





        /// <summary>
        /// Refills the source list box from the newly selected source web, filtered by the current
        /// destination list's base type, and re-evaluates whether the reference column can be
        /// chosen. Lists already moved to lstSelectedLsts are kept, since each carries its own web
        /// and site IDs.
        /// </summary>
        protected void drpSrcWeb_OnSelectedIndexChanged(object sender, EventArgs e)
        {
            emptyLiteral.Visible = false;
            SPSite srcsite = Track(new SPSite(this.drpsrcsite.SelectedItem.Text));
            SPSite destsite = Track(new SPSite(this.drpDestSite.SelectedItem.Text));
            SPWeb srcweb = Track(srcsite.OpenWeb(this.drpSrcWeb.SelectedItem.Value));
            SPWeb destweb = Track(destsite.OpenWeb(this.drpDestinationWeb.SelectedItem.Value));
            // The current destination list sets the type that candidate sources must match.
            var destList = destweb.Lists[this.drpDestList.SelectedItem.Text];
            srcweb.AllowUnsafeUpdates = true;
            destweb.AllowUnsafeUpdates = true;
            switch ((destList.BaseType))
            {
                case SPBaseType.GenericList:
                    var genericlist = from lst in
                                          srcweb.Lists.Cast<SPList>().Where(
                                              lst =>
                                              !lst.IsApplicationList && lst.Hidden == false &&
                                              lst.BaseType == SPBaseType.GenericList && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                      select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    this.lstSrcList.DataSource = genericlist.ToList();
                    this.lstSrcList.DataMember = GlobalVariable.ID;
                    this.lstSrcList.DataValueField = GlobalVariable.ID;
                    this.lstSrcList.DataTextField = GlobalVariable.Title;
                    this.lstSrcList.DataBind();
                    break;
                case SPBaseType.DocumentLibrary:
                    var doclibtype = from lst in
                                         srcweb.Lists.Cast<SPList>().Where(
                                             lst =>
                                             !lst.IsApplicationList && lst.Hidden == false &&
                                             lst.BaseType == SPBaseType.DocumentLibrary && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                     select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    this.lstSrcList.DataSource = doclibtype.ToList();
                    this.lstSrcList.DataMember = GlobalVariable.ID;
                    this.lstSrcList.DataValueField = GlobalVariable.ID;
                    this.lstSrcList.DataTextField = GlobalVariable.Title;
                    this.lstSrcList.DataBind();
                    break;
                case SPBaseType.UnspecifiedBaseType:
                    // For the unspecified base type, candidates must also share the destination's
                    // base template.
                    var completeList = from lst in
                                           srcweb.Lists.Cast<SPList>().Where(
                                               lst =>
                                               !lst.IsApplicationList && lst.Hidden == false &&
                                               lst.BaseType == SPBaseType.UnspecifiedBaseType &&
                                               lst.BaseTemplate == destList.BaseTemplate && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                       select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    this.lstSrcList.DataSource = completeList.ToList();
                    this.lstSrcList.DataMember = GlobalVariable.ID;
                    this.lstSrcList.DataValueField = GlobalVariable.ID;
                    this.lstSrcList.DataTextField = GlobalVariable.Title;
                    this.lstSrcList.DataBind();
                    break;
                case SPBaseType.Survey:
                    var survey = from lst in
                                     srcweb.Lists.Cast<SPList>().Where(
                                         lst =>
                                         !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.Survey && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                 select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    this.lstSrcList.DataSource = survey.ToList();
                    this.lstSrcList.DataMember = GlobalVariable.ID;
                    this.lstSrcList.DataValueField = GlobalVariable.ID;
                    this.lstSrcList.DataTextField = GlobalVariable.Title;
                    this.lstSrcList.DataBind();
                    break;
                case SPBaseType.DiscussionBoard:
                    var discussi = from lst in
                                       srcweb.Lists.Cast<SPList>().Where(
                                           lst =>
                                           !lst.IsApplicationList && lst.Hidden == false &&
                                           lst.BaseType == SPBaseType.DiscussionBoard && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                   select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    this.lstSrcList.DataSource = discussi.ToList();
                    this.lstSrcList.DataMember = GlobalVariable.ID;
                    this.lstSrcList.DataValueField = GlobalVariable.ID;
                    this.lstSrcList.DataTextField = GlobalVariable.Title;
                    this.lstSrcList.DataBind();
                    break;
                default:
                    var defaultlist = from lst in
                                          srcweb.Lists.Cast<SPList>().Where(
                                              lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                      select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    this.lstSrcList.DataSource = defaultlist.ToList();
                    this.lstSrcList.DataMember = GlobalVariable.ID;
                    this.lstSrcList.DataValueField = GlobalVariable.ID;
                    this.lstSrcList.DataTextField = GlobalVariable.Title;
                    this.lstSrcList.DataBind();
                    break;
            }
            // Document-library destinations disable the reference column, matching the other
            // handlers.
            if (destList.BaseType != SPBaseType.DocumentLibrary)
            {
                this.drpReferenceColumn.Enabled = true;
            }
            else
            {
                this.drpReferenceColumn.Enabled = false;
            }
        }

        /// <summary>
        /// When the destination web changes, the chosen sources, destination lists and grid are
        /// cleared, the destination list dropdown is rebound from the new web, and the
        /// reference-column dropdown and the source list box are rebuilt for the first list of that
        /// web.
        /// </summary>
        protected void drpDestinationWeb_OnSelectedIndexChanged(object sender, EventArgs e)
        {

            lstSelectedLsts.Items.Clear();
            drpDestList.Items.Clear();
            grdUpdateDetails.Visible = false;
            emptyLiteral.Visible = true;
            SPSite srcsite = Track(new SPSite(drpsrcsite.SelectedItem.Text));
            SPSite destsite = Track(new SPSite(drpDestSite.SelectedItem.Text));
            SPWeb srcweb = Track(srcsite.OpenWeb(drpSrcWeb.SelectedItem.Value));
            SPWeb destweb = Track(destsite.OpenWeb(drpDestinationWeb.SelectedItem.Value));
            srcweb.AllowUnsafeUpdates = true;
            destweb.AllowUnsafeUpdates = true;
            var destliststmp = from lst in destweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && !lst.Hidden && lst.BaseTemplate != SPListTemplateType.UserInfo)
                               select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
            drpDestList.DataSource = destliststmp.ToList();
            drpDestList.DataMember = GlobalVariable.ID;
            drpDestList.DataValueField = GlobalVariable.ID;
            drpDestList.DataTextField = GlobalVariable.Title;
            drpDestList.DataBind();
            // After rebinding, the dropdown's selected item falls back to its first entry, so the
            // rest of the handler works on the first destination list of the new web.
            var destList = destweb.Lists[drpDestList.SelectedItem.Text];
            if (destList.BaseType != SPBaseType.DocumentLibrary)
            {
                drpReferenceColumn.Enabled = true;
            }
            else
            {
                drpReferenceColumn.Enabled = false;
            }
            // Cleared before refilling, since Items.Add below appends to what is already there.
            drpReferenceColumn.Items.Clear();
            SPView view = destList.DefaultView;
            SPViewFieldCollection viewfieldcol = view.ViewFields;
            StringCollection dv = viewfieldcol.ToStringCollection();



            foreach (var item in dv)
            {
                if (item.ToLower() != GlobalVariable.ContentType)
                {
                    var field = destList.Fields.GetField(item);
                    drpReferenceColumn.Items.Add(field.Title);
                }


            }
            // Sources come from the currently selected source web, filtered by the new destination
            // list's base type.
            switch ((destList.BaseType))
            {
                case SPBaseType.GenericList:
                    var genericlist = from lst in srcweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.GenericList && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                      select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = genericlist.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.DocumentLibrary:
                    var doclibtype = from lst in srcweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.DocumentLibrary && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                     select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = doclibtype.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.UnspecifiedBaseType:
                    var completeList = from lst in srcweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.UnspecifiedBaseType && lst.BaseTemplate == destList.BaseTemplate && lst.BaseTemplate != SPListTemplateType.UserInfo) //Added BaseTemplate for #1330
                                       select new { Id = lst.ID, Title = lst.Title };
                    lstSrcList.DataSource = completeList.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.Survey:
                    var survey = from lst in srcweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.Survey && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                 select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = survey.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.DiscussionBoard:
                    var discussi = from lst in srcweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.DiscussionBoard && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                   select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = discussi.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                default:
                    var defaultlist = from lst in srcweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                      select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = defaultlist.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
            }

        }







        /// <summary>
        /// Shows the next hidden filter control in pnl and turns the hide link on. It relies on
        /// filters being shown in order, so the count of visible controls is also the index of the
        /// next one to reveal.
        /// </summary>
        protected void lnkBtnAddMoreColumn_Click(object sender, EventArgs e)
        {
            lnkBtnHideColumn.Visible = true;
            emptyLiteral.Visible = false;
            // Filter controls are found by type among pnl's direct children and counted by their
            // Visible flag, which is kept across postbacks.
            var queryfiltercontrols = from qryCtl in pnl.Controls.OfType<global::SPOrganizer.CONTROLTEMPLATES.sporganizer.QueryBuildControl>()
                                      where qryCtl.Visible == true
                                      select qryCtl;
            int visibleControlCount = queryfiltercontrols.Count();
            if (visibleControlCount <= totalControls)
            {
                // With four visible, the fifth is about to be shown, so the add link is hidden
                // because no filter would be left to add.
                if (visibleControlCount == 4)
                    lnkBtnAddMoreColumn.Visible = false;

                var FilterList = pnl.Controls.OfType<global::SPOrganizer.CONTROLTEMPLATES.sporganizer.QueryBuildControl>().ToList();
                // For example, with two filters visible, the control at index 2, the third filter,
                // becomes visible.
                FilterList[visibleControlCount].Visible = true;
            }
        }

        /// <summary>
        /// Hides the last visible filter control, chosen by how many are visible: with three
        /// visible, Filter3 is hidden. The first filter is never hidden. Afterwards the visible
        /// controls are counted again to set both links.
        /// </summary>
        protected void lnkBtnHideColumn_Click(object sender, EventArgs e)
        {

            emptyLiteral.Visible = false;
            var queryfiltercontrols = from qryCtl in pnl.Controls.OfType<global::SPOrganizer.CONTROLTEMPLATES.sporganizer.QueryBuildControl>()
                                      where qryCtl.Visible == true
                                      select qryCtl;

            int visibleControlCount = queryfiltercontrols.Count();
            if (visibleControlCount <= totalControls)
            {
                // With only one filter visible nothing is hidden, and only the hide link is turned
                // off.
                if (visibleControlCount == 1)
                {
                    lnkBtnHideColumn.Visible = false;
                }
                else if (visibleControlCount == 2)
                {
                    lnkBtnHideColumn.Visible = true;
                    Filter2.Visible = false;
                }
                else if (visibleControlCount == 3)
                {
                    lnkBtnHideColumn.Visible = true;
                    Filter3.Visible = false;
                }
                else if (visibleControlCount == 4)
                {
                    lnkBtnHideColumn.Visible = true;
                    Filter4.Visible = false;
                }
                else if (visibleControlCount == 5)
                {
                    lnkBtnHideColumn.Visible = true;
                    Filter5.Visible = false;
                }
            }
            // A fresh query is needed because Count runs the query again, and the visibility of
            // one control has just changed.
            queryfiltercontrols = from qryCtl in pnl.Controls.OfType<global::SPOrganizer.CONTROLTEMPLATES.sporganizer.QueryBuildControl>()
                                  where qryCtl.Visible == true
                                  select qryCtl;

            visibleControlCount = queryfiltercontrols.Count();
            // Continuing the example, three visible becomes two, so the add link shows (two is
            // below five) and the hide link stays because more than one filter remains.
            if (visibleControlCount == totalControls)
            {
                lnkBtnAddMoreColumn.Visible = false;
            }
            else
            {
                lnkBtnAddMoreColumn.Visible = true;
            }
            if (visibleControlCount == 1)
            {
                lnkBtnHideColumn.Visible = false;
            }
            else
            {
                lnkBtnHideColumn.Visible = true;
            }

        }


        /// <summary>
        /// Turns the visible filter controls into one list of QueryBuilder conditions, then asks
        /// ListItemQueryGenerator for a CAML query against each selected source list, so the same
        /// conditions are applied to each list. The result has one query per entry in
        /// lstSelectedLsts, in the same order.
        /// </summary>
        private List<string> GetFilterQueries()
        {
            emptyLiteral.Visible = false;
            List<string> queryString = new List<string>();
            var listOfQueryBuilder = new List<global::SPOrganizer.Common.Model.QueryBuilder>();
            var queryfiltercontrols = from qryCtl in pnl.Controls.OfType<global::SPOrganizer.CONTROLTEMPLATES.sporganizer.QueryBuildControl>()
                                      where qryCtl.Visible == true
                                      select qryCtl;
            // Conditions keep the visual order of the visible filter controls, each carrying its
            // field, operator, value and joining operator.
            foreach (var qryfltrCtlItem in queryfiltercontrols)
            {
                var queryBuildItem = new global::SPOrganizer.Common.Model.QueryBuilder()
                {
                    FieldInternalName = qryfltrCtlItem.FieldName,
                    FieldDisplayName = qryfltrCtlItem.DisplayName,
                    FieldValue = qryfltrCtlItem.FieldValue,
                    IsShownAndOr = qryfltrCtlItem.IsShownAndOr,
                    OperatorName = qryfltrCtlItem.OperatorValue,
                    IsSelectedAndOr = qryfltrCtlItem.IsAndChecked ? global::SPOrganizer.Common.Model.CAMLOperator.And : global::SPOrganizer.Common.Model.CAMLOperator.Or
                };
                listOfQueryBuilder.Add(queryBuildItem);
            }
            foreach (ListItem li in lstSelectedLsts.Items)
            {
                // Reading the IDs from the end of the split value keeps the parse independent of
                // how many parts the list title produces.
                String[] ids = li.Value.Split('_');
                string srcweb = ids[ids.Length - 2];

                SPSite srcsitecoll = Track(new SPSite(new Guid(ids.Last())));
                SPWeb srcweb1 = Track(srcsitecoll.OpenWeb(new Guid(srcweb)));
                SPList srcList = srcweb1.Lists[li.Text];
                // The generator receives the actual source list, so each query is built against
                // that list's own fields.
                var queryGenerator = new global::SPOrganizer.Common.Model.ListItemQueryGenerator(srcList, listOfQueryBuilder);
                queryString.Add(queryGenerator.GetCAMLQuery());
            }
            return queryString;

        }


        /// <summary>
        /// Moves the lists selected in lstSrcList into lstSelectedLsts, tagging each with the
        /// current source web and site collection IDs, then rebuilds the mapping grid from the
        /// default-view fields of every list now chosen, not only the new ones.
        /// </summary>
        protected void btnAdd_Click(object sender, EventArgs e)
        {
            emptyLiteral.Visible = false;
            grdUpdateDetails.Visible = true;
            SPSite srcsite = Track(new SPSite(drpsrcsite.SelectedItem.Text));
            SPSite destsite = Track(new SPSite(drpDestSite.SelectedItem.Text));
            SPWeb destweb = Track(destsite.OpenWeb(drpDestinationWeb.SelectedItem.Value));
            SPWeb srcweb = Track(srcsite.OpenWeb(drpSrcWeb.SelectedItem.Value));
            // Several lists can be added at once; each selected index is handled separately.
            int[] selectionList = lstSrcList.GetSelectedIndices();
            foreach (int t in selectionList)
            {
                ListItem li = new ListItem();
                li.Text = lstSrcList.Items[t].Text;
                // Value is the list title, then the source web ID, then the site collection ID,
                // joined with GlobalVariable.Hyphen; every later handler splits this value to
                // reopen the list.
                li.Value = lstSrcList.Items[t].Text + GlobalVariable.Hyphen + srcweb.ID.ToString() + GlobalVariable.Hyphen + srcsite.ID.ToString();

                // The same list from the same web and site builds the same value, so adding it
                // again is ignored; a list with the same title from another web is kept as a
                // separate entry.
                ListItem ret = lstSelectedLsts.Items.FindByValue(li.Value);
                if (ret == null)
                {
                    lstSelectedLsts.Items.Add(li);
                }
            }
            DataTable dt = new DataTable();
            dt.Columns.Add(GlobalVariable.ListSrcColumn);
            dt.Columns.Add(GlobalVariable.SrcListName);
            dt.Columns.Add(GlobalVariable.SrcSiteName);
            DataRow workrow;
            // The grid table is rebuilt from scratch over all chosen lists, one row per
            // default-view field except the content type field.
            foreach (var li in lstSelectedLsts.Items)
            {
                ListItem li1 = (ListItem)li;
                String[] ids = li1.Value.Split('_');
                string srcweb1 = ids[ids.Length - 2];
                SPSite srcsitecoll = Track(new SPSite(new Guid(ids.Last())));
                SPWeb srcweb2 = Track(srcsitecoll.OpenWeb(new Guid(ids[ids.Length - 2])));
                // The list is found by title in the web reopened from the stored IDs.
                SPList srcList = srcweb2.Lists[li1.Text];
                SPView view = srcList.DefaultView;
                SPViewFieldCollection viewfieldcol = view.ViewFields;
                StringCollection dv = viewfieldcol.ToStringCollection();
                foreach (var item in dv)
                {
                    if (item.ToLower() != GlobalVariable.ContentType)
                    {
                        var srcfield = srcList.Fields.GetField(item);
                        workrow = dt.NewRow();
                        workrow[GlobalVariable.ListSrcColumn] = srcfield.Title;
                        // SrcListName is filled from the field's parent list rather than its title
                        // string.
                        workrow[GlobalVariable.SrcListName] = srcfield.ParentList;
                        workrow[GlobalVariable.SrcSiteName] = srcweb2.Url;
                        dt.Rows.Add(workrow);


                    }
                }
            }
            // Binding raises grdUpdateDetails_OnRowDataBound for each row, which fills the
            // destination-column dropdowns.
            grdUpdateDetails.DataSource = dt.DefaultView;
            grdUpdateDetails.DataBind();
        }

        /// <summary>
        /// Removes the lists selected in lstSelectedLsts and rebuilds the mapping grid from those
        /// that remain, the same way btnAdd_Click builds it.
        /// </summary>
        protected void btnRemove_Click(object sender, EventArgs e)
        {
            emptyLiteral.Visible = false;
            grdUpdateDetails.Visible = true;

            SPSite srcsite = Track(new SPSite(drpsrcsite.SelectedItem.Text));
            SPSite destsite = Track(new SPSite(drpDestSite.SelectedItem.Text));
            SPWeb srcweb = Track(srcsite.OpenWeb(drpSrcWeb.SelectedItem.Value));
            SPWeb destweb = Track(destsite.OpenWeb(drpDestSite.SelectedItem.Value));
            int[] selectedItems = lstSelectedLsts.GetSelectedIndices();
            List<string> selectedlist = new List<string>();
            // Values are collected first because removing items while walking the selected indices
            // would shift the remaining indices.
            foreach (int t in selectedItems)
            {
                var srclist = lstSelectedLsts.Items[t].Value;
                selectedlist.Add(srclist);
            }
            foreach (string t in selectedlist)
            {
                // Each value appears once, as btnAdd_Click skips duplicates, so FindByValue
                // returns the one entry to remove.
                ListItem ret = lstSelectedLsts.Items.FindByValue(t);
                lstSelectedLsts.Items.Remove(ret);
            }
            DataTable dt = new DataTable();
            dt.Columns.Add(GlobalVariable.ListSrcColumn);
            dt.Columns.Add(GlobalVariable.SrcListName);
            dt.Columns.Add(GlobalVariable.SrcSiteName);

            DataRow workrow;
            // Any column choices in the previous grid are lost, since the grid is rebound from the
            // remaining lists.
            foreach (var li in lstSelectedLsts.Items)
            {
                ListItem li1 = (ListItem)li;
                String[] ids = li1.Value.Split('_');
                // srcweb1 is not used to open anything; the web is opened from the part before the
                // last and the site from the last part.
                string srcweb1 = ids.Last();
                SPSite srcsitecoll = Track(new SPSite(new Guid(ids.Last())));
                SPWeb srcweb2 = Track(srcsitecoll.OpenWeb(new Guid(ids[ids.Length - 2])));
                SPList srcList = srcweb2.Lists[li1.Text];
                SPView view = srcList.DefaultView;
                SPViewFieldCollection viewfieldcol = view.ViewFields;
                StringCollection dv = viewfieldcol.ToStringCollection();
                foreach (var item in dv)
                {
                    if (item.ToLower() != GlobalVariable.ContentType)
                    {
                        var srcfield = srcList.Fields.GetField(item);
                        workrow = dt.NewRow();
                        workrow[GlobalVariable.ListSrcColumn] = srcfield.Title;
                        workrow[GlobalVariable.SrcListName] = srcfield.ParentList;
                        workrow[GlobalVariable.SrcSiteName] = srcweb2.Url;
                        dt.Rows.Add(workrow);
                    }
                }
            }
            grdUpdateDetails.DataSource = dt.DefaultView;
            grdUpdateDetails.DataBind();
        }



        /// <summary>
        /// When the destination site collection changes, clears the chosen sources and the grid,
        /// rebinds the destination webs and lists, and rebuilds the reference-column dropdown and
        /// the source list box for the first list of the first web.
        /// </summary>
        protected void drpDestSite_OnSelectedIndexChanged(object sender, EventArgs e)
        {

            grdUpdateDetails.Visible = false;
            emptyLiteral.Visible = true;
            lstSelectedLsts.Items.Clear();
            drpDestinationWeb.Items.Clear();
            SPSite srcsite = Track(new SPSite(drpsrcsite.SelectedItem.Text));
            SPSite destsite = Track(new SPSite(drpDestSite.SelectedItem.Text));
            // Each web is tracked as ToList enumerates the deferred query during binding.
            var alldestweb = from web in destsite.AllWebs.Cast<SPWeb>()
                             select new { Id = Track(web).ID, Url = web.Url, RelURL = web.ServerRelativeUrl };
            drpDestinationWeb.DataSource = alldestweb.ToList();
            drpDestinationWeb.DataMember = GlobalVariable.RelURL;
            drpDestinationWeb.DataTextField = GlobalVariable.Url;
            drpDestinationWeb.DataValueField = GlobalVariable.RelURL;
            drpDestinationWeb.DataBind();
            // The newly bound web dropdown falls back to its first entry, so the first web of the
            // new site is opened.
            SPWeb destweb = Track(destsite.OpenWeb(drpDestinationWeb.SelectedItem.Value));
            SPWeb srcweb = Track(srcsite.OpenWeb(drpSrcWeb.SelectedItem.Value));
            var destliststmp = from lst in destweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && !lst.Hidden && lst.BaseTemplate != SPListTemplateType.UserInfo)
                               select new { Id = lst.ID, Title = lst.Title };
            drpDestList.DataSource = destliststmp.ToList();
            drpDestList.DataMember = GlobalVariable.ID;
            drpDestList.DataValueField = GlobalVariable.ID;
            drpDestList.DataTextField = GlobalVariable.Title;
            drpDestList.DataBind();
            // The first destination list in bound order drives the reference column and the type
            // filter below.
            var destList = destweb.Lists[drpDestList.Items[0].Text];
            if (destList.BaseType != SPBaseType.DocumentLibrary)
            {
                drpReferenceColumn.Enabled = true;
            }
            else
            {
                drpReferenceColumn.Enabled = false;
            }
            drpReferenceColumn.Items.Clear();

            SPView view = destList.DefaultView;
            SPViewFieldCollection viewfieldcol = view.ViewFields;
            StringCollection dv = viewfieldcol.ToStringCollection();



            foreach (var item in dv)
            {
                if (item.ToLower() != GlobalVariable.ContentType)
                {
                    var field = destList.Fields.GetField(item);
                    drpReferenceColumn.Items.Add(field.Title);
                }


            }
            // Source candidates come from the source web still selected on the source side,
            // filtered by the new destination list's type.
            switch ((destList.BaseType))
            {
                case SPBaseType.GenericList:
                    var genericlist = from lst in
                                          srcweb.Lists.Cast<SPList>().Where(
                                              lst =>
                                              !lst.IsApplicationList && lst.Hidden == false &&
                                              lst.BaseType == SPBaseType.GenericList && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                      select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = genericlist.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.DocumentLibrary:
                    var doclibtype = from lst in
                                         srcweb.Lists.Cast<SPList>().Where(
                                             lst =>
                                             !lst.IsApplicationList && lst.Hidden == false &&
                                             lst.BaseType == SPBaseType.DocumentLibrary && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                     select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = doclibtype.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.UnspecifiedBaseType:
                    var completeList = from lst in
                                           srcweb.Lists.Cast<SPList>().Where(
                                               lst =>
                                               !lst.IsApplicationList && lst.Hidden == false &&
                                               lst.BaseType == SPBaseType.UnspecifiedBaseType &&
                                               lst.BaseTemplate == destList.BaseTemplate  && lst.BaseTemplate != SPListTemplateType.UserInfo) //Added BaseTemplate for #1330
                                       select new { Id = lst.ID, Title = lst.Title };

                    lstSrcList.DataSource = completeList.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.Survey:
                    var survey = from lst in
                                     srcweb.Lists.Cast<SPList>().Where(

                                         lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.Survey && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                 select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = survey.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.DiscussionBoard:
                    var discussi = from lst in
                                       srcweb.Lists.Cast<SPList>().Where(
                                           lst =>
                                           !lst.IsApplicationList && lst.Hidden == false &&
                                           lst.BaseType == SPBaseType.DiscussionBoard && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                   select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = discussi.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                default:
                    var defaultlist = from lst in
                                          srcweb.Lists.Cast<SPList>().Where(
                                              lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                      select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = defaultlist.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
            }


        }
        /// <summary>
        /// When the source site collection changes, rebinds the source web dropdown and refills the
        /// source list box from the first web of the new site, using the current destination list's
        /// type. The destination side and lists already chosen are left as they are.
        /// </summary>
        protected void drpsrcsite_OnSelectedIndexChanged(object sender, EventArgs e)
        {

            drpSrcWeb.Items.Clear();
            SPSite srcsite = Track(new SPSite(drpsrcsite.SelectedItem.Text));
            SPSite destsite = Track(new SPSite(drpDestSite.SelectedItem.Text));
            SPWeb destweb = Track(destsite.OpenWeb(drpDestinationWeb.SelectedItem.Value));
            var allsrcweb = from web in srcsite.AllWebs.Cast<SPWeb>()
                            select new { Id = Track(web).ID, Url = web.Url, RelURL = web.ServerRelativeUrl };
            drpSrcWeb.DataSource = allsrcweb.ToList();
            drpSrcWeb.DataMember = GlobalVariable.RelURL;
            drpSrcWeb.DataTextField = GlobalVariable.Url;
            drpSrcWeb.DataValueField = GlobalVariable.RelURL;
            drpSrcWeb.DataBind();
            // After rebinding, the first web of the new site is the selection that gets opened.
            SPWeb srcweb = Track(srcsite.OpenWeb(drpSrcWeb.SelectedItem.Value));
            // The destination list is read only to get the base type that sources must match.
            var destList = destweb.Lists[drpDestList.SelectedItem.Text];
            switch ((destList.BaseType))
            {
                case SPBaseType.GenericList:
                    var genericlist = from lst in
                                          srcweb.Lists.Cast<SPList>().Where(
                                              lst =>
                                              !lst.IsApplicationList && lst.Hidden == false &&
                                              lst.BaseType == SPBaseType.GenericList && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                      select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = genericlist.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.DocumentLibrary:
                    var doclibtype = from lst in
                                         srcweb.Lists.Cast<SPList>().Where(
                                             lst =>
                                             !lst.IsApplicationList && lst.Hidden == false &&
                                             lst.BaseType == SPBaseType.DocumentLibrary && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                     select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = doclibtype.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.UnspecifiedBaseType:
                    var completeList = from lst in
                                           srcweb.Lists.Cast<SPList>().Where(
                                               lst =>
                                               !lst.IsApplicationList && lst.Hidden == false &&
                                               lst.BaseType == SPBaseType.UnspecifiedBaseType &&
                                               lst.BaseTemplate == destList.BaseTemplate && lst.BaseTemplate != SPListTemplateType.UserInfo)//Added BaseTemplate for #1330
                                       select new { Id = lst.ID, Title = lst.Title };
                    lstSrcList.DataSource = completeList.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.Survey:
                    var survey = from lst in
                                     srcweb.Lists.Cast<SPList>().Where(

                                         lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.Survey && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                 select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = survey.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.DiscussionBoard:
                    var discussi = from lst in
                                       srcweb.Lists.Cast<SPList>().Where(
                                           lst =>
                                           !lst.IsApplicationList && lst.Hidden == false &&
                                           lst.BaseType == SPBaseType.DiscussionBoard && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                   select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = discussi.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                default:
                    var defaultlist = from lst in
                                          srcweb.Lists.Cast<SPList>().Where(
                                              lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                      select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = defaultlist.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
            }
        }

        /// <summary>
        /// When the destination web application changes, fills the destination site dropdown with
        /// its site collections, then cascades through the first site, its first web and first list
        /// exactly as the destination-site handler does. The source side is only read, not changed.
        /// </summary>
        protected void drpwebapp_SelectedIndexChanged(object sender, EventArgs e)
        {

            // The web application is looked up by the name shown as the item text.
            SPWebApplication webapp = SPWebService.ContentService.WebApplications[drpwebapp.SelectedItem.Text];
            grdUpdateDetails.Visible = false;
            emptyLiteral.Visible = true;
            lstSelectedLsts.Items.Clear();
            drpDestSite.Items.Clear();
            // Only the URL of each site is kept, so each is disposed as soon as it has been read.
            foreach (SPSite site in webapp.Sites)
            {
                drpDestSite.Items.Add(site.Url);
                site.Dispose();
            }
            SPSite srcsite = Track(new SPSite(drpsrcsite.SelectedItem.Text));
            // The new site dropdown has no explicit selection, so its first site is used.
            SPSite destsite = Track(new SPSite(drpDestSite.SelectedItem.Text));
            var alldestweb = from web in destsite.AllWebs.Cast<SPWeb>()
                             select new { Id = Track(web).ID, Url = web.Url, RelURL = web.ServerRelativeUrl };
            drpDestinationWeb.DataSource = alldestweb.ToList();
            drpDestinationWeb.DataMember = GlobalVariable.RelURL;
            drpDestinationWeb.DataTextField = GlobalVariable.Url;
            drpDestinationWeb.DataValueField = GlobalVariable.RelURL;
            drpDestinationWeb.DataBind();
            SPWeb destweb = Track(destsite.OpenWeb(drpDestinationWeb.SelectedItem.Value));
            SPWeb srcweb = Track(srcsite.OpenWeb(drpSrcWeb.SelectedItem.Value));
            var destliststmp = from lst in destweb.Lists.Cast<SPList>().Where(lst => !lst.IsApplicationList && !lst.Hidden && lst.BaseTemplate != SPListTemplateType.UserInfo)
                               select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
            drpDestList.DataSource = destliststmp.ToList();
            drpDestList.DataMember = GlobalVariable.ID;
            drpDestList.DataValueField = GlobalVariable.ID;
            drpDestList.DataTextField = GlobalVariable.Title;
            drpDestList.DataBind();
            // The first list of the first web drives the reference column and the source type
            // filter.
            SPList destList_ = destweb.Lists[drpDestList.Items[0].Text];
            if (destList_.BaseType != SPBaseType.DocumentLibrary)
            {
                drpReferenceColumn.Enabled = true;
            }
            else
            {
                drpReferenceColumn.Enabled = false;
            }
            drpReferenceColumn.Items.Clear();
            SPView view = destList_.DefaultView;
            SPViewFieldCollection viewfieldcol = view.ViewFields;
            StringCollection dv = viewfieldcol.ToStringCollection();



            foreach (var item in dv)
            {
                if (item.ToLower() != GlobalVariable.ContentType)
                {
                    var field = destList_.Fields.GetField(item);
                    drpReferenceColumn.Items.Add(field.Title);
                }


            }


            // Candidates come from the source web currently selected, matching the new destination
            // list's base type.
            switch ((destList_.BaseType))
            {
                case SPBaseType.GenericList:
                    var genericlist = from lst in
                                          srcweb.Lists.Cast<SPList>().Where(
                                              lst =>
                                              !lst.IsApplicationList && lst.Hidden == false &&
                                              lst.BaseType == SPBaseType.GenericList && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                      select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = genericlist.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.DocumentLibrary:
                    var doclibtype = from lst in
                                         srcweb.Lists.Cast<SPList>().Where(
                                             lst =>
                                             !lst.IsApplicationList && lst.Hidden == false &&
                                             lst.BaseType == SPBaseType.DocumentLibrary && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                     select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = doclibtype.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.UnspecifiedBaseType:
                    var completeList = from lst in
                                           srcweb.Lists.Cast<SPList>().Where(
                                               lst =>
                                               !lst.IsApplicationList && lst.Hidden == false &&
                                               lst.BaseType == SPBaseType.UnspecifiedBaseType &&
                                               lst.BaseTemplate == destList_.BaseTemplate && lst.BaseTemplate != SPListTemplateType.UserInfo)//Added BaseTemplate for #1330
                                       select new { Id = lst.ID, Title = lst.Title };
                    lstSrcList.DataSource = completeList.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.Survey:
                    var survey = from lst in
                                     srcweb.Lists.Cast<SPList>().Where(

                                         lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.Survey && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                 select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = survey.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.DiscussionBoard:
                    var discussi = from lst in
                                       srcweb.Lists.Cast<SPList>().Where(
                                           lst =>
                                           !lst.IsApplicationList && lst.Hidden == false &&
                                           lst.BaseType == SPBaseType.DiscussionBoard && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                   select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = discussi.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                default:
                    var defaultlist = from lst in
                                          srcweb.Lists.Cast<SPList>().Where(
                                              lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                      select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = defaultlist.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
            }
        }



        /// <summary>
        /// When the source web application changes, fills the source site dropdown with its site
        /// collections, then rebinds the source webs for the first site and refills the source list
        /// box for the current destination list. The reference column's enabled state is recomputed
        /// from that list's type.
        /// </summary>
        protected void drpsrcwebapp_SelectedIndexChanged(object sender, EventArgs e)
        {

            SPWebApplication webapp = SPWebService.ContentService.WebApplications[drpsrcwebapp.SelectedItem.Text];
            drpsrcsite.Items.Clear();
            // Each site is tracked as it is enumerated rather than disposed in the loop, so all of
            // them stay open until the page unloads.
            foreach (SPSite site in webapp.Sites.Cast<SPSite>().Select(s => Track(s)))
            {


                drpsrcsite.Items.Add(site.Url);


            }
            // The first site of the new web application is the selection that gets opened.
            SPSite srcsite = Track(new SPSite(drpsrcsite.SelectedItem.Text));
            SPSite destsite = Track(new SPSite(drpDestSite.SelectedItem.Text));
            var allsrcweb = from web in srcsite.AllWebs.Cast<SPWeb>()
                            select new { Id = Track(web).ID, Url = web.Url, RelURL = web.ServerRelativeUrl };
            drpSrcWeb.DataSource = allsrcweb.ToList();
            drpSrcWeb.DataMember = GlobalVariable.RelURL;
            drpSrcWeb.DataTextField = GlobalVariable.Url;
            drpSrcWeb.DataValueField = GlobalVariable.RelURL;
            drpSrcWeb.DataBind();
            SPWeb destweb = Track(destsite.OpenWeb(drpDestinationWeb.SelectedItem.Value));
            SPWeb srcweb = Track(srcsite.OpenWeb(drpSrcWeb.SelectedItem.Value));
            // The destination list is looked up by its title to read the base type that sources
            // must match.
            var destList = destweb.Lists[drpDestList.SelectedItem.Text];
            if (destList.BaseType != SPBaseType.DocumentLibrary)
            {
                drpReferenceColumn.Enabled = true;
            }
            else
            {
                drpReferenceColumn.Enabled = false;
            }
            switch ((destList.BaseType))
            {
                case SPBaseType.GenericList:
                    var genericlist = from lst in
                                          srcweb.Lists.Cast<SPList>().Where(
                                              lst =>
                                              !lst.IsApplicationList && lst.Hidden == false &&
                                              lst.BaseType == SPBaseType.GenericList && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                      select new { Id = lst.ID, Title = lst.Title }; //Added BaseTemplate for #1330
                    lstSrcList.DataSource = genericlist.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.DocumentLibrary:
                    var doclibtype = from lst in
                                         srcweb.Lists.Cast<SPList>().Where(
                                             lst =>
                                             !lst.IsApplicationList && lst.Hidden == false &&
                                             lst.BaseType == SPBaseType.DocumentLibrary && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                     select new { Id = lst.ID, Title = lst.Title }; //Added BaseTemplate for #1330
                    lstSrcList.DataSource = doclibtype.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.UnspecifiedBaseType:
                    // Unspecified-type candidates must also share the destination's base template.
                    var completeList = from lst in
                                           srcweb.Lists.Cast<SPList>().Where(
                                               lst =>
                                               !lst.IsApplicationList && lst.Hidden == false &&
                                               lst.BaseType == SPBaseType.UnspecifiedBaseType &&
                                               lst.BaseTemplate == destList.BaseTemplate && lst.BaseTemplate != SPListTemplateType.UserInfo)//Added BaseTemplate for #1330
                                       select new { Id = lst.ID, Title = lst.Title };
                    lstSrcList.DataSource = completeList.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.Survey:
                    var survey = from lst in
                                     srcweb.Lists.Cast<SPList>().Where(

                                         lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseType == SPBaseType.Survey && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                 select new { Id = lst.ID, Title = lst.Title }; //Added BaseTemplate for #1330
                    lstSrcList.DataSource = survey.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                case SPBaseType.DiscussionBoard:
                    var discussi = from lst in
                                       srcweb.Lists.Cast<SPList>().Where(
                                           lst =>
                                           !lst.IsApplicationList && lst.Hidden == false &&
                                           lst.BaseType == SPBaseType.DiscussionBoard && lst.BaseTemplate != SPListTemplateType.UserInfo)
                                   select new { Id = lst.ID, Title = lst.Title };//Added BaseTemplate for #1330
                    lstSrcList.DataSource = discussi.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
                default:
                    var defaultlist = from lst in
                                          srcweb.Lists.Cast<SPList>().Where(
                                              lst => !lst.IsApplicationList && lst.Hidden == false && lst.BaseTemplate != SPListTemplateType.UserInfo)//Added BaseTemplate for #1330
                                      select new { Id = lst.ID, Title = lst.Title };
                    lstSrcList.DataSource = defaultlist.ToList();
                    lstSrcList.DataMember = GlobalVariable.ID;
                    lstSrcList.DataValueField = GlobalVariable.ID;
                    lstSrcList.DataTextField = GlobalVariable.Title;
                    lstSrcList.DataBind();
                    break;
            }
        }


        /// <summary>
        /// Returns to the merge page, honouring a Source parameter if one is present.
        /// </summary>
        protected void ImageButton1_OnClick(object sender, EventArgs e)
        {
            SPUtility.Redirect(GlobalVariable.MergePageUrl, SPRedirectFlags.UseSource | SPRedirectFlags.RelativeToLayoutsPage | SPRedirectFlags.Trusted, Context);
        }

    }

}
