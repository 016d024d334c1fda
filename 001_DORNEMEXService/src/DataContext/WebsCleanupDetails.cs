/*
 * Deletes a SharePoint web together with every web below it, saving a cleanup record for each
 * removed web through EntitiesContext. WebsCleanupDetails carries WebRemoval entries naming a site
 * and a web id; WebDeletion takes one entry plus a database connection string. DeleteWeb first
 * checks that the web exists and reads its size. It then deletes the sub webs through
 * DeleteSubWeb, deepest first, before deleting the web itself and inserting its ItemCleanUp row.
 * Errors are logged, and DeleteWeb writes no row for a web whose deletion fails.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using Microsoft.SharePoint;
using DORNEMEX.Service.Logging;
using System.Linq;
using System.Web.UI;
using Microsoft.SharePoint.Utilities;
using DORNEMEX.Service.Entities;


namespace DORNEMEX.Service.DataContext
{
    [DataContract]
    public class WebsCleanupDetails
    {
        private List<WebRemoval> webDetals;
        /// <summary>
        /// With no Name on DataMember, the serialized name is webs, spelled as here.
        /// </summary>
        [DataMember]
        public List<WebRemoval> webs
        {
            set { webDetals = value;}
            get { return webDetals; }
        }
    }

    [DataContract]
    public class WebRemoval
    {
        private Guid sId;
        [DataMember]
        public Guid SiteId
        {
            set { sId=value;}
            get { return sId; }
        }

        private Guid wId;

        [DataMember]
        public Guid WebId
        {
            set { wId = value; }
            get { return wId; }
        }
    }

    internal class WebDeletion
    {
        private WebRemoval webDetail;
        private string connectionString = string.Empty;

        /// <summary>
        /// Stores both values without checks; a null entry fails inside DeleteWeb's try and is only
        /// logged.
        /// </summary>
        internal WebDeletion(WebRemoval webdetails, string connectionString)
        {
            webDetail = webdetails;
            this.connectionString = connectionString;
        }

        /// <summary>
        /// Returns nothing: the outcome is either the inserted row or a log entry. The web's size
        /// is read before any of its sub webs is deleted.
        /// </summary>
        internal void DeleteWeb(string user)
        {
            SPSite site = null;
            SPWeb web = null;
            string remarks;
            ItemCleanUp item=new ItemCleanUp();
            try
            {
                site = new SPSite(webDetail.SiteId);
                // When the web id is not found, nothing happens: no delete, no row and no log
                // entry.
                if (isWebExists(webDetail.WebId, site))
                {
                    web = site.AllWebs[webDetail.WebId];
                    long fileSize=Utility.GetWebSize(site.ID,web);
                    // Each child is handled by DeleteSubWeb, which catches its own errors, so one
                    // failing child does not stop the next.
                    foreach (SPWeb subWeb in web.Webs)
                    {
                        DeleteSubWeb(subWeb, user);
                    }
                    item = RemovingWebDetails(web, user);
                    item.FileSize = fileSize;
                    remarks = "The web " + web.Title + " is deleted.";
                    item.Remarks = "Done";
                    item.Status = "Success";
                    // The row is inserted only after web.Delete returns; a throw from Delete skips
                    // the insert and goes to the catch.
                    web.Delete();
                    LoggingService.LogMessage("SPIOService", remarks);
                    // Each save opens its own context from connectionString and submits at once.
                    using (EntitiesContext entities = new EntitiesContext(connectionString))
                    {
                        entities.ItemCleanUpEntries.InsertOnSubmit(item);
                        entities.SubmitChanges();  
                    }
                }
            }
            catch (Exception ex)
            {
                // Needs a site and a web that still exists; otherwise only the error is logged.
                LoggingService.LogError("SPIOService", ex.Message);
                if (site != null && isWebExists(webDetail.WebId, site))
                {
                    web = site.AllWebs[webDetail.WebId];
                    item.Remarks = "The web " + web.Title + " is not deleted due to " + ex.Message;
                }
                item.Status = "Error";
            }
            finally
            { 
                if (site != null) 
                {
                    site.Dispose();
                    site = null;
                }
            }
        }

        /// <summary>
        /// Builds the record for a web. IsDelete is true, ListId is Guid.Empty because no list is
        /// involved, and the icon is the first value of SPUtility.MapWebToIcon. FileSize is left
        /// for the caller to set.
        /// </summary>
        private ItemCleanUp RemovingWebDetails(SPWeb web,string user)
        {
            ItemCleanUp item = new ItemCleanUp();
            item.Id = 1;
            item.IsDelete = true;
            item.Name = web.Title;
            item.ParentwebId = web.ParentWebId;
            item.WebId = web.ID;
            item.SitecollectionId = web.Site.ID;
            Pair icon = SPUtility.MapWebToIcon(web);
            item.IconUrl = icon.First.ToString();
            item.ListId = Guid.Empty;
            item.Listitemid = 1;
            item.Deletedby = user;
            item.Deleteddate=DateTime.UtcNow;
            return item;
        }

        /// <summary>
        /// Works depth first: the children of each sub web are deleted and recorded before the sub
        /// web itself, and each row is saved in its own context. Exceptions are logged and
        /// swallowed at every level, so the caller carries on.
        /// </summary>
        private void DeleteSubWeb(SPWeb web,string user)
        {
            try
            {
                SPSite site = web.Site;
                ItemCleanUp item=null;
                if (site != null)
                {
                    long filesize = Utility.GetWebSize(site.ID, web);
                    foreach (SPWeb subWeb in web.Webs)
                    {
                        DeleteSubWeb(subWeb, user);
                    }
                    item=RemovingWebDetails(web, user);
                    item.FileSize = filesize;
                    web.Delete();
                }
                using (EntitiesContext entities = new EntitiesContext(connectionString))
                {
                    entities.ItemCleanUpEntries.InsertOnSubmit(item);
                    entities.SubmitChanges();
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError("SPIOService", ex.Message);
            }
        }

        /// <summary>
        /// Walks the webs of the site collection in order and returns true at the first id match,
        /// so its cost grows with the number of webs.
        /// </summary>
        private bool isWebExists(Guid WebId, SPSite site)
        {
            // Each web is opened to compare ids and disposed straight after.
            foreach (SPWeb web in site.AllWebs)
            {
                using (web)
                {
                    if (web.ID == WebId)
                    {
                        return true;
                    }
                }
            }
            return false;
        }
    }
}
