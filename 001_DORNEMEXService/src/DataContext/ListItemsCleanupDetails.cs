/*
 * Removes SharePoint list items on request and reports the outcome for each one.
 * ListItemsCleanupDetails arrives as a data contract holding an IsDelete flag and ListItemRemoval
 * entries that locate each item by site, web, list and item id. ListItemDeletionCollection builds
 * one ListItemDeletion per entry. Each ListItemDeletion opens the item, copies its details into an
 * ItemCleanUp, and then either deletes it outright or sends it to the recycle bin. Exceptions are
 * caught per item, so one bad entry yields an "Error" record instead of stopping the others.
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
    public class ListItemsCleanupDetails
    {
        private bool isDelete;

        /// <summary>
        /// True deletes every item in the batch permanently; false sends every item to the recycle
        /// bin.
        /// </summary>
        [DataMember]
        public bool IsDelete
        {
            set { isDelete = value; }
            get { return isDelete; }
        }

        private List<ListItemRemoval> itemsToRemove;

        [DataMember]
        public List<ListItemRemoval> ItemsToRemove
        {
            set { itemsToRemove = value; }
            get { return itemsToRemove; }
        }
    }

    [DataContract]
    public class ListItemRemoval
    {
        private Guid siteId;

        [DataMember]
        public Guid SiteId
        {
            set { siteId=value; }
            get { return siteId; }
        }

        private Guid wedId;

        /// <summary>
        /// The id passed to site.OpenWeb to reach the web that holds the item.
        /// </summary>
        [DataMember]
        public Guid WedId
        {
            set { wedId = value; }
            get { return wedId; }
        }

        private Guid listId;

        [DataMember]
        public Guid ListId
        {
            set { listId = value; }
            get { return listId; }
        }

        private int itemId;

        /// <summary>
        /// Item id within the list, looked up with GetItemById.
        /// </summary>
        [DataMember]
        public int ItemId
        {
            set { itemId = value; }
            get { return itemId; }
        }
    }

    //used for listitem deletion
    internal class ListItemDeletionCollection
    {
        private ListItemsCleanupDetails _items;

        /// <summary>
        /// Stores the request without checks; a null request or a null ItemsToRemove only fails
        /// later, when RemoveItems runs.
        /// </summary>
        internal ListItemDeletionCollection(ListItemsCleanupDetails items)
        {
            _items = items;
        }

        /// <summary>
        /// One mode applies to the whole batch, chosen from IsDelete. The result holds one
        /// ItemCleanUp per entry, in request order; the empty list created first is replaced by
        /// whichever branch runs.
        /// </summary>
        internal List<ItemCleanUp> RemoveItems(string currentUser)
        {
            var removingItemDetails = new List<ItemCleanUp>();
            if (_items.IsDelete) removingItemDetails = DeleteItems(currentUser);
            else removingItemDetails = RecycleItems(currentUser);

            return removingItemDetails;
        }

        private List<ItemCleanUp> DeleteItems(string currentUser)
        {
            var jobProperties = new List<ItemCleanUp>();
            // A null entry makes the ListItemDeletion constructor throw ArgumentNullException,
            // which is not caught here and ends the whole batch.
            foreach(ListItemRemoval item in _items.ItemsToRemove)
            {
                ListItemDeletion instance = new ListItemDeletion(item);
                jobProperties.Add(instance.Delete(currentUser));
            }

            return jobProperties;
        }

        private List<ItemCleanUp> RecycleItems(string currentUser)
        {
            var jobProperties = new List<ItemCleanUp>();
            foreach(ListItemRemoval item in _items.ItemsToRemove)
            {
                ListItemDeletion instance = new ListItemDeletion(item);
                jobProperties.Add(instance.Recycle(currentUser));
            }

            return jobProperties;
        }
    }

    internal class ListItemDeletion
    {
        private ListItemRemoval _itemDetails;

        internal ListItemDeletion(ListItemRemoval itemDetail)
        {
            if (itemDetail == null) throw new ArgumentNullException("listitemdetail");
            _itemDetails = itemDetail;
        }

        /// <summary>
        /// Builds the record from the live item: size from Utility.GetListItemSize converted to
        /// long, the ids of the web, site collection, parent web and list, plus display name, title
        /// and icon URL. RecycleId starts as Guid.Empty; callers then set IsDelete, Deleteddate
        /// and, when recycling, RecycleId.
        /// </summary>
        private ItemCleanUp GetRemovingItemDetail(SPListItem Listitem,string user)
        {
            return new ItemCleanUp()
            {
                FileSize = Convert.ToInt64(Utility.GetListItemSize(Listitem)),
                Deletedby = user,
                Deleteddate = DateTime.UtcNow,
                WebId = Listitem.Web.ID,
                SitecollectionId = Listitem.Web.Site.ID,
                RecycleId = Guid.Empty,
                Id = 1,
                IconUrl = Utility.GetListItemIconUrl(Listitem),
                ListId = Listitem.ParentList.ID,
                ListName = Listitem.ParentList.Title,
                ParentwebId = Listitem.Web.ParentWebId,
                Name = Listitem.DisplayName,
                ItemTitle=Listitem.Title,
                Listitemid =Listitem.ID
            };
        }

        /// <summary>
        /// Opens the site, web, list and item by id and copies the item's details while it still
        /// exists. It then marks the record Success and deletes the item. If any later step throws,
        /// the catch replaces Remarks and Status, but the fields copied earlier stay filled.
        /// </summary>
        internal ItemCleanUp Delete(string currentUser)
        {
            SPSite site = null;
            SPWeb web = null;
            SPList list = null;
            SPListItem listitem = null;
            string remarks;
            // Starting from an empty record means a failure before the details are read returns a
            // record that carries only the error Remarks and Status.
            ItemCleanUp removingItemDetails =new ItemCleanUp();

            try
            {
                site = new SPSite(_itemDetails.SiteId);
                web = site.OpenWeb(_itemDetails.WedId);
                list = web.Lists.GetList(_itemDetails.ListId, false);
                listitem = list.GetItemById(_itemDetails.ItemId);
                removingItemDetails = GetRemovingItemDetail(listitem, currentUser);
                removingItemDetails.IsDelete = true;
                removingItemDetails.Deleteddate = DateTime.UtcNow;
                remarks = "The listitem " + listitem.Title + " from the list " + list.Title + " is deleted.";
                removingItemDetails.Remarks = "Done";
                removingItemDetails.Status = "Success";
                // The record is already marked Success at this point, so a throw from Delete or
                // Update is what turns a filled record into an error one.
                listitem.Delete();
                list.Update();
                // The success message is logged only after both the delete and the list update
                // have returned.
                LoggingService.LogMessage("SPIOService", remarks);
            }
            catch (Exception ex)
            {
                // Builds the remark from the titles found, or from the requested ids where the
                // lookups themselves caused the failure.
                remarks = "The listitem " + (listitem != null ? listitem.Title : _itemDetails.ItemId.ToString()) + " from the list " + (list != null ? list.Title : _itemDetails.ListId.ToString()) + " is not deleted due to " + ex.Message;
                removingItemDetails.Remarks = remarks;
                removingItemDetails.Status = "Error";
                // Only the exception message goes to the log; the fuller remark stays on the
                // returned record.
                LoggingService.LogError("SPIOService", ex.Message);
            }
            finally
            {
                // Disposes the objects the try opened.
                if (web != null)
                {
                    // The web is released before the site it was opened from.
                    web.Dispose();
                    web = null;
                }
                if (site != null)
                {
                    site.Dispose();
                    site = null;
                }
            }

            return removingItemDetails;
        }

        /// <summary>
        /// Follows the same steps as Delete but sends the item to the recycle bin instead. The Guid
        /// returned by Recycle is stored as RecycleId, which stays Guid.Empty when recycling fails.
        /// </summary>
        internal ItemCleanUp Recycle(string user)
        {
            SPSite site = null;
            SPWeb web = null;
            SPList list = null;
            SPListItem listitem = null;
            string remarks;
            ItemCleanUp removingItemDetails = new ItemCleanUp();

            try
            {
                site = new SPSite(_itemDetails.SiteId);
                web = site.OpenWeb(_itemDetails.WedId);
                list = web.Lists.GetList(_itemDetails.ListId, false);
                listitem = list.GetItemById(_itemDetails.ItemId);
                removingItemDetails = GetRemovingItemDetail(listitem, user);
                // False marks this record as recycled rather than permanently deleted.
                removingItemDetails.IsDelete = false;
                removingItemDetails.Deleteddate = DateTime.UtcNow;
                remarks = "The listitem " + listitem.Title + " from the list " + list.Title + " is deleted.";
                removingItemDetails.Remarks = "Done";
                removingItemDetails.Status = "Success";
                // The Guid returned by Recycle identifies the new recycle bin entry and is kept on
                // the record.
                removingItemDetails.RecycleId = listitem.Recycle();
                list.Update();
                LoggingService.LogMessage("SPIOService", remarks);
            }
            catch (Exception ex)
            {
                // Uses the same fallback as Delete: titles where the lookups succeeded, the
                // requested ids otherwise.
                remarks = "The listitem " + (listitem != null ? listitem.Title : _itemDetails.ItemId.ToString()) + " from the list " + (list != null ? list.Title : _itemDetails.ListId.ToString()) + " is not deleted due to " + ex.Message;
                removingItemDetails.Remarks = remarks;
                removingItemDetails.Status = "Error";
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

            return removingItemDetails;
        }
    }
}
