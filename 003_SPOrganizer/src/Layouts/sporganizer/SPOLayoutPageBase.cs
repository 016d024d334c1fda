/*
 * Base page for the organizer's layouts pages that controls who may open them and keeps the ribbon
 * showing. On load, CheckCustomRights runs before base.OnLoad. It sends the user to an error page
 * when the site-collection feature is absent, and denies access to anyone who is not a web admin.
 * Before rendering, the ribbon is expanded and the organizer tab made available. Helper methods
 * build the feature version string and check at farm level that the service solution is deployed
 * and its feature definition is online.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.WebControls;
using DORNEMEX.Service;
using Microsoft.SharePoint.Utilities;
using System.Globalization;
using System.Web.Services;
using Microsoft.SharePoint.Taxonomy;
using Microsoft.SharePoint.Administration.Claims;
using System.Data;

namespace SPOrganizer.Layouts.sporganizer
{
    public class SPOLayoutPageBase : LayoutsPageBase
    {
        /// <summary>
        /// Starts true and is changed only through the protected setter.
        /// </summary>
        private bool isEvaluationVersion = true;
        protected bool IsEvaluationVersion
        {
            get { return isEvaluationVersion; }
            set { isEvaluationVersion = value; }
        }
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            // When the page has no ribbon, GetCurrent gives null and all ribbon changes are
            // skipped.
            SPRibbon ribbon = SPRibbon.GetCurrent(this.Page);
            if (ribbon != null)
            {
                ribbon.Minimized = false;
                ribbon.CommandUIVisible = true;
                if (!ribbon.IsTabAvailable(SPOHelper.RibbonTabId))
                    ribbon.MakeTabAvailable(SPOHelper.RibbonTabId);
            }
        }
        protected string FeatureNotActiveErrorMessage
        {
            get
            {
                // Looked up in the Pelvera_SPOrganizer global resources on every access, so the
                // current UI culture applies.
                return GetGlobalResourceObject("Pelvera_SPOrganizer", "FeaturenotActiveErrorMessage").ToString();
            }
        }
        protected string ServiceFeatureNotActiveErrorMessage
        {
            get
            {
                return GetGlobalResourceObject("Pelvera_SPOrganizer", "ServiceFeaturenotActiveErrorMessage").ToString();
            }
        }
        /// <summary>
        /// Site-collection admin rights aren't demanded here; the web-admin check in
        /// CheckCustomRights decides access instead.
        /// </summary>
        protected override bool RequireSiteAdministrator { get { return false; } }
        protected string SPOFeatureVersionString
        {
            get
            {
                return GetversionString();
            }
        }

        public bool HasSPOrganizerServiceExists
        {
            get
            {
                // Both farm checks must pass: the solution exists and its feature definition is
                // Online.
                return IsSPOrganizerSolutionExists() && IsSPOrganizerFeatureActive();
            }
        }
        public override string PageToRedirectOnCancel
        {
            get
            {
                return SPOHelper.listofreportspageurl;
            }
        }
        protected override void OnLoad(EventArgs e)
        {
            // Rights are checked before the base load, so refused users never reach it.
            CheckCustomRights();
            base.OnLoad(e);
        }
        private string GetversionString()
        {
            SPFeature SPOFeature = SPContext.Current.Site.Features[SPOHelper.SPOFeatureId];
            string VERSIONSTRING = string.Empty;
            if (SPOFeature != null)
            {
                VERSIONSTRING = string.Format("SharePoint Organizer {0} Version: v{1}",

                    SPOFeature.Definition.GetTitle(CultureInfo.CurrentUICulture),
                    SPOFeature.Version.ToString());
            }
            return VERSIONSTRING;
        }
        protected bool IsFeatureActiveInCurrentSiteCollection()
        {
            SPFeature SPOFeature = SPContext.Current.Site.Features[SPOHelper.SPOFeatureId];
            if (SPOFeature == null)
                return false;
            return true;
        }

        /// <summary>
        /// The feature check comes first, so even a web admin sees the not-active message when the
        /// feature is missing.
        /// </summary>
        protected virtual void CheckCustomRights()
        {
            if (!IsFeatureActiveInCurrentSiteCollection())
            {
                SPUtility.TransferToErrorPage(FeatureNotActiveErrorMessage);
                return;
            }
            else if (!SPContext.Current.Web.UserIsWebAdmin)
                SPUtility.HandleAccessDenied(new UnauthorizedAccessException());
        }
        protected bool IsSPOrganizerSolutionExists()
        {
            SPFarm farms = SPFarm.Local;
            var solution = farms.Solutions.GetValue<SPSolution>(SPOHelper.SPOServiceSolutionGuid);
            return solution != null;

        }
        protected bool IsSPOrganizerFeatureActive()
        {
            SPFarm farms = SPFarm.Local;
            var feature = farms.FeatureDefinitions.GetValue<SPFeatureDefinition>(SPOHelper.SPOServiceFeatureGuid);
            // A definition that is installed but not Online counts as inactive.
            return feature != null && feature.Status == SPObjectStatus.Online;
        }
    }
}
