/*
 * Decides whether one SharePoint web satisfies a list of property filters, returning that web's ID
 * when it does and Guid.Empty when it does not. filterWebs opens the web from the given site and
 * web IDs. For each query it picks one of the property methods by WebPropertyName. Each property
 * method tests a single property against WebFilterValue using WebFilterOperator and returns either
 * the web's ID or Guid.Empty. filterWebs folds these per-query results together in list order
 * using each query's WebAndChecked connector. Errors inside the property methods are logged
 * through LoggingService and make that test yield Guid.Empty instead of being thrown.
 */
using System;
using System.Linq;
using Microsoft.SharePoint;
using DORNEMEX.Service.DataContext;
using Microsoft.SharePoint.Administration;

namespace DORNEMEX.Service.Metadata
{
    /// <summary>
    /// The class has no fields; every method works only on its arguments and the SharePoint objects
    /// it reads.
    /// </summary>
    public class WebFilter
    {
        /// <summary>
        /// Returns the outcome left after the last query, and Guid.Empty for an empty query list.
        /// The SPSite and SPWeb are opened outside any try block, so an invalid site or web ID
        /// throws to the caller. Both objects are disposed when the loop ends, before the Guid is
        /// returned.
        /// </summary>
        public Guid filterWebs(WebFilterQueryDetails filterQueries, Guid srcwebid, Guid srcsiteid)
        {
            // matchedwebGuid carries the combined result of the queries seen so far;
            // matchedwebGuid2 holds the current query's result and, after combining, the new
            // combined value.
            Guid matchedwebGuid = Guid.Empty, matchedwebGuid2 = Guid.Empty;

            // The two using statements have no braces, so together they scope only the foreach
            // that follows.
            using (SPSite srcsite = new SPSite(srcsiteid))
            using (SPWeb srcweb = srcsite.OpenWeb(srcwebid))

            foreach (WebFilterQuery webQuery in filterQueries.webfilterQueries)
            {
                // An exception anywhere in this step, such as calling ToLower on a null
                // WebAndChecked, is logged and skips the carry-over at the end. The accumulator
                // then keeps its previous value while matchedwebGuid2 keeps this query's raw
                // result.
                try
                {
                    // Property names are matched ignoring case. Any name not listed falls through
                    // to Guid.Empty, which counts as a failed test in the combining below.
                    if (string.Equals(webQuery.WebPropertyName, "size", StringComparison.InvariantCultureIgnoreCase))
                    {
                        matchedwebGuid2 = sizefilters(webQuery, srcweb);
                    }
                    else if (string.Equals(webQuery.WebPropertyName, "title", StringComparison.InvariantCultureIgnoreCase))
                    {
                        matchedwebGuid2 = titlefilter(webQuery, srcweb);
                    }
                    else if (string.Equals(webQuery.WebPropertyName, "url", StringComparison.InvariantCultureIgnoreCase))
                    {
                        matchedwebGuid2 = urlfilter(webQuery, srcweb);
                    }
                    else if (string.Equals(webQuery.WebPropertyName, "author", StringComparison.InvariantCultureIgnoreCase))
                    {
                        matchedwebGuid2 = authorfilters(webQuery, srcweb);
                    }
                    else if (string.Equals(webQuery.WebPropertyName, "created", StringComparison.InvariantCultureIgnoreCase))
                    {
                        // "created" tests the creation time; "itemmodified" below tests the last
                        // item change time instead.
                        matchedwebGuid2 = createdFilters(webQuery, srcweb);
                    }

                    else if (string.Equals(webQuery.WebPropertyName, "itemmodified", StringComparison.InvariantCultureIgnoreCase))
                    {
                        matchedwebGuid2 = modifiedFilters(webQuery, srcweb);
                    }


                    else
                    {
                        // This explicit reset stops an unknown property from reusing the previous
                        // query's value left in matchedwebGuid2.
                        matchedwebGuid2 = Guid.Empty;
                    }



                    // An empty connector skips combining, so this query's result simply replaces
                    // everything before it. Any value other than "and" or "or" behaves the same
                    // way.
                    if (webQuery.WebAndChecked != "")
                    {
                        // Each property method returns either this web's ID or Guid.Empty, so
                        // equality with a non-empty current result means both sides passed. On the
                        // first query the accumulator is still Guid.Empty, so "and" there always
                        // yields Guid.Empty.
                        if (webQuery.WebAndChecked.ToLower() == "and")
                        {
                            if (matchedwebGuid == matchedwebGuid2 && matchedwebGuid2 != Guid.Empty)
                            {
                                matchedwebGuid = matchedwebGuid2;
                            }
                            else
                            {
                                // A failed "and" clears the current result, and the carry-over
                                // below then clears the accumulator too.
                                matchedwebGuid2 = Guid.Empty;
                            }
                        }

                        // This uses a separate if rather than else if. The lowered connector can
                        // equal only one of the two strings, so at most one branch runs.
                        if (webQuery.WebAndChecked.ToLower() == "or")
                        {
                            // Whichever side is non-empty is copied to the other. Example:
                            // accumulator = web ID and current = Guid.Empty gives current = web
                            // ID, so an earlier pass survives a failed "or" test.
                            if (matchedwebGuid != Guid.Empty || matchedwebGuid2 != Guid.Empty)
                            {
                                if (matchedwebGuid == Guid.Empty)
                                {
                                    matchedwebGuid = matchedwebGuid2;
                                }
                                if (matchedwebGuid2 == Guid.Empty)
                                {
                                    matchedwebGuid2 = matchedwebGuid;

                                }
                            }
                            else
                            {
                                // Both sides are empty, so the "or" fails and the current result
                                // stays Guid.Empty.
                                matchedwebGuid2 = Guid.Empty;
                            }

                        }
                    }

                    // Carries the combined value into the next iteration; the two variables are
                    // equal from here until the next query is evaluated.
                    matchedwebGuid = matchedwebGuid2;
                }
                catch (Exception ex)
                {
                    // Only the message is logged, and the loop continues with the next query.
                    DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message);
                }
            }
            // Returns matchedwebGuid2, which equals the accumulator unless the last step threw
            // before the carry-over.
            return matchedwebGuid2;
        }

