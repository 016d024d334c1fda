using System.Collections.Generic;
using System.Runtime.Serialization;

namespace DORNEMEX.Service.DataContext
{
    /// <summary>
    /// Filter criteria for webs, with the same shape as the list filter.
    /// </summary>
    [DataContract]
    public class WebFilterQueryDetails
    {
        private List<WebFilterQuery> filterQuery;
        [DataMember]
        public List<WebFilterQuery> webfilterQueries
        {
            set { filterQuery = value; }
            get { return filterQuery; }
        }
    }
    [DataContract]
    public class WebFilterQuery
    {
        /// <summary>
        /// The private fields use the property names with a lower-case second letter; the data
        /// contract is set by the property names.
        /// </summary>
        private string WebfilterOperator;
        [DataMember]
        public string WebFilterOperator
        {
            set { WebfilterOperator = value; }
            get { return WebfilterOperator; }
        }

        private string WebpropertyName;
        [DataMember]
        public string WebPropertyName
        {
            set { WebpropertyName = value; }
            get { return WebpropertyName; }
        }
        /// <summary>
        /// The value is always sent as a string, whatever type the property it is compared against.
        /// </summary>
        private string WebfilterValue;
        [DataMember]
        public string WebFilterValue
        {
            set { WebfilterValue = value; }
            get { return WebfilterValue; }
        }

        /// <summary>
        /// WebAndChecked is passed on as a string, not a bool.
        /// </summary>
        private string WebandChecked;
        [DataMember]
        public string WebAndChecked
        {
            set { WebandChecked = value; }
            get { return WebandChecked; }
        }



    }
}
