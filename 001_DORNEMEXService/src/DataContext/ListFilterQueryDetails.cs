/*
 * Data contracts that carry list filter conditions to the service. ListFilterQueryDetails wraps a
 * list of ListFilterQuery entries, and each entry holds an operator, a property name, a value and
 * a combining flag, all as plain strings.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace DORNEMEX.Service.DataContext
{
    [DataContract]
    public class ListFilterQueryDetails
    {
        private List<ListFilterQuery> filterQuery;
        /// <summary>
        /// With no Name set on DataMember, the serialized name is the property name
        /// listfilterQueries, spelled exactly as here.
        /// </summary>
        [DataMember]
        public List<ListFilterQuery> listfilterQueries
        {
            set { filterQuery = value; }
            get { return filterQuery; }
        }
    }
    [DataContract]
    public class ListFilterQuery
    {
        private string listfilterOperator;
        [DataMember]
        public string ListFilterOperator
        {
            set { listfilterOperator = value; }
            get { return listfilterOperator; }
        }

        private string listpropertyName;
        [DataMember]
        public string ListPropertyName
        {
            set { listpropertyName = value; }
            get { return listpropertyName; }
        }
        private string listfilterValue;
        [DataMember]
        public string ListFilterValue
        {
            set { listfilterValue = value; }
            get { return listfilterValue; }
        }

        /// <summary>
        /// Kept as a string, so nothing here checks or parses its value.
        /// </summary>
        private string listandChecked;
        [DataMember]
        public string ListAndChecked
        {
            set { listandChecked = value; }
            get { return listandChecked; }
        }



    }
}