        /// <summary>
        /// Compares the size from SiteDetails.GetWebSize with WebFilterValue multiplied by 1024,
        /// using the operators eq, neq, gt, lt, geq and leq. Any other operator, or any failure,
        /// returns Guid.Empty.
        /// </summary>
        public Guid sizefilters(WebFilterQuery filterQuery, SPWeb srcweb)
        {
            Guid webmatchGuid = Guid.Empty;
            try
            {
                // WebFilterValue must be an integer string; a non-numeric, empty or null value
                // throws here and is caught, giving Guid.Empty. Example: "5" becomes 5 * 1024 =
                // 5120, the number compared with srcSize.
                long srcwebsizeKB=long.Parse(filterQuery.WebFilterValue) * 1024;
                  
                    SiteDetails srcsitedetails = new SiteDetails();//Fetch size of source web
                    // Parsing happens first, so a bad filter value fails before the size is read.
                    long srcSize = srcsitedetails.GetWebSize(srcweb);//Get size of web
                    
                    if (string.Equals(filterQuery.WebFilterOperator, "eq", StringComparison.InvariantCultureIgnoreCase))
                    {
                        // Object.Equals on two boxed longs compares their values, so this is plain
                        // numeric equality.
                        if (Object.Equals(srcSize, srcwebsizeKB))
                        {

                            webmatchGuid = srcweb.ID;
                        }

                    }
                    /*not equals(neq), greater than(gt),less than(lt),greater than or equals(geq),less than or equals(leq)*/
                    //if source web size is not equals to source query web size
                    else if (string.Equals(filterQuery.WebFilterOperator, "neq", StringComparison.InvariantCultureIgnoreCase))
                    {
                        if (!(Object.Equals(srcSize, srcwebsizeKB)))
                        {

                            webmatchGuid = srcweb.ID;
                        }

                    }
                    else if (string.Equals(filterQuery.WebFilterOperator, "gt", StringComparison.InvariantCultureIgnoreCase))
                    {
                        // CompareTo > 0 means srcSize is strictly larger: against a threshold of
                        // 5120, a size of 5121 passes and 5120 does not.
                        if (srcSize.CompareTo(srcwebsizeKB) > 0)
                        {

                            webmatchGuid = srcweb.ID;
                        }
                    }
                    else if (string.Equals(filterQuery.WebFilterOperator, "lt", StringComparison.InvariantCultureIgnoreCase))
                    {
                        if (srcSize.CompareTo(srcwebsizeKB) < 0)
                        {

                            webmatchGuid = srcweb.ID;
                        }
                    }
                    else if (string.Equals(filterQuery.WebFilterOperator, "geq", StringComparison.InvariantCultureIgnoreCase))
                    {
                        // Greater-or-equal is written as two CompareTo checks; a size equal to the
                        // threshold passes here but not under gt.
                        if (srcSize.CompareTo(srcwebsizeKB) > 0 || srcSize.CompareTo(srcwebsizeKB) == 0)//greater value or equal
                        {

                            webmatchGuid = srcweb.ID;
                        }
                    }
                    else if (string.Equals(filterQuery.WebFilterOperator, "leq", StringComparison.InvariantCultureIgnoreCase))
                    {
                        // This is the inclusive counterpart of lt: a size of 5120 against a
                        // threshold of 5120 passes.
                        if (srcSize.CompareTo(srcwebsizeKB) < 0 || srcSize.CompareTo(srcwebsizeKB) == 0)
                        {

                            webmatchGuid = srcweb.ID;
                        }
                    }
                }
                
            
            catch (Exception ex)
            {
                // Any exception, whether from parsing or from reading the size, lands here, and
                // the method returns Guid.Empty.
                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message);
            }
            return webmatchGuid;
        }
        /// <summary>
        /// Tests the web Title against WebFilterValue. eq, neq, BeginsWith and EndsWith ignore
        /// case, but Contains does not. IsNull and IsNotNull ignore WebFilterValue and test the
        /// title against the empty string.
        /// </summary>
        public Guid titlefilter(WebFilterQuery webQuery, SPWeb srcWeb)
        {

            Guid matchedwebGuid = Guid.Empty;
            try
            {
                string value = webQuery.WebFilterValue;

                // Operator names are matched ignoring case, so "beginswith" selects the same
                // branch as "BeginsWith".
                if (string.Equals(webQuery.WebFilterOperator, "eq", StringComparison.InvariantCultureIgnoreCase))
                {
                    if (string.Equals(srcWeb.Title,value, StringComparison.InvariantCultureIgnoreCase))
                    {
                        matchedwebGuid = srcWeb.ID;
                    }

                }
                else if (string.Equals(webQuery.WebFilterOperator, "neq", StringComparison.InvariantCultureIgnoreCase))
                {


                    if (!string.Equals(srcWeb.Title, value, StringComparison.InvariantCultureIgnoreCase))
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }
                else if (string.Equals(webQuery.WebFilterOperator, "BeginsWith", StringComparison.InvariantCultureIgnoreCase))
                {


                    // A null filter value makes StartsWith throw; the catch below turns that into
                    // Guid.Empty.
                    if (srcWeb.Title.StartsWith(value, StringComparison.InvariantCultureIgnoreCase))
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }

                else if (string.Equals(webQuery.WebFilterOperator, "EndsWith", StringComparison.InvariantCultureIgnoreCase))
                {


                    if (srcWeb.Title.EndsWith(value, StringComparison.InvariantCultureIgnoreCase))
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }
                else if (string.Equals(webQuery.WebFilterOperator, "Contains", StringComparison.InvariantCultureIgnoreCase))
                {


                    // String.Contains without a comparison argument is ordinal and case-sensitive.
                    // With the title "Sales Team", the value "team" fails here while "Team"
                    // passes.
                    if (srcWeb.Title.Contains(value))
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }
                else if (string.Equals(webQuery.WebFilterOperator, "IsNull", StringComparison.InvariantCultureIgnoreCase))
                {


                    // This compares with the empty string, not null, so a null Title fails IsNull
                    // and passes IsNotNull.
                    if (string.Equals(srcWeb.Title, ""))
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }
                else if (string.Equals(webQuery.WebFilterOperator, "IsNotNull", StringComparison.InvariantCultureIgnoreCase))
                {


                    if (!string.Equals(srcWeb.Title, ""))
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }

            }
            catch (Exception ex)
            {
                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message);
            }
            // Guid.Empty when the operator is unknown, the test fails, or anything above threw.
            return matchedwebGuid;
        }
        /// <summary>
        /// Applies the same operator set and rules as titlefilter to the web ServerRelativeUrl. An
        /// eq value matches only when written exactly as that server-relative path, apart from
        /// case.
        /// </summary>
        public Guid urlfilter(WebFilterQuery webQuery, SPWeb srcWeb)
        {

            Guid matchedwebGuid=Guid.Empty;
                try
                {
                    string value = webQuery.WebFilterValue;

                    if (string.Equals(webQuery.WebFilterOperator, "eq", StringComparison.InvariantCultureIgnoreCase))
                    {
                        // Case is ignored but the comparison is otherwise exact, so a trailing
                        // slash present on only one side makes eq fail.
                        if (string.Equals(srcWeb.ServerRelativeUrl, value, StringComparison.InvariantCultureIgnoreCase))
                        {
                            matchedwebGuid = srcWeb.ID;
                        }

                    }
                    else if (string.Equals(webQuery.WebFilterOperator, "neq", StringComparison.InvariantCultureIgnoreCase))
                    {


                        if (!string.Equals(srcWeb.ServerRelativeUrl, value, StringComparison.InvariantCultureIgnoreCase))
                        {
                            matchedwebGuid = srcWeb.ID;
                        }


                    }
                    else if (string.Equals(webQuery.WebFilterOperator, "BeginsWith", StringComparison.InvariantCultureIgnoreCase))
                    {


                        if (srcWeb.ServerRelativeUrl.StartsWith(value, StringComparison.InvariantCultureIgnoreCase))
                        {
                            matchedwebGuid = srcWeb.ID;
                        }


                    }

                    else if (string.Equals(webQuery.WebFilterOperator, "EndsWith", StringComparison.InvariantCultureIgnoreCase))
                    {


                        if (srcWeb.ServerRelativeUrl.EndsWith(value, StringComparison.InvariantCultureIgnoreCase))
                        {
                            matchedwebGuid = srcWeb.ID;
                        }


                    }
                    else if (string.Equals(webQuery.WebFilterOperator, "Contains", StringComparison.InvariantCultureIgnoreCase))
                    {


                        // Case-sensitive, unlike BeginsWith and EndsWith in this method.
                        if (srcWeb.ServerRelativeUrl.Contains(value))
                        {
                            matchedwebGuid = srcWeb.ID;
                        }


                    }
                    else if (string.Equals(webQuery.WebFilterOperator, "IsNull", StringComparison.InvariantCultureIgnoreCase))
                    {


                        if (string.Equals(srcWeb.ServerRelativeUrl, ""))
                        {
                            matchedwebGuid = srcWeb.ID;
                        }


                    }
                    else if (string.Equals(webQuery.WebFilterOperator, "IsNotNull", StringComparison.InvariantCultureIgnoreCase))
                    {


                        if (!string.Equals(srcWeb.ServerRelativeUrl, ""))
                        {
                            matchedwebGuid = srcWeb.ID;
                        }


                    }

                }
                catch (Exception ex)
                {
                     DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError",ex.Message );
                }
                return matchedwebGuid;
            

        }

        /// <summary>
        /// Applies the same operator set as titlefilter to the login name of the web's Author user.
        /// </summary>
        public Guid authorfilters(WebFilterQuery webQuery, SPWeb srcWeb)
        {
            Guid matchedwebGuid = Guid.Empty;
            try
            {
                string value = webQuery.WebFilterValue;
                if (string.Equals(webQuery.WebFilterOperator, "eq", StringComparison.InvariantCultureIgnoreCase))
                {
                    // If Author is null, reading LoginName throws for every listed operator,
                    // including neq and IsNull, and the catch returns Guid.Empty.
                    if (string.Equals(srcWeb.Author.LoginName, value, StringComparison.InvariantCultureIgnoreCase))
                    {
                        matchedwebGuid = srcWeb.ID;
                    }

                }
                else if (string.Equals(webQuery.WebFilterOperator, "neq", StringComparison.InvariantCultureIgnoreCase))
                {


                    if (!string.Equals(srcWeb.Author.LoginName, value, StringComparison.InvariantCultureIgnoreCase))
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }
                else if (string.Equals(webQuery.WebFilterOperator, "BeginsWith", StringComparison.InvariantCultureIgnoreCase))
                {


                    if (srcWeb.Author.LoginName.StartsWith(value, StringComparison.InvariantCultureIgnoreCase))
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }

                else if (string.Equals(webQuery.WebFilterOperator, "EndsWith", StringComparison.InvariantCultureIgnoreCase))
                {


                    if (srcWeb.Author.LoginName.EndsWith(value, StringComparison.InvariantCultureIgnoreCase))
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }
                else if (string.Equals(webQuery.WebFilterOperator, "Contains", StringComparison.InvariantCultureIgnoreCase))
                {


                    // Case-sensitive, so the filter value must match the login name's casing.
                    if (srcWeb.Author.LoginName.Contains(value))
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }
                else if (string.Equals(webQuery.WebFilterOperator, "IsNull", StringComparison.InvariantCultureIgnoreCase))
                {


                    if (string.Equals(srcWeb.Author.LoginName, ""))
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }
                else if (string.Equals(webQuery.WebFilterOperator, "IsNotNull", StringComparison.InvariantCultureIgnoreCase))
                {


                    if (!string.Equals(srcWeb.Author.LoginName, ""))
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }

            }
            catch (Exception ex)
            {
                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message);
            }
            return matchedwebGuid;


        }
        /// <summary>
        /// Tests the web's Created time against WebFilterValue parsed as a DateTime, using the
        /// operators eq, neq, gt, lt, geq and leq.
        /// </summary>
        public Guid createdFilters(WebFilterQuery webQuery, SPWeb srcWeb)
        {
            Guid matchedwebGuid = Guid.Empty;
            try
            {
                // DateTime.Parse uses the current thread culture, so a value with ambiguous day
                // and month order is read according to that culture. An unparsable or null value
                // throws and yields Guid.Empty.
                DateTime value = DateTime.Parse(webQuery.WebFilterValue);
                if (string.Equals(webQuery.WebFilterOperator, "eq", StringComparison.InvariantCultureIgnoreCase))
                {
                    // DateTime.Equals compares ticks, so eq matches only when the creation time
                    // equals the parsed value to the tick. A date-only value, read as midnight,
                    // matches only a web created exactly at midnight.
                    if (DateTime.Equals(srcWeb.Created, value))
                    {
                        matchedwebGuid = srcWeb.ID;
                    }

                }
                else if (string.Equals(webQuery.WebFilterOperator, "neq", StringComparison.InvariantCultureIgnoreCase))
                {


                    if (!DateTime.Equals(srcWeb.Created, value))
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }
                else if (string.Equals(webQuery.WebFilterOperator, "gt", StringComparison.InvariantCultureIgnoreCase))
                {


                    // A creation time later than the parsed value compares greater.
                    if (srcWeb.Created.CompareTo(value) > 0)
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }

                else if (string.Equals(webQuery.WebFilterOperator, "lt", StringComparison.InvariantCultureIgnoreCase))
                {


                    if (srcWeb.Created.CompareTo(value) < 0)
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }
                else if (string.Equals(webQuery.WebFilterOperator, "geq", StringComparison.InvariantCultureIgnoreCase))
                {


                    // Inclusive: a web created exactly at the parsed instant passes here but not
                    // under gt.
                    if (srcWeb.Created.CompareTo(value) > 0 || srcWeb.Created.CompareTo(value) == 0)
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }
                else if (string.Equals(webQuery.WebFilterOperator, "leq", StringComparison.InvariantCultureIgnoreCase))
                {


                    if (srcWeb.Created.CompareTo(value) < 0 || srcWeb.Created.CompareTo(value) == 0)
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }

            }
            catch (Exception ex)
            {
                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message);
            }
            return matchedwebGuid;


        }

        /// <summary>
        /// Applies the same parsing and operators as createdFilters to SPWeb.LastItemModifiedDate
        /// instead of the creation time.
        /// </summary>
        public Guid modifiedFilters(WebFilterQuery webQuery, SPWeb srcWeb)
        {
            Guid matchedwebGuid = Guid.Empty;
            try
            {
                DateTime value = DateTime.Parse(webQuery.WebFilterValue);
                if (string.Equals(webQuery.WebFilterOperator, "eq", StringComparison.InvariantCultureIgnoreCase))
                {
                    // This is tick-exact like eq in createdFilters, so it matches only when the
                    // value carries the full time.
                    if (DateTime.Equals(srcWeb.LastItemModifiedDate, value))
                    {
                        matchedwebGuid = srcWeb.ID;
                    }

                }
                else if (string.Equals(webQuery.WebFilterOperator, "neq", StringComparison.InvariantCultureIgnoreCase))
                {


                    if (!DateTime.Equals(srcWeb.LastItemModifiedDate, value))
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }
                else if (string.Equals(webQuery.WebFilterOperator, "gt", StringComparison.InvariantCultureIgnoreCase))
                {


                    if (srcWeb.LastItemModifiedDate.CompareTo(value) > 0)
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }

                else if (string.Equals(webQuery.WebFilterOperator, "lt", StringComparison.InvariantCultureIgnoreCase))
                {


                    if (srcWeb.LastItemModifiedDate.CompareTo(value) < 0)
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }
                else if (string.Equals(webQuery.WebFilterOperator, "geq", StringComparison.InvariantCultureIgnoreCase))
                {


                    // Inclusive lower bound on the last item change time.
                    if (srcWeb.LastItemModifiedDate.CompareTo(value) > 0 || srcWeb.LastItemModifiedDate.CompareTo(value) == 0)
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }
                else if (string.Equals(webQuery.WebFilterOperator, "leq", StringComparison.InvariantCultureIgnoreCase))
                {


                    if (srcWeb.LastItemModifiedDate.CompareTo(value) < 0 || srcWeb.LastItemModifiedDate.CompareTo(value) == 0)
                    {
                        matchedwebGuid = srcWeb.ID;
                    }


                }

            }
            catch (Exception ex)
            {
                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message);
            }
            // Guid.Empty for an unknown operator, a failed test, or an unparsable value.
            return matchedwebGuid;


        }




    }
}
