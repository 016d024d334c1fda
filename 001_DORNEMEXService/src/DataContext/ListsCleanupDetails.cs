/*
 * Deletes or recycles whole SharePoint lists on request and returns one record per list.
 * ListsCleanupDetails carries the IsDelete switch and ListRemoval entries naming site, web and
 * list ids. ListDeletionCollection runs one ListDeletion per entry. Each ListDeletion opens its
 * list, fills an ItemCleanUp from it, removes the list, updates the web and logs the result. Any
 * exception becomes an "Error" record, so the rest of the batch goes on.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using Microsoft.SharePoint;
using DORNEMEX.Service.Entities;
using DORNEMEX.Service.Logging;

namespace DORNEMEX.Service.DataContext
{
    [DataContract]
    public class ListsCleanupDetails
    {
        private bool isDelete;

        /// <summary>
        /// True deletes every list in the batch permanently; false sends every list to the recycle
        /// bin.
        /// </summary>
        [DataMember]
        public bool IsDelete
        {
            set { isDelete = value; }
            get { return isDelete; }
        }

        private List<ListRemoval> lsts;

        [DataMember]
        public List<ListRemoval> Lists
        {
            set { lsts = value; }
            get { return lsts; }
        }
    }

    [DataContract]
    public class ListRemoval
    {
        private Guid siteId;

        [DataMember]
        public Guid SiteId
        {
            set { siteId = value; }
            get { return siteId; }
        }

        private Guid webId;

        [DataMember]
        public Guid WebId
        {
            set { webId = value; }
            get { return webId; }
        }

        private Guid listId;

        [DataMember]
        public Guid ListId
        {
            set { listId = value; }
            get { return listId; }
        }
    }

    //used for list deletion
    internal class ListDeletionCollection
    {
        private ListsCleanupDetails _lists;

        /// <summary>
        /// Stores the request unchecked; a null request or a null Lists collection surfaces as an
        /// exception from RemoveLists.
        /// </summary>
        internal ListDeletionCollection(ListsCleanupDetails lists)
        {
            _lists = lists;
        }

        /// <summary>
        /// One mode applies to the whole batch. The result has one record per entry, in the same
        /// order as Lists.
        /// </summary>
        internal List<ItemCleanUp> RemoveLists(string user)
        {
            var removingListDetails = new List<ItemCleanUp>();
            if (_lists.IsDelete) removingListDetails = DeleteLists(user);
            else removingListDetails = RecycleLists(user);
            return removingListDetails;
        }

        private List<ItemCleanUp> DeleteLists(string user)
        {
            var removingLists = new List<ItemCleanUp>();
            // A null entry makes the ListDeletion constructor throw ArgumentNullException, which
            // escapes this loop and ends the batch.
            foreach (ListRemoval lst in _lists.Lists)
            {
                ListDeletion instance = new ListDeletion(lst);
                removingLists.Add(instance.DeleteList(user));
            }
            return removingLists;
        }

        private List<ItemCleanUp> RecycleLists(string user)
        {
            var removingLists = new List<ItemCleanUp>();

            foreach (ListRemoval lst in _lists.Lists)
            {
                ListDeletion instance = new ListDeletion(lst);
                removingLists.Add(instance.RecycleList(user));
            }

            return removingLists;
        }
    }

    internal class ListDeletion
    {
        private ListRemoval cleanupList;

        internal ListDeletion(ListRemoval lst)
        {
            if (lst == null) throw new ArgumentNullException("list");
            cleanupList = lst;
        }

        /// <summary>
        /// Resolves the web through site.AllWebs and the list through the web's Lists indexer, both
        /// by id. Any exception from these lookups lands in the catch, which returns a record
        /// marked Error.
        /// </summary>
        internal ItemCleanUp DeleteList(string user)
        {
            SPSite site = null;
            SPWeb web = null;
            SPList list = null;
            string remarks;
            ItemCleanUp removingListDetails = new ItemCleanUp();

            try
            {
                site = new SPSite(cleanupList.SiteId);
                web =site.AllWebs[cleanupList.WebId];
                list = web.Lists[cleanupList.ListId];
                // Details are copied before list.Delete, while the list can still be read.
                removingListDetails = GetRemovingListDetails(list, user);
                removingListDetails.IsDelete = true;
                remarks = "The list " + list.Title + " from the web " + web.Title + " is deleted.";
                removingListDetails.Remarks = "Done";
                removingListDetails.Status = "Success";
                list.Delete();
                // If web.Update throws, the record turns into an error even though list.Delete has
                // already returned.
                web.Update();
                LoggingService.LogMessage("SPIOService", remarks);
            }
            catch (Exception ex)
            {
                // Builds the error remark from the titles found, or from the requested ids where
                // the lookups themselves caused the failure.
                removingListDetails.Remarks = "The list " + (list != null ? list.Title : cleanupList.ListId.ToString()) + " from the web " + (web != null ? web.Title : cleanupList.WebId.ToString()) + " is not deleted due to " + ex.Message;
                removingListDetails.Status = "Error";
                LoggingService.LogError("SPIOService", ex.Message);
            }
            finally
            {
                if (web != null)
                {
                    web.Dispose();
                    web = null;
                }
                if (site != null)
                {
                    site.Dispose();
                    site = null;
                }
            }

            return removingListDetails;
        }

        /// <summary>
        /// Fills the record from the request's ids plus the list's title, icon and parent web;
        /// FileSize and Listitemid are fixed values, not read from the list. IconUrl keeps only the
        /// text after the last '/': for example, an ImageUrl of "/images/a.png" gives "a.png", and
        /// with no '/' at all LastIndexOf returns -1, so the whole string is kept. ParentwebId is
        /// the parent web's own id when that web is the root web, and its parent's id otherwise.
        /// </summary>
        private ItemCleanUp GetRemovingListDetails(SPList list,string user)
        {
            return new ItemCleanUp()
            {
                Id=1,
                Deletedby = user,
                Deleteddate=DateTime.UtcNow,
                FileSize = 14,
                WebId = cleanupList.WebId,
                SitecollectionId = cleanupList.SiteId,
                ListId = cleanupList.ListId,
                Listitemid = 1,
                ListName = list.Title,
                Name = list.Title,
                IconUrl = list.ImageUrl.Substring(list.ImageUrl.LastIndexOf("/") + 1),
                ParentwebId = list.ParentWeb.IsRootWeb ? list.ParentWeb.ID : list.ParentWeb.ParentWebId
            };
        }

        /// <summary>
        /// Follows the same steps as DeleteList but recycles the list instead. The Guid from
        /// list.Recycle becomes RecycleId, which keeps the record's default value when recycling
        /// fails.
        /// </summary>
        internal ItemCleanUp RecycleList(string user)
        {
            SPSite site = null;
            SPWeb web = null;
            SPList list = null;
            string remarks;
            ItemCleanUp removingListDetails = new ItemCleanUp();

            try
            {
                site = new SPSite(cleanupList.SiteId);
                web = site.AllWebs[cleanupList.WebId];
                list = web.Lists[cleanupList.ListId];
                removingListDetails = GetRemovingListDetails(list,user);
                // False marks the record as recycled rather than permanently deleted.
                removingListDetails.IsDelete = false;
                // Replaces the timestamp set in GetRemovingListDetails with the time just before
                // recycling.
                removingListDetails.Deleteddate = DateTime.UtcNow;
                remarks = "The list " + list.Title + " from the web " + web.Title + " is deleted.";
                removingListDetails.Remarks = "Done";
                removingListDetails.Status = "Success";
                removingListDetails.RecycleId = list.Recycle();
                web.Update();
                LoggingService.LogMessage("SPIOService", remarks);
            }
            catch (Exception ex)
            {
                // Uses titles where the lookups succeeded and the requested ids otherwise.
                removingListDetails.Remarks = "The list " + (list != null ? list.Title : cleanupList.ListId.ToString()) + " from the web " + (web != null ? web.Title : cleanupList.WebId.ToString()) + " is not deleted due to " + ex.Message;
                removingListDetails.Status = "Error";
                LoggingService.LogError("SPIOService", ex.Message);
            }
            finally
            {
                // The web is released before the site it came from.
                if (web != null)
                {
                    web.Dispose();
                    web = null;
                }
                if (site != null)
                {
                    site.Dispose();
                    site = null;
                }
            }

            return removingListDetails;
        }
    }
}
