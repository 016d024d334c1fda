using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using Microsoft.SharePoint;

namespace SPOrganizer.Common.Model
{
    /// <summary>
    /// ListQueryInfo is a DataStructure used for custom list configuration
    /// </summary>
    [Serializable]
    public class ListQueryInfo
    {
        #region custom list configration

        /// <summary>
        /// Make it true if you have to filter list by BaseType
        /// </summary>
        [XmlAttribute]
        public bool HasListFilterBasedOnBaseType { get; set; }

        /// <summary>
        /// Base Type of List, By default it will be "Generic List"
        /// </summary>
        [XmlAttribute]
        public SPBaseType ListBaseType { get; set; }

        /// <summary>
        /// This make it ON or OFF for including Application List
        /// </summary>
        [XmlAttribute]
        public bool IsIncludeApplicationList { get; set; }
        /// <summary>
        /// Use local web or all the sub-webs
        /// </summary>
        [XmlAttribute]
        public bool IsRootLevel { get; set; }

        #endregion
    }
}
