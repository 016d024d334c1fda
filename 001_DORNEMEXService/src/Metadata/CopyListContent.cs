/*
 * Holds the state of a list-copy operation in one half of a partial class. Ids and names for the
 * source and destination lists, webs and sites sit in auto-properties and one public field, and
 * one private Guid list lasts as long as the instance. Each property starts at its type's default
 * until a caller assigns it.
 */
using Microsoft.SharePoint;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.WebPartPages;
using System;
using System.Collections.Generic;

namespace DORNEMEX.Service.Metadata
{
    public partial class CopyListContent
    {
        public string Definition;
        // Source lists this run has begun to merge; a lookup to one of them is not merged again.
        private readonly List<Guid> listsInMerge = new List<Guid>();

        public System.Guid srcListId
        {
            get;
            set;
        }

        public System.Guid destlistId
        {
            get;
            set;
        }

        public string FieldDisplayName { get; set; }
        public string FieldValue { get; set; }
        public string url { get; set; }
        public Guid srcWebId { get; set; }

        public Guid destWebId { get; set; }

        public Guid srcsiteId
        {
            get;
            set;
        }

        public Guid currentSiteId
        {
            get;
            set;
        }

        public string currentWebUser
        {
            get;
            set;
        }

        /// <summary>
        /// This list, mergingListNames and destlstwebid start out null because nothing creates
        /// them, so a caller must assign a list before adding to it.
        /// </summary>
        public List<System.Guid> currentWebIds
        {
            get;
            set;
        }

        public List<string> mergingListNames { get; set; }

        public List<string> destlstwebid { get; set; }

        public string ErrorMessage
        {
            get;
            set;
        }

        /// <summary>
        /// Any int is accepted here, since no setter checks its range.
        /// </summary>
        public int versioningOption
        {
            get;
            set;
        }

        public bool permissions
        {
            get;
            set;
        }

        public string queryGen
        {
            get;
            set;
        }

        public SPViewCollection.SPViewType listViews
        {
            get;
            set;
        }

        public Guid desttermsetguid
        {
            get;
            set;
        }
    }
}
