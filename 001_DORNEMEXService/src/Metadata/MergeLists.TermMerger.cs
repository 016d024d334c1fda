/*
 * Rewrites stored taxonomy values so they stop pointing at one SharePoint term and point at
 * another instead, then merges the first term into the second in the term store. MergeTerms
 * resolves both colon-separated paths and collects taxonomy fields through getFields and
 * GetTaxonomyStoreTermSet. It hands each field to processField when the field allows multiple
 * values, or to processField2 when it does not. Each routine makes two passes: one over the rows
 * TermSearch returns, then one over the rows SPSearch loads, writing each table back once. The
 * value rewrite runs while the source term still exists, the merge follows, and CommitAll comes
 * last; any exception is logged and rethrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SharePoint.Taxonomy;

namespace DORNEMEX.Service.Metadata
{
    /// <summary>
    /// Merges one taxonomy term into another and rewrites the stored list values that point at the
    /// merged-away term so they point at the surviving one.
    /// </summary>
    public class MergeLists
    {
        /// <summary>
        /// Both names are colon-separated paths: term set, then top-level term, then child terms,
        /// e.g. "Regions:Europe:France". A path with fewer than three parts never resolves a term,
        /// so nothing is merged.
        /// </summary>
        internal void MergeTerms(string destTermFullname, string srcTermFullname, TaxonomySession session, TermStore termStore)
        {
            try
            {
                // All six locals start empty so the final check can tell which parts of the two
                // paths resolved; the two names stay "" unless their term is found.
                TermSet sourceTermSet = null;
                TermSet targetTermSet = null;
                Term sourceBaseTerm = null;
                Term targetBaseTerm = null;
                string destTermName = "";
                string scrTermName = "";

                // RemoveEmptyEntries means "Regions::Europe" is read as "Regions:Europe", so
                // doubled separators do not add an empty level.
                var srcTuple = srcTermFullname.Split(new string[] { ":" }, StringSplitOptions.RemoveEmptyEntries);
                // A one-part path such as "Regions" leaves sourceTermSet null, so the method still
                // resolves the destination path and then skips the merge at the final check.
                if (srcTuple.Length > 1)
                {
                    sourceTermSet = termStore.TermSets[srcTuple[0]];
                }
                if (srcTuple.Length > 2)
                {
                    if (sourceTermSet != null)
                    {
                        // Index 1 is looked up in the set, and each later part through the
                        // previous term's GetTerm. So "Regions:Europe:France" reads set Regions,
                        // term Europe, then France from Europe, and the loop below runs once, with
                        // x = 2.
                        sourceBaseTerm = sourceTermSet.GetTerm(srcTuple[1]);
                    }
                    else
                        return;
                    if (sourceBaseTerm != null)
                    {
                        // Walks down the path one level at a time from index 2. If a level is
                        // missing, the walk stops with a null term and the merge is skipped
                        // further down.
                        for (int x = 2; x < srcTuple.Length; x++)
                        {


                            // Each pass replaces the current term with the one found under it, so
                            // after the loop sourceBaseTerm is the last path part, or null.
                            sourceBaseTerm = sourceBaseTerm.GetTerm(srcTuple[x]);
                            if (sourceBaseTerm == null)
                                break;


                        }
                    }
                    // The source name goes to processField2, which uses it in its plain-text
                    // replacement and in its "-label||-1" fallback.
                    if (sourceBaseTerm != null)
                        scrTermName = sourceBaseTerm.Name;
                }
                // The destination path is resolved the same way as the source path. An unknown
                // term set returns quietly without touching anything.
                var destTuple = destTermFullname.Split(new string[] { ":" }, StringSplitOptions.RemoveEmptyEntries);
                if (destTuple.Length > 1)
                {
                    targetTermSet = termStore.TermSets[destTuple[0]];
                }
                if (destTuple.Length > 2)
                {
                    if (targetTermSet != null)
                    {
                        targetBaseTerm = targetTermSet.GetTerm(destTuple[1]);
                    }
                    else
                        return;
                    if (targetBaseTerm != null)
                    {
                        for (int x = 2; x < destTuple.Length; x++)
                        {


                            targetBaseTerm = targetBaseTerm.GetTerm(destTuple[x]);
                            if (targetBaseTerm == null)
                                break;


                        }
                    }
                    // destTermName goes to processField2, where it replaces the source name in
                    // posted item values and decides which fallback is used.
                    if (targetBaseTerm != null)
                        destTermName = targetBaseTerm.Name;
                }
                // The merge only goes ahead when both term sets and both terms resolved. Otherwise
                // the method ends without change or error.
                if (sourceBaseTerm != null && targetBaseTerm != null && targetTermSet!=null && sourceTermSet!=null)
                {

                    // Records the source term's id on the target as a custom property before the
                    // source term disappears in the merge below.
                    targetBaseTerm.TermsCustomProperties.Add("RedirectTermId", sourceBaseTerm.Id.ToString());
                    // The target id is read once here and passed to every field routine; each
                    // routine writes it in place of the source id, which stays readable from
                    // sourceBaseTerm until the merge below.
                    Guid trgtermid = targetBaseTerm.Id;
                    // Fields bound to either term set can hold the source term, so the fields of
                    // both sets are rewritten. Multi-value fields and single-value fields use
                    // separate routines.
                    foreach (TaxonomyField field in getFields(termStore, sourceTermSet))
                    {
                        // processField deduplicates the ";"-separated TermSearch values after the
                        // swap, while processField2 writes those rows without that step and adds
                        // the label fallback.
                        if (field.AllowMultipleValues)
                            processField(field, trgtermid, sourceBaseTerm, destTuple, destTermName, scrTermName);
                        else
                            processField2(field, trgtermid, sourceBaseTerm, destTuple, destTermName, scrTermName);
                    }
                    // Fields are collected by term set name, so when both term sets share a name,
                    // both loops get the same fields and each field is processed twice.
                    foreach (TaxonomyField field in getFields(termStore, targetTermSet))
                    {
                        if (field.AllowMultipleValues)
                            processField(field, trgtermid, sourceBaseTerm, destTuple, destTermName, scrTermName);
                        else
                            processField2(field, trgtermid, sourceBaseTerm, destTuple, destTermName, scrTermName);
                    }

                    // The list values are rewritten before MergeTerms is called. The waits around
                    // the merge give the term store time between steps; shortening them changes
                    // that timing.
                    System.Threading.Thread.Sleep(4000);
                    // A throw in any field routine above jumps to the catch before this call, so
                    // the terms are not merged and CommitAll is not reached. Rows already handed
                    // to UpdateSommeMatchingField or UpdateResult for earlier fields are not
                    // undone by this method.
                    targetBaseTerm.MergeTerms(sourceBaseTerm, false);
                    System.Threading.Thread.Sleep(10000);
                    // ResetTrackingData and CommitAll come after the merge so that the merged
                    // state is what gets saved.
                    targetTermSet.ResetTrackingData();
                    // CommitAll saves both the merge and the RedirectTermId property added to the
                    // target above; nothing in this method commits before this point.
                    termStore.CommitAll();
                }
            }
            catch (Exception ex)
            {
                // The log entry holds only ex.Message, so the stack trace reaches callers only
                // through the rethrow.
                DORNEMEX.Service.Logging.LoggingService.LogError(DORNEMEX.Service.Logging.LoggingCategory.Content, ex.Message);
                // Logs the message and then rethrows, so callers still see the failure.
                throw;
            }
        }

        /// <summary>
        /// Rewrites one multi-value taxonomy field. First it fixes the rows returned by TermSearch,
        /// then the list items returned by SPSearch, and each set is written back once at the end.
        /// </summary>
        private static void processField(TaxonomyField field, Guid trgtermid, Term sourceBaseTerm, string[] destTuple, string destTermName, string srcTermName)
        {
            // TermSearch is built from the field and its TaxonomyGuid; this same instance later
            // receives the edited table through UpdateSommeMatchingField.
            DataContext.TermSearch search = new global::DORNEMEX.Service.DataContext.TermSearch(field, field.TaxonomyGuid, field.AllowMultipleValues);
            // Rows are requested by the source id's string form, the same text the loop below
            // searches for in each value.
            var resultTable = search.GetSourceMatchingField(sourceBaseTerm.Id.ToString());
            
            foreach (System.Data.DataRow row in resultTable.Rows)
            {
                bool changeFlag = false;
                // The cast needs column 1 to hold a string; a DBNull there throws
                // InvalidCastException, which MergeTerms logs and rethrows.
                string fieldValue = (string)row[1];

                string foundFieldValue = "";
                bool isBad = false;
                // Each stored term is the segment "Label|guid;". The loop repeats until the source
                // id is gone, replacing one segment per pass.
                while (fieldValue.Contains(sourceBaseTerm.Id.ToString()))
                {
                    int indexOfValue = fieldValue.IndexOf(sourceBaseTerm.Id.ToString());

                    // The segment starts at the last '|' before the id and ends at the next ';'.
                    // If a value has no ';' after the id, the Substring call throws.
                    int startingIndex = fieldValue.Substring(0, indexOfValue).LastIndexOf("|");
                    int endingIndex = fieldValue.Substring(indexOfValue).IndexOf(";");

                    // For "Europe|g1;France|g2;" with source g2, indexOfValue is 17, startingIndex
                    // 16 and endingIndex 2, so foundFieldValue is "|g2": it takes the pipe but not
                    // the label. If no '|' comes before the id, startingIndex is -1 and Substring
                    // throws outside any try.
                    foundFieldValue = fieldValue.Substring(startingIndex, endingIndex + indexOfValue - startingIndex);
                    // When the segment holds a single entry, the label is looked up through the
                    // field. Otherwise, or if the lookup throws, only the guid is swapped for the
                    // target id.
                    int temp = foundFieldValue.Split(new string[] { ";" }, StringSplitOptions.RemoveEmptyEntries).Length;
                    if (temp == 1)
                    {
                        try
                        {
                            // Substring(1) drops the leading pipe, so only the id text goes to
                            // GetListValues.
                            var taxValues = field.GetListValues(foundFieldValue.Substring(1));
                            if (taxValues.Count > 0)
                            {
                                string strNewValue = "";
                                foreach (Microsoft.SharePoint.Taxonomy.TaxonomyFieldValue taxObj in taxValues)
                                {
                                    // valIndex is always 1 here because foundFieldValue starts
                                    // with '|', so each pass appends "|" + target id + ";". One
                                    // value found gives "|g3;", turning "Europe|g1;France|g2;"
                                    // into "Europe|g1;France|g3;"; two values found would give
                                    // "|g3;|g3;".
                                    int valIndex = foundFieldValue.IndexOf("|") + 1;
                                    strNewValue += foundFieldValue.Substring(0, valIndex) + trgtermid.ToString() + ";";
                                }
                                // Replace changes every copy of "|g2;" in the value at once, not
                                // only the one located above.
                                fieldValue = fieldValue.Replace(foundFieldValue + ";", strNewValue);
                                changeFlag = true;
                            }
                        }
                        catch
                        {
                            // Runs whenever GetListValues throws; swapping the id inside the
                            // located segment also yields "France|g3;" for the example above.
                            fieldValue = fieldValue.Replace(foundFieldValue + ";", foundFieldValue.Replace(sourceBaseTerm.Id.ToString(), trgtermid.ToString()) + ";");
                            changeFlag = true;
                        }
                    }
                    else
                    {
                        fieldValue = fieldValue.Replace(foundFieldValue + ";", foundFieldValue.Replace(sourceBaseTerm.Id.ToString(), trgtermid.ToString()) + ";");
                        changeFlag = true;
                    }
                }
                // After replacement, drops any later entry whose "|guid" part is already present,
                // so merging into a term that is already tagged leaves one copy. For example,
                // "A|g1;B|g1" becomes "A|g1".
                if (changeFlag && !isBad)
                {
                    int i = 0;
                    string finalFieldValue = "";
                    string[] fieldValuearray = fieldValue.Split(new string[] { ";" }, StringSplitOptions.RemoveEmptyEntries);
                    foreach (string tempValue in fieldValuearray)
                    {
                        if (i == 0)
                            finalFieldValue = tempValue;
                        else
                        {
                            // An entry past the first with no '|' makes IndexOf return -1 and
                            // Substring throw. The test is a substring check on the text built so
                            // far, and the rebuilt value has no trailing ';', so "A|g1;B|g2;"
                            // becomes "A|g1;B|g2".
                            if (!finalFieldValue.Contains(tempValue.Substring(tempValue.IndexOf("|"))))
                            {
                                finalFieldValue += ";" + tempValue;
                            }
                        }
                        i++;
                    }
                    // Only changed rows are written; rows where the id never matched keep their
                    // original text.
                    row[1] = finalFieldValue;
                }
            }

            // The whole table, changed and unchanged rows alike, goes back to the same TermSearch
            // in one call after every row has been processed.
            search.UpdateSommeMatchingField(resultTable);




            // The loop below reads postTable, isPost and FinalPostTable from this instance, and
            // does so only after GetSPList has run with the field and its TaxonomyGuid.
            DataContext.SPSearch spsearch = new global::DORNEMEX.Service.DataContext.SPSearch();
            spsearch.GetSPList(field, field.TaxonomyGuid);
            System.Data.DataTable resultTable1 = spsearch.postTable;        
            // Item values here use the ";#" form "label;#id;#label;#id". Even positions hold term
            // text and odd positions hold ids.
            foreach (System.Data.DataRow row in resultTable1.Rows)
            {
                // Rows whose column 1 is DBNull are passed over and keep their value.
                if (!Equals(row[1], System.DBNull.Value))
                {
                    string tableFieldValue = (string)row[1];
                    bool changeFlag = false;                  
                    if (spsearch.isPost)
                    {
                        foreach (System.Data.DataRow srow in spsearch.FinalPostTable.Rows)
                        {
                            // For posted items, the value is taken from FinalPostTable by matching
                            // UniqueId, in place of the postTable value.
                            if ((Guid)srow["UniqueId"] == (Guid)row["UniqueId"])
                            {
                                // If several FinalPostTable rows share the UniqueId, the last
                                // match decides the value. A row with no match keeps its postTable
                                // text, changeFlag stays false and the row is not rewritten.
                                tableFieldValue = (string)srow[1];
                                                           
                                if (!Equals(tableFieldValue, System.DBNull.Value))
                                {
                                    var multiLabelTerm = new List<string>();
                                    string[] MainText = tableFieldValue.ToString().Split(new string[] { ";#" }, StringSplitOptions.RemoveEmptyEntries).ToArray();
                                    int ics = 0;
                                    int incval = 0;
                                    foreach (var tempValue in MainText)
                                    {
                                        // If GetListValues throws for a part, the catch swallows
                                        // it before changeFlag is set, so that part alone does not
                                        // mark the row for rewriting. ics is not advanced either,
                                        // so the next part is read at the same parity.
                                        try
                                        {
                                            if (ics == 0 || ics % 2 == 0)
                                            {

                                                // Only even positions are searched for the source
                                                // id; an id found only at an odd position leaves
                                                // changeFlag false and the row unwritten.
                                                if (tempValue.Contains(sourceBaseTerm.Id.ToString()))
                                                {
                                                    var taxValues = field.GetListValues(";#" + tempValue);
                                                    if (taxValues.Count > 0)
                                                        multiLabelTerm.Add(taxValues[0].Label.ToString());
                                                    changeFlag = true;

                                                }
                                                else
                                                {
                                                    multiLabelTerm.Add(tempValue);
                                                    incval += 1;
                                                }



                                            }
                                            else
                                            {
                                                if (!changeFlag)
                                                    multiLabelTerm.Add(tempValue);
                                            }
                                            ics = ics + 1;
                                        }
                                        catch {
                                        }
                                    }
                                    // Every copy of the source id in the chosen value becomes the
                                    // target id; when changeFlag is set, this string is what the
                                    // dedupe pass below turns into row[1].
                                    tableFieldValue = tableFieldValue.Replace(sourceBaseTerm.Id.ToString(), trgtermid.ToString());
                                    if (changeFlag)
                                        multiLabelTerm.Add(";#" + destTermName + ";#" + trgtermid.ToString() ); 
                                }
                            }
                        }
                    }
                    else
                    {
                        if (!Equals(tableFieldValue, System.DBNull.Value))
                        {
                            var multiLabelTerm = new List<string>();
                            string[] MainText = tableFieldValue.ToString().Split(new string[] { ";#" }, StringSplitOptions.RemoveEmptyEntries).ToArray();
                            int ics = 0;
                            int incval = 0;
                            foreach (var tempValue in MainText)
                            {
                                if (ics == 0 || ics % 2 == 0)
                                {
                                    if (tempValue.Contains(sourceBaseTerm.Id.ToString()))
                                    {
                                        // Unlike the posted branch, no try surrounds this call, so
                                        // a GetListValues failure leaves processField and reaches
                                        // the catch in MergeTerms.
                                        var taxValues = field.GetListValues(";#" + tempValue);
                                        if (taxValues.Count > 0)
                                            multiLabelTerm.Add(taxValues[0].Label.ToString());
                                        changeFlag = true;

                                    }
                                    else
                                    {
                                        multiLabelTerm.Add(tempValue);
                                        incval += 1;
                                    }
                                }
                                else
                                {
                                    if (!changeFlag)
                                        multiLabelTerm.Add(tempValue);
                                }
                                ics = ics + 1;
                            }
                           
                            
                                multiLabelTerm.Add(";#" + destTermName + ";#" + trgtermid.ToString());
                            // The same id swap as in the posted branch, applied to the postTable
                            // value itself.
                            tableFieldValue = tableFieldValue.Replace(sourceBaseTerm.Id.ToString(), trgtermid.ToString());
                        }

                    }

                    // Even parts are deduplicated by their "|guid" suffix and odd parts are always
                    // kept. The parts are split with StringSplitOptions.None so that positions
                    // stay aligned.
                    if (changeFlag)
                    {
                        int i = 0;
                        string finalFieldValue = "";
                        // For example, "A|g1;#1;#B|g1;#2" splits into "A|g1", "1", "B|g1", "2".
                        // The third part's "|g1" is already present, so that part is dropped and
                        // the result is "A|g1;#1;#2".
                        string[] fieldValuearray = tableFieldValue.Split(new string[] { ";#" }, StringSplitOptions.None);
                        foreach (string tempValue in fieldValuearray)
                        {
                            if (i == 0 || i % 2 == 0)
                            {
                                if (i == 0)
                                    finalFieldValue = tempValue;

                                else
                                {
                                    // An even part past the first with no '|' makes IndexOf return
                                    // -1 and Substring throw.
                                    if (!finalFieldValue.Contains(tempValue.Substring(tempValue.IndexOf("|"))))
                                    {
                                        finalFieldValue += ";#" + tempValue;
                                    }
                                }
                            }
                            else
                            {
                                finalFieldValue += ";#" + tempValue;
                            }
                            i++;
                        }
                        // Overwrites the postTable row, even when its text came from
                        // FinalPostTable.
                        row[1] = finalFieldValue;
                    }
                }
            }


            // Saves all rows changed through SPSearch in one call after the loop.
            spsearch.UpdateResult();
        }

        /// <summary>
        /// Single-value counterpart of processField. If the label lookup fails, it writes
        /// "-label||-1" when there is no destination name and a multi-part destination path. With a
        /// one-part path the row is marked bad and left unchanged.
        /// </summary>
        private static void processField2(TaxonomyField field, Guid trgtermid, Term sourceBaseTerm, string[] destTuple, string destTermName, string srcTermName)
        {

            // Same TermSearch setup as processField, with rows requested by the same source id
            // string.
            DataContext.TermSearch search = new DataContext.TermSearch(field, field.TaxonomyGuid, field.AllowMultipleValues);
            var resultTable = search.GetSourceMatchingField(sourceBaseTerm.Id.ToString());


            foreach (System.Data.DataRow row in resultTable.Rows)
            {
                bool changeFlag = false;
                string fieldValue = (string)row[1];
                string foundFieldValue = "";
                bool isBad = false;
                while (fieldValue.Contains(sourceBaseTerm.Id.ToString()))
                {
                    int indexOfValue = fieldValue.IndexOf(sourceBaseTerm.Id.ToString());

                    int startingIndex = fieldValue.Substring(0, indexOfValue).LastIndexOf("|");
                    int endingIndex = fieldValue.Substring(indexOfValue).IndexOf(";");

                    // Located as in processField, so foundFieldValue is "|" plus the source id; a
                    // missing '|' before the id throws before the try below.
                    foundFieldValue = fieldValue.Substring(startingIndex, endingIndex + indexOfValue - startingIndex);


                    try
                    {
                        // Unlike processField, every located segment goes through this lookup,
                        // with no check on how many entries it holds.
                        var taxValues = field.GetListValues(foundFieldValue.Substring(1));
                        if (taxValues.Count > 0)
                        {
                            string strNewValue = "";
                            foreach (Microsoft.SharePoint.Taxonomy.TaxonomyFieldValue taxObj in taxValues)
                            {
                                int valIndex = foundFieldValue.IndexOf("|") + 1;
                                strNewValue += foundFieldValue.Substring(0, valIndex) + trgtermid.ToString() + ";";
                            }
                            // As in processField, each value found yields "|" + target id + ";",
                            // and every copy of the segment is replaced.
                            fieldValue = fieldValue.Replace(foundFieldValue + ";", strNewValue);
                            changeFlag = true;
                        }
                    }
                    catch
                    {
                        // The catch picks one of three outcomes from the destination name and the
                        // destination path length.
                        if (string.IsNullOrEmpty(destTermName.Trim()))
                        {

                            if (!Equals(destTuple.Count(), 1))
                            {
                                // With srcTermName "France", "Europe|g1;France|g2;" becomes
                                // "Europe|g1;France-France||-1;", because only the "|g2;" part is
                                // replaced and the label in front stays.
                                fieldValue = fieldValue.Replace(foundFieldValue + ";", "-" + srcTermName.Trim() + "||-1;");
                                changeFlag = true;
                            }
                            else
                            {
                                isBad = true;
                            }
                        }
                        else

                        {
                            // With a destination name present, the id inside the segment is
                            // swapped for the target id, as in processField's fallback.
                            fieldValue = fieldValue.Replace(foundFieldValue + ";", foundFieldValue.Replace(sourceBaseTerm.Id.ToString(), trgtermid.ToString()) + ";");
                            changeFlag = true;

                        }
                    }
                }

                if (changeFlag && !isBad)
                {


                    // These single-value rows are written without the dedupe pass that
                    // processField uses, so each keeps whatever trailing ';' it had.
                    row[1] = fieldValue;
                }
            }

            // The edited table is handed back before the SPSearch pass starts, in the same order
            // as in processField.
            search.UpdateSommeMatchingField(resultTable);




            DataContext.SPSearch spsearch = new DataContext.SPSearch();
            spsearch.GetSPList(field, field.TaxonomyGuid);
            System.Data.DataTable resultTable1 = spsearch.postTable;

            foreach (System.Data.DataRow row in resultTable1.Rows)
            {
                if (!Equals(row[1], System.DBNull.Value))
                {
                    string tableFieldValue = (string)row[1];
                    bool changeFlag = false;
                    bool isBad = false;
                    // Only posted rows are rewritten here: when isPost is false, changeFlag stays
                    // false for every row and nothing in postTable changes.
                    if (spsearch.isPost)
                    {
                        foreach (System.Data.DataRow srow in spsearch.FinalPostTable.Rows)
                        {
                            if ((Guid)srow["UniqueId"] == (Guid)row["UniqueId"])
                            {
                                // The FinalPostTable value replaces the postTable text for this
                                // row before any edit is made.
                                tableFieldValue = (string)srow[1];
                                // The source term name is replaced as plain text first. This can
                                // also change other text in the value that happens to contain the
                                // name.
                                if (tableFieldValue.Contains(srcTermName))
                                    tableFieldValue = tableFieldValue.Replace(srcTermName, destTermName); 
                                if (!Equals(tableFieldValue, System.DBNull.Value))
                                {
                                    // Unlike the TermSearch pass there is no loop: the first
                                    // occurrence of the id is located, and Replace then changes
                                    // every copy of that "|id;" segment.
                                    if (tableFieldValue.Contains(sourceBaseTerm.Id.ToString()))
                                    {
                                        int indexOfValue = tableFieldValue.IndexOf(sourceBaseTerm.Id.ToString());

                                        int startingIndex = tableFieldValue.Substring(0, indexOfValue).LastIndexOf("|");
                                        int endingIndex = tableFieldValue.Substring(indexOfValue).IndexOf(";");

                                        string foundFieldValue = tableFieldValue.Substring(startingIndex, endingIndex + indexOfValue - startingIndex);



                                        if (field.AllowMultipleValues)
                                        {
                                            var taxValues = field.GetListValues(foundFieldValue.Substring(1));
                                            if (taxValues.Count > 0)
                                            {
                                                string strNewValue = "";
                                                foreach (Microsoft.SharePoint.Taxonomy.TaxonomyFieldValue taxObj in taxValues)
                                                {
                                                    int valIndex = foundFieldValue.IndexOf("|") + 1;
                                                    strNewValue += taxObj.Label + foundFieldValue.Substring(valIndex) + ";";
                                                }
                                                tableFieldValue = tableFieldValue.Replace(foundFieldValue + ";", strNewValue);
                                                changeFlag = true;
                                            }
                                            else
                                            {
                                                if (string.IsNullOrEmpty(destTermName.Trim()))
                                                {

                                                    if (!Equals(destTuple.Count(), 1))
                                                    {
                                                        tableFieldValue = tableFieldValue.Replace(foundFieldValue + ";", "-" + srcTermName.Trim() + "||-1;");
                                                        changeFlag = true;
                                                    }
                                                    else
                                                    {
                                                        isBad = true;
                                                    }
                                                }
                                                else
                                                {
                                                    tableFieldValue = tableFieldValue.Replace(foundFieldValue + ";", foundFieldValue.Replace(sourceBaseTerm.Id.ToString(), trgtermid.ToString()) + ";");
                                                    changeFlag = true;

                                                }
                                            }
                                            row[1] = tableFieldValue;
                                        }
                                        else
                                        {
                                            // GetFieldValue is not inside a try, so a failure here
                                            // leaves processField2 and reaches the catch in
                                            // MergeTerms.
                                            Microsoft.SharePoint.Taxonomy.TaxonomyFieldValue taxValues = field.GetFieldValue(foundFieldValue.Substring(1));
                                           
                                                // The outcome depends only on destTermName and the
                                                // destination path length, with the same three cases
                                                // as the TermSearch catch above.
                                                if (string.IsNullOrEmpty(destTermName.Trim()))
                                                {

                                                    if (!Equals(destTuple.Count(), 1))
                                                    {
                                                        tableFieldValue = tableFieldValue.Replace(foundFieldValue + ";", "-" + srcTermName.Trim() + "||-1;");
                                                        changeFlag = true;
                                                    }
                                                    else
                                                    {
                                                        isBad = true;
                                                    }
                                                }
                                                else
                                                {
                                                    tableFieldValue = tableFieldValue.Replace(foundFieldValue + ";", foundFieldValue.Replace(sourceBaseTerm.Id.ToString(), trgtermid.ToString()) + ";");
                                                    changeFlag = true;

                                                }
                                            
                                            // row[1] is set whether or not the text changed; the
                                            // dedupe pass below overwrites it again when
                                            // changeFlag is true.
                                            row[1] = tableFieldValue;
                                        }
                                    }

                                }
                            }
                        }
                    }
                    if (changeFlag && !isBad)
                    {
                        int i = 0;
                        string finalFieldValue = "";
                        // The same ";#" dedupe as in processField: odd parts are kept, and an even
                        // part is dropped when its "|guid" suffix already appears.
                        string[] fieldValuearray = tableFieldValue.Split(new string[] { ";#" }, StringSplitOptions.None);
                        foreach (string tempValue in fieldValuearray)
                        {
                            if (i == 0 || i % 2 == 0)
                            {
                                if (i == 0)
                                    finalFieldValue = tempValue;

                                else
                                {
                                    // An even part past the first with no '|' makes Substring
                                    // throw here as well.
                                    if (!finalFieldValue.Contains(tempValue.Substring(tempValue.IndexOf("|"))))
                                    {
                                        finalFieldValue += ";#" + tempValue;
                                    }
                                }
                            }
                            else
                            {
                                finalFieldValue += ";#" + tempValue;
                            }
                            i++;
                        }
                        row[1] = finalFieldValue;
                    }
                }
            }


            // Saves this field's SPSearch rows in one call; the next field starts with a new
            // TermSearch and a new SPSearch.
            spsearch.UpdateResult();
        }

        /// <summary>
        /// Collects the taxonomy fields from the root webs of each group that holds a term set with
        /// this name. A field is kept only when its Group equals the group name. The same field can
        /// be added twice if the site and site-collection root webs are the same.
        /// </summary>
        private List<TaxonomyField> getFields(TermStore termStore, TermSet TermSet)
        {
            List<TaxonomyField> listFields = new List<TaxonomyField>();
            // Only TermSet.Name is used, so every group holding a term set with that name
            // contributes fields, not just the group of the passed set.
            var targetTs = GetTaxonomyStoreTermSet(termStore, TermSet.Name); 
            foreach (var tsGroup in targetTs)
            {
                // Fields are read from two root webs per group, first through Site and then
                // through SiteCollection; a field found in both is added once for each.
                foreach (Microsoft.SharePoint.Taxonomy.TaxonomyField field in tsGroup.Site.RootWeb.Fields.OfType<Microsoft.SharePoint.Taxonomy.TaxonomyField>())
                {

                    // A field is kept when its Type is Lookup and its Group text equals the term
                    // store group's name; the cast to TaxonomyItem is used to read that name.
                    if (field is Microsoft.SharePoint.Taxonomy.TaxonomyField && (field).Type == Microsoft.SharePoint.SPFieldType.Lookup && ((Microsoft.SharePoint.Taxonomy.TaxonomyItem)tsGroup).Name == field.Group)
                    {
                        listFields.Add(field);
                    }
                }
                foreach (Microsoft.SharePoint.Taxonomy.TaxonomyField field in tsGroup.SiteCollection.RootWeb.Fields.OfType<Microsoft.SharePoint.Taxonomy.TaxonomyField>())
                {

                    if (field is Microsoft.SharePoint.Taxonomy.TaxonomyField && (field).Type == Microsoft.SharePoint.SPFieldType.Lookup && ((Microsoft.SharePoint.Taxonomy.TaxonomyItem)tsGroup).Name == field.Group)
                    {
                        listFields.Add(field);
                    }
                }

            }
            // The list can be empty, in which case MergeTerms rewrites nothing for that term set
            // and goes on to the merge.
            return listFields;
        }

        /// <summary>
        /// Returns groups, not term sets: each group outside the two skipped names that holds a
        /// term set whose name equals termSetName exactly, compared case-sensitively with ==. An
        /// empty list comes back when no group matches.
        /// </summary>
        private List<Microsoft.SharePoint.Taxonomy.Group> GetTaxonomyStoreTermSet(TermStore termStore, string termSetName)
        {
            // Term sets in the "Base Types" and "People" groups are never collected.
            List<Microsoft.SharePoint.Taxonomy.Group> tsGroup = termStore.Groups.Where(taxgrup => taxgrup.Name != "Base Types" && taxgrup.Name != "People" && taxgrup.TermSets.Any(tsgroup => tsgroup.Name == termSetName)).ToList();
            return tsGroup;
        }
    }
}
