/*
 * Declares the shared state of the partial MergeLists class: identifiers of source and destination
 * lists, webs and sites, column and name lists, mapping and filter settings, a service application
 * proxy, and a record of source lists already being merged.
 */
using Microsoft.SharePoint;
using Microsoft.SharePoint.Taxonomy;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Runtime.InteropServices;
using System.Security.Policy;
using System.Web.Configuration;
using DORNEMEX.Service;

namespace DORNEMEX.Service.Metadata
{
    public partial class MergeLists
    {
        /// <summary>
        /// Public field rather than a property, so callers read and write it directly; it starts
        /// null.
        /// </summary>
        public string Definition;
        // Source lists this run has begun to merge; a lookup to one of them is not merged again.
        private readonly List<Guid> listsInMerge = new List<Guid>();

        #region Properties
        /// <summary>
        /// Every property here is auto-implemented with no checks, so any value a caller assigns is
        /// kept as given; Guid, bool and int properties start at their type defaults.
        /// </summary>
        public Guid srcListId { get; set; }
        public Guid destlistId { get; set; }
        public string FieldDisplayName { get; set; }
        public string FieldValue { get; set; }
        public string MappingValue { get; set; }
        public string url { get; set; }
        /// <summary>
        /// The list properties have no initializer and stay null until assigned, unlike
        /// listsInMerge, so code that enumerates them needs them set first.
        /// </summary>
        public List<string> mappcol { get; set; }
        public List<string> srcmappedColumns { get; set; }
        public List<string> destmappedColumns { get; set; }
        public bool mappingFieldEnable { get; set; }
        public string keyReferenceColumn { get; set; }
        public int versioningOption { get; set; }
        public Guid srcWebId { get; set; }
        public Guid destWebId { get; set; }
        public Guid srcsiteId { get; set; }
        public Guid currentSiteId { get; set; }
        public string currentWebUser { get; set; }
        public List<Guid> currentWebIds { get; set; }
        public List<string> mergingListNames { get; set; }
        public List<string> destlstwebid { get; set; }
        public string filterQuery { get; set; }
        public string ErrorMessage { get; set; }
        public List<string> srcMappedWebs { get; set; }
        public List<string> srcMappedlsts { get; set; }
        public DORNEMEXServiceApplicationProxy proxy { get; set; }

        public Guid desttermsetguid { get; set; }
        public bool lookuplistCreation { get; set; }


        #endregion
    }
}
