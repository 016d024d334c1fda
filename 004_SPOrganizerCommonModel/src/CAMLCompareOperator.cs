using System;
using System.Collections.Generic;
using Microsoft.SharePoint;

namespace SPOrganizer.Common.Model
{
    /// <summary>
    /// Class to give CAML brackets to input operators like EQ,NEQ,GT,LT,GTE,LTE,BEGINSWITH,CONTAINS
    /// </summary>
    /// <example>
    /// I/P: EQ
    /// O/P: &lt;Eq&gt;&lt;/Eq&gt;
    /// </example>
    public class CAMLCompareOperator
    {
        string QueryOperator = string.Empty;
        SPList curList = null;
        string FieldInternalName = string.Empty;
        string FieldValue = string.Empty;
        FieldRef fieldRef = null;
        ValueRef valueRef = null;
        QueryBuilder query;

        /// <summary>
        ///  Constructor to Class CAMLCompareOperator with List,FieldInternalName,FieldValue,opname
        /// </summary>
        /// <param name="list">List To get the FieldRef and ValueRef</param>
        /// <param name="query">QueryBuilder</param>
        public CAMLCompareOperator(SPList list, QueryBuilder query)
        {
            curList = list;
            this.query = query;
            FieldInternalName = query.FieldInternalName;
            FieldValue = query.FieldValue;
            QueryOperator = query.OperatorName;
        }
        /// <summary>
        /// Constructor to Class CAMLCompareOperator with FieldInternalName,FieldValue,opname
        /// </summary>
        /// <param name="query">Querybuilder object</param>
        public CAMLCompareOperator( QueryBuilder query)
        {
            this.query = query;
        }
        /// <summary>
        /// Return a string combination of FieldRef and Value ,If valid field and Operator provided else returns empty string
        /// </summary>
        /// <example>
        /// //I/P: &lt;Eq&gt; &lt;FieldRef Name='Title' /&gt;&lt;VALUE Type='Text'&gt;"Employee"&lt;/VALUE&gt; &lt;/Eq&gt;
        /// O/P: &lt;Eq&gt;&lt;/Eq&gt;
        /// </example>
        public string FieldRefAndValue
        {
            get
            {
                // An empty internal name produces an empty clause, so callers can skip the
                // condition.
                if (string.IsNullOrEmpty(query.FieldInternalName))
                    return string.Empty;
                fieldRef = new FieldRef(curList, query);
                valueRef = new ValueRef(curList, query);
                if (fieldRef.IsFieldExists)
                {
                    // IsNull and IsNotNull take only a FieldRef and no Value element, whatever the
                    // value holds.
                    if (String.Equals(Singleton.GetInstance().IsNULL, query.OperatorName, StringComparison.InvariantCultureIgnoreCase) || String.Equals(Singleton.GetInstance().IsNotNULL, query.OperatorName, StringComparison.InvariantCultureIgnoreCase))
                        return string.Format("<{0}>{1}</{0}>", query.OperatorName, fieldRef.FieldRefElement);
                    string sValueRef = valueRef.ValueElement;
                    // A value that is empty or only whitespace turns Eq into IsNull and Neq into
                    // IsNotNull, because CAML cannot compare against an empty value. Other
                    // operators keep the empty Value; a null FieldValue throws here.
                    if (String.IsNullOrEmpty(query.FieldValue.Trim()))
                    {
                        if (String.Equals(Singleton.GetInstance().EQ, query.OperatorName, StringComparison.InvariantCultureIgnoreCase))
                            return string.Format("<{0}>{1}</{0}>", Singleton.GetInstance().IsNULL, fieldRef.FieldRefElement);
                        else if (String.Equals(Singleton.GetInstance().NEQ, query.OperatorName, StringComparison.InvariantCultureIgnoreCase))
                            return string.Format("<{0}>{1}</{0}>", Singleton.GetInstance().IsNotNULL, fieldRef.FieldRefElement);
                        else
                            return string.Format("<{0}>{1}{2}</{0}>", query.OperatorName, fieldRef.FieldRefElement, sValueRef);
                    }
                    else
                        return string.Format("<{0}>{1}{2}</{0}>", query.OperatorName, fieldRef.FieldRefElement, sValueRef);
                }
                else
                    return string.Empty;
            }
        }
    }
}
