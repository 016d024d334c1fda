/*
 * Lists the subsites of the current web that the current user can see. Each one becomes a
 * serializable WebDetial record holding its title, URL, icon, size, parent and a relative
 * last-modified text.
 */
using System;
using System.Collections.Generic;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.Workflow;

namespace SPOrganizer.Common.Model
{
    [Serializable]
    public class SiteDetials
    {
        /// <summary>
        /// Read when the object is created, so an instance can only be built inside a request that
        /// has an SPContext.
        /// </summary>
        SPSite _currentSite = SPContext.Current.Site;

        public SiteDetials() { }

        /// <summary>
        /// Get the Details of Sites with Details
        /// </summary>
        public List<WebDetial> GetAllSiteWebWithDetails()
        {
            List<WebDetial> _webDetialCollection = new List<WebDetial>();
            // The subwebs come already filtered to those the current user has access to.
            IEnumerable<SPWeb> _webCollection = SPContext.Current.Web.GetSubwebsForCurrentUser();
            try
            {
                foreach (SPWeb _web in _webCollection)
                {
                  try
                  {
                    WebDetial _oWebDetial = new WebDetial();
                    _oWebDetial.FileSize = OrganizerUtility.GetWebSize(_web);
                    _oWebDetial.ParentWebTitle = _web.ParentWeb.Title;
                    _oWebDetial.ParentWebId = _web.ParentWebId;
                    // MapWebToIcon returns a pair whose First holds the icon URL.
                    System.Web.UI.Pair _icon = SPUtility.MapWebToIcon(_web);
                    _oWebDetial.IconUrl = _icon.First.ToString();
                    // Produces text for the gap between the last item change and now, rather than
                    // a timestamp.
                    _oWebDetial.LastModified = SPUtility.TimeDeltaAsString(_web.LastItemModifiedDate, DateTime.UtcNow.ToUniversalTime());
                    _oWebDetial.WebId = _web.ID;
                    _oWebDetial.WebTitle = _web.Title;
                    _oWebDetial.RelativeUrl = _web.ServerRelativeUrl;
                    _webDetialCollection.Add(_oWebDetial);
                  }
                  finally
                  {
                    // Each SPWeb from the enumeration is disposed here, even if building its
                    // record throws.
                    _web.Dispose();
                  }
                }
            }
            catch (Exception ex)
            {
                // Any error sends the request to the standard error page with the exception
                // message.
                SPUtility.TransferToErrorPage(ex.Message);
            }
            return _webDetialCollection;
        }
    }

    [Serializable]
    public class WebDetial
    {
        public string WebTitle { get; set; }
        public string RelativeUrl { get; set; }
        public string IconUrl { get; set; }
        public Int64 FileSize { get; set; }
        public string LastModified { get; set; }
        public Guid WebId { get; set; }
        public string ParentWebTitle { get; set; }
        public Guid ParentWebId { get; set; }
    }
}
