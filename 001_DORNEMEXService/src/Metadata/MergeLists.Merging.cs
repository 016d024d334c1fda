/*
 * Copies the columns and then the items of one or more source SharePoint lists into one
 * destination list, which may sit in another web or site collection. For each source list it
 * narrows the column mapping to the entries for that list and stores the current lists, mapping
 * and filter in instance fields. It then picks a branch by list kind: document library, generic
 * list, issue list, discussion board, survey or events list. Each branch first adds missing
 * columns, rebuilding cross-web lookups by recursively merging the lookup's target list and
 * copying term sets across site collections. It then pages through the source items 1000 at a
 * time, creating or updating destination items and writing every outcome to the audit proxy and
 * the log. Recursive merges overwrite the shared fields, so restoreListFields puts them back
 * before items are copied, and listsInMerge stops a list from being merged twice.
 */
using DORNEMEX.Service.Logging;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.Taxonomy;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Security;

namespace DORNEMEX.Service.Metadata
{
    public partial class MergeLists
    {
        /// <summary>
        /// Parameters by role: srcsiteids, srcWebids, srclstNames and, when not empty, queryGen are
        /// parallel by index, one entry per source list. srcmappingColumns entries are strings of
        /// the form web URL, list title and column joined by '|', paired by position with
        /// destmappingColumn. versioningIndex 0 makes libraries and surveys recycle a match first,
        /// and 1 makes generic, issue, discussion and events lists pass a match to
        /// CurrentVersionAdder. lookupYes allows missing lookup target lists to be created, and
        /// refColumn names the key column used to find matching destination items.
        /// </summary>
        public void MergingLists(Guid siteId, List<Guid> srcsiteids, Guid destwebId, List<Guid> srcWebids,
            string currentUser, string destlstName, List<string> srclstNames, List<string> queryGen,
            bool mappingEnable, List<string> srcmappingColumns, List<string> destmappingColumn,
            int versioningIndex, bool lookupYes, string refColumn)
        {
            // Any exception not caught further in, such as a list title that does not exist or a
            // mapping entry with too few parts, lands in the catch at the very end, which only
            // writes a log line. The remaining source lists are then not merged, and the caller
            // receives no exception, so a partial merge is not reported back through the return
            // path.
            try
            {
                // The destination site is opened once for all source lists and disposed by this
                // using block when the method leaves it; each pass opens its own destination web
                // from this site object, so the site outlives every per-pass web.
                using (SPSite destsite = new SPSite(siteId))
                {
                    // fullSrcColumns keeps a reference to the caller's full mapping list;
                    // srcmappingColumns is pointed at a narrowed list further down, and
                    // fullSrcColumns is what every later pass and every recursive merge splits
                    // again.
                    List<string> fullSrcColumns = srcmappingColumns;
                    // One pass per source list. srcsiteids, srclstNames and a non-empty queryGen
                    // are read at the same index as srcWebids, so each must have at least
                    // srcWebids.Count entries. Example: with two source lists, pass 0 reads site
                    // 0, web 0, list title 0 and query 0, and pass 1 reads the second entry of
                    // each.
                    for (int srccounter = 0; srccounter <= srcWebids.Count - 1; srccounter++)
                    {
                        // The source site for this pass is opened here and, together with both
                        // webs, disposed explicitly at the end of the pass rather than by a using
                        // block.
                        SPSite srcsite = new SPSite(srcsiteids[srccounter]);
                        // A proxy is fetched at the start of each pass and stored in an instance
                        // field; every audit entry written for this source list goes through it,
                        // and a recursive merge started below assigns its own before returning.
                        proxy = DORNEMEXServiceClient.GetProxy();
                        SPWeb srcWeb = srcsite.OpenWeb(srcWebids[srccounter]);
                        SPWeb destWeb = destsite.OpenWeb(destwebId);
                        // AllowUnsafeUpdates on both webs lets the list, column, view, term and
                        // item writes below go through without a form digest check; the taxonomy
                        // branches set it again on the destination web before writing term values.
                        srcWeb.AllowUnsafeUpdates = true;
                        destWeb.AllowUnsafeUpdates = true;
                        // mergingListNames is an instance field that takes the caller's list of
                        // source titles; a recursive merge replaces it with its own one-title list
                        // and nothing restores it.
                        mergingListNames = srclstNames;
                        // Both lists are found by title through the Lists indexer, which throws
                        // when no list has that title; nothing in the pass catches that, so it
                        // ends the whole merge through the outer catch.
                        SPList srcList = srcWeb.Lists[srclstNames[srccounter]];
                        SPList destList = destWeb.Lists[destlstName];
                        // srcListId and destlistId are instance fields: recursive lookup merges
                        // overwrite them, and the item passes reopen the lists by these IDs after
                        // restoreListFields has put this pass's values back.
                        srcListId = srcList.ID;
                        // Recording the source list's ID before any column work is what lets a
                        // lookup that leads back to this list, directly or through a chain of
                        // lookups, skip the recursive merge.
                        listsInMerge.Add(srcList.ID);
                        destlistId = destList.ID;
                        // iterCount is an instance counter, so only while it is still zero, which
                        // is the first pass of the first call on this object, is destlstwebid
                        // created; it then holds just that top-level destination list's ID, and
                        // recursive calls leave it alone.
                        if (iterCount == 0)
                        {
                            destlstwebid = new List<string>();
                            destlstwebid.Add(destList.ID.ToString());
                        }
                        iterCount++;
                        // The arguments are copied into instance fields so that the branches below
                        // and restoreListFields can read them; the three mapped-name lists are
                        // rebuilt empty on every pass, so nothing from an earlier source list
                        // carries over.
                        mappingFieldEnable = mappingEnable;
                        srcMappedWebs = new List<string>();
                        srcMappedlsts = new List<string>();
                        srcmappedColumns = new List<string>();
                        lookuplistCreation = lookupYes;
                        // Three local lists: SrcweblstColumnArr takes the column part of every
                        // mapping entry, while srcWeblstArr and destWeblstArr will keep only the
                        // source and destination column names whose entry points at this source
                        // list and web.
                        List<string> SrcweblstColumnArr = new List<string>();
                        List<string> srcWeblstArr = new List<string>();
                        List<string> destWeblstArr = new List<string>();
                        // Each mapping entry is split on '|' into web URL, list title and column,
                        // filling three lists at the same position. An entry with fewer than two
                        // separators has no index 2, throws, and ends the merge through the outer
                        // catch.
                        foreach (string srcmapColumn in fullSrcColumns)
                        {
                            string[] srcweblst = srcmapColumn.Split('|');
                            srcMappedWebs.Add(srcweblst[0]);
                            srcMappedlsts.Add(srcweblst[1]);
                            SrcweblstColumnArr.Add(srcweblst[2]);
                        }
                        // Entries are kept only when both the list title and the web URL match
                        // this source list; both are plain string equality, so case and a trailing
                        // slash on the stored URL decide whether an entry counts.
                        if (srcMappedlsts.Contains(srcList.Title))
                        {
                            // index1 walks srcMappedlsts in step so the same position can be read
                            // from srcMappedWebs, SrcweblstColumnArr and destmappingColumn, which
                            // must therefore be at least as long as the mapping list. Example: if
                            // entries 0 and 2 name this list and web, srcWeblstArr becomes columns
                            // 0 and 2 and destWeblstArr destination columns 0 and 2, still paired
                            // by position.
                            int index1 = -1;
                            foreach (string srcMappedlst in srcMappedlsts)
                            {
                                index1 = index1 + 1;
                                if (srcMappedlst == srcList.Title)
                                {
                                    if (srcMappedWebs[index1] == srcList.ParentWeb.Url)
                                    {
                                        srcWeblstArr.Add(SrcweblstColumnArr[index1]);
                                        destWeblstArr.Add(destmappingColumn[index1]);
                                    }
                                }
                            }
                        }
                        // From here srcmappingColumns, srcmappedColumns and srcWeblstArr are one
                        // and the same narrowed list, so IndexOf on a source column title later
                        // gives the position of its target in destmappedColumns. The parameter is
                        // a local, so a recursive call cannot change it.
                        srcmappedColumns = srcWeblstArr;
                        srcmappingColumns = srcmappedColumns;
                        destmappedColumns = destWeblstArr;
                        // The remaining settings are stored in instance fields for this pass;
                        // recursive merges replace the per-list ones such as srcWebId and
                        // srcsiteId, while refColumn, versioningIndex and the user stay the same
                        // at every depth.
                        keyReferenceColumn = refColumn;
                        versioningOption = versioningIndex;
                        srcWebId = srcWebids[srccounter];
                        destWebId = destwebId;
                        srcsiteId = srcsiteids[srccounter];
                        currentSiteId = siteId;
                        currentWebUser = currentUser;
                        // An empty queryGen means no filter for any source list; otherwise each
                        // source list takes the CAML at its own index, and an empty string at that
                        // index also means every item is read.
                        if (queryGen.Count > 0)
                        {
                            filterQuery = queryGen[srccounter];
                        }
                        else
                        {
                            filterQuery = "";
                        }
                        // The recursive lookup merges below replace these fields, so each branch
                        // puts them back before its items are copied.
                        Action restoreListFields = () =>
                        {
                            // The lambda captures srcList, destList, the two narrowed mapping
                            // lists and srccounter, so calling it after a recursive merge writes
                            // this pass's values back. Only these seven fields are restored;
                            // proxy, mergingListNames, url and the other settings keep whatever
                            // the last recursive merge left.
                            srcListId = srcList.ID;
                            destlistId = destList.ID;
                            srcmappedColumns = srcWeblstArr;
                            destmappedColumns = destWeblstArr;
                            srcWebId = srcWebids[srccounter];
                            srcsiteId = srcsiteids[srccounter];
                            // filterQuery is rebuilt with the same rule as the first assignment,
                            // picking the query at this pass's index or the empty string when
                            // queryGen is empty.
                            filterQuery = queryGen.Count > 0 ? queryGen[srccounter] : "";
                        };

                        // Document library branch, taken only when both lists are libraries.
                        // Missing columns are created first and files and folders copied second,
                        // because the item copy only fills destination columns that already exist
                        // by title.
                        if (srcList.BaseType == SPBaseType.DocumentLibrary && destList.BaseType == SPBaseType.DocumentLibrary)
                        {
                            // Every source column is considered here, hidden and read-only ones
                            // included, and the existence test uses the display title; the other
                            // branches test by internal name and skip hidden and unique-value
                            // columns before trying.
                            foreach (SPField fld in srcList.Fields)
                            {
                                // The outer try covers what the inner one does not, such as the
                                // title lookup in the existence test; both catches write the same
                                // three audit entries and a log line, and the loop moves on to the
                                // next column.
                                try
                                {
                                    if (!destList.Fields.ContainsField(fld.Title))
                                    {
                                        try
                                        {
                                            // Definition becomes the XML of a one-row table named
                                            // MergeLists holding the source list title,
                                            // destination list title and column title. It is an
                                            // instance field, overwritten for each column and each
                                            // item, and is the text every audit action entry for
                                            // that column carries.
                                            StringWriter swriter = new StringWriter();

                                            DataTable dtMergeLists = new DataTable("MergeLists");
                                            dtMergeLists.Columns.Add("SrcList");
                                            dtMergeLists.Columns.Add("DestList");
                                            dtMergeLists.Columns.Add("fldName");

                                            DataRow drList = dtMergeLists.NewRow();
                                            drList["SrcList"] = srcList.Title;
                                            drList["DestList"] = destList.Title;
                                            drList["fldName"] = fld.Title;

                                            dtMergeLists.Rows.Add(drList);

                                            dtMergeLists.WriteXml(swriter);
                                            Definition = swriter.ToString();

                                            // checkresutlt is true when mapping is on and this
                                            // column is a mapped source column of this list. Such
                                            // columns are not created in the destination, since
                                            // their values are written into the mapped destination
                                            // column instead.
                                            bool checkresutlt = mappingEnable && srcmappingColumns.Contains(fld.Title);
                                            // Lookups are rebuilt only across webs. Inside one web
                                            // the target list is shared, so a lookup column falls
                                            // through to the plain schema copy at the end of this
                                            // chain.
                                            if (fld.Type == SPFieldType.Lookup && srcWeb.ID != destWeb.ID)
                                            {
                                                SPFieldLookup spFieldLkp = fld as SPFieldLookup;
                                                // LookupList holds the target list's ID as a string,
                                                // and the target is read from the source web by that
                                                // ID.
                                                SPList targetList = srcWeb.Lists[new Guid(spFieldLkp.LookupList)];
                                                // This tests whether a destination list shares the
                                                // target's base type and title.
                                                var existLukList = from lukupList in destWeb.Lists.Cast<SPList>().Where(list => list.BaseType == targetList.BaseType && list.Title == targetList.Title)
                                                                   select new { lookuptitle = lukupList.Title };
                                                // If the destination web has no list with the
                                                // target's title and base type and lookupYes was not
                                                // set, the column is skipped without any audit
                                                // entry. Otherwise a missing target is created empty
                                                // with the source title, description and template,
                                                // and the recursion fills it.
                                                if (existLukList.ToList().Count != 0 || lookuplistCreation)
                                                {
                                                    if (existLukList.ToList().Count == 0)
                                                    {
                                                        destWeb.Lists.Add(targetList.Title, targetList.Description, targetList.BaseTemplate);
                                                        destWeb.Update();
                                                    }
                                                    // keyField is the target column the source lookup
                                                    // shows; LookupField names it, and its title is used
                                                    // later to find the matching column in the
                                                    // destination copy of the target list.
                                                    SPList srcLookupList = srcWeb.Lists[targetList.Title];
                                                    SPField keyField = srcLookupList.Fields.GetField(spFieldLkp.LookupField);
                                                    List<string> srclistnames = new List<string>();
                                                    srclistnames.Add(targetList.Title);
                                                    // The recursion merges the lookup target list into
                                                    // the destination list of the same title before the
                                                    // lookup column is added. That way the new column
                                                    // has rows to point at. The call overwrites the
                                                    // instance fields set above, such as srcListId,
                                                    // filterQuery and the mapping lists.
                                                    // A lookup that points at its own list, or at a list whose
                                                    // merge is running or done, is not merged again.
                                                    if (!listsInMerge.Contains(targetList.ID))
                                                    {
                                                        MergingLists(siteId, srcsiteids, destwebId, srcWebids, currentUser, targetList.Title, srclistnames, queryGen,
                                                            mappingEnable, fullSrcColumns, destmappingColumn, versioningIndex, lookuplistCreation, refColumn);
                                                    }
                                                    // From here srcLookupList refers to the destination
                                                    // list carrying the target's title, not the source
                                                    // list. TryGetList returns null when no such list
                                                    // exists, which makes the next lines throw into the
                                                    // inner catch for this column.
                                                    srcLookupList = destWeb.Lists.TryGetList(targetList.Title);
                                                    // fldLook is the source lookup read again by title;
                                                    // its multi-value setting and dependent columns are
                                                    // what get copied onto the new column.
                                                    SPFieldLookup fldLook = (SPFieldLookup)srcList.Fields[fld.Title];
                                                    // AddLookup returns the internal name it chose,
                                                    // which can differ from the display title, so the
                                                    // new column is read back by that returned name.
                                                    string fldnewname = destList.Fields.AddLookup(fld.Title, srcLookupList.ID, fld.Required);
                                                    SPFieldLookup fldNewLookup = (SPFieldLookup)destList.Fields.GetFieldByInternalName(fldnewname);
                                                    // Title, multi-value setting and static name are
                                                    // taken from the source lookup so the new column
                                                    // looks like the old one, and Update saves them
                                                    // together.
                                                    fldNewLookup.Title = fld.Title;
                                                    fldNewLookup.AllowMultipleValues = fldLook.AllowMultipleValues;
                                                    // LookupWebId and LookupField point the new column
                                                    // at the destination web and at the destination
                                                    // column whose title matches the source key column;
                                                    // that column must exist, which the recursive merge
                                                    // above brings about.
                                                    fldNewLookup.LookupWebId = destWeb.ID;
                                                    fldNewLookup.LookupField = srcLookupList.Fields[keyField.Title].InternalName;
                                                    fldNewLookup.StaticName = fld.StaticName;
                                                    fldNewLookup.Update();
                                                    // The new column is added to the destination default
                                                    // view; the view is saved once, after the dependent
                                                    // columns are added as well.
                                                    SPView view = destList.DefaultView;
                                                    view.ViewFields.Add(destList.Fields.GetField(fldnewname));
                                                    destWeb.Update();
                                                    // Dependent lookups are the extra columns a lookup
                                                    // brings in from its target. Each is recreated on
                                                    // the new primary lookup and pointed at the
                                                    // destination target's column found by the source
                                                    // dependent column's LookupField name.
                                                    List<string> dependLkpList = fldLook.GetDependentLookupInternalNames();
                                                    foreach (string dependfldnames in dependLkpList)
                                                    {
                                                        SPField depfld = srcList.Fields.GetFieldByInternalName(dependfldnames);
                                                        SPFieldLookup deplkpfld = (SPFieldLookup)depfld;
                                                        string depstr = destList.Fields.AddDependentLookup(deplkpfld.Title, fldNewLookup.Id);
                                                        SPFieldLookup deplkpnewfld = destList.Fields.GetFieldByInternalName(depstr) as SPFieldLookup;
                                                        deplkpnewfld.LookupWebId = destWeb.ID;
                                                        deplkpnewfld.LookupField = srcLookupList.Fields.GetField(deplkpfld.LookupField).InternalName;
                                                        deplkpnewfld.Update();
                                                        view.ViewFields.Add(destList.Fields.GetField(depstr));
                                                        destWeb.Update();
                                                    }
                                                    // One view Update saves every column added to the
                                                    // default view for this lookup, the primary one and
                                                    // each dependent one.
                                                    view.Update();
                                                }
                                            }
                                            else if (fld.TypeAsString == "TaxonomyFieldType" || fld.TypeAsString == "TaxonomyFieldTypeMulti")
                                            {
                                                // Only this library branch runs the taxonomy work
                                                // inside RunWithElevatedPrivileges; the matching
                                                // code in the other branches runs without it.
                                                SPSecurity.RunWithElevatedPrivileges(delegate()
                                                {
                                                    // Across site collections the term set is copied
                                                    // into the destination's store and a new column is
                                                    // bound to it. Within the same site collection the
                                                    // source schema, with its existing store binding, is
                                                    // copied as it is.
                                                    if (srcsite.ID != destsite.ID)
                                                    {
                                                        TaxonomyField taxfield = (TaxonomyField)fld;
                                                        TaxonomySession srcSession = new TaxonomySession(srcsite);
                                                        TaxonomySession destSession = new TaxonomySession(destsite);
                                                        // Each side uses the first term store of its own
                                                        // session; the source term set is looked up in the
                                                        // source store and everything new is created in the
                                                        // destination store.
                                                        TermStore termStoreSrc = srcSession.TermStores[0];
                                                        TermStore termStoreDest = destSession.TermStores[0];
                                                        try
                                                        {
                                                            // Making the destination web's current user a term
                                                            // store administrator is tried before any group or
                                                            // term set is created; if it fails, only a log line
                                                            // is written and the copy carries on.
                                                            termStoreDest.AddTermStoreAdministrator(destWeb.CurrentUser.LoginName);
                                                        }
                                                        catch (Exception ex)
                                                        {
                                                            LoggingService.LogError("SPIOServiceError", "Cannot add permissions for the user " + destWeb.CurrentUser.LoginName + " due to " + ex.Message);
                                                        }
                                                        // Groups are matched by the exact group name stored
                                                        // on the source column.
                                                        var lstGroups = from taxgrup in termStoreDest.Groups.Cast<Group>().Where(grp => grp.Name == taxfield.Group)
                                                                        select taxgrup.Name;
                                                        // The new term set gets a fresh ID rather than the
                                                        // source set's ID, so the destination column has to
                                                        // be bound to it explicitly.
                                                        Guid newGuid = Guid.NewGuid();
                                                        // No group of that name: the group, a term set with
                                                        // the source set's name and all its terms are
                                                        // created, even when the column is mapped and will
                                                        // not itself be created.
                                                        if (lstGroups.ToList().Count == 0)
                                                        {
                                                            Group newGroup = termStoreDest.CreateGroup(taxfield.Group);
                                                            TermSet termSet = termStoreSrc.GetTermSet(taxfield.TermSetId);
                                                            newGroup.CreateTermSet(termSet.Name, newGuid);
                                                            TermSet termSetDest = termStoreDest.GetTermSet(newGuid);
                                                            int termLangaugeId = termStoreDest.DefaultLanguage;
                                                            // GetAllTerms yields every term of the source set at
                                                            // every level; each is created directly under the
                                                            // new set by name only, in the destination store's
                                                            // default language.
                                                            foreach (Term term in termSet.GetAllTerms())
                                                            {
                                                                termSetDest.CreateTerm(term.Name, termLangaugeId);
                                                            }
                                                            // CommitAll saves the new group, set and terms
                                                            // before a column refers to them.
                                                            termStoreDest.CommitAll();
                                                            if (!checkresutlt)
                                                            {
                                                                // CreateNewField builds a column of the same
                                                                // taxonomy type, which is then bound to the
                                                                // destination store, the new group and the new term
                                                                // set, given the source title and multi-value
                                                                // setting, and added to the list.
                                                                TaxonomyField taxonomyField = (TaxonomyField)destList.Fields.CreateNewField(fld.TypeAsString, fld.Title);
                                                                taxonomyField.SspId = termStoreDest.Id;
                                                                taxonomyField.Group = newGroup.Name;
                                                                taxonomyField.TermSetId = termSetDest.Id;
                                                                taxonomyField.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                                taxonomyField.Title = fld.Title;
                                                                destList.Fields.Add(taxonomyField);
                                                                destList.Update();
                                                            }
                                                        }
                                                        else
                                                        {
                                                            // The group already exists: nothing is done for a
                                                            // mapped column. Otherwise a set with the source
                                                            // set's name is reused from the group, or created
                                                            // and filled the same way as above.
                                                            if (!checkresutlt)
                                                            {
                                                                TermSet termSet = termStoreSrc.GetTermSet(taxfield.TermSetId);
                                                                TermSet termSetDest = null;
                                                                // The first group with the source column's group
                                                                // name is taken; the empty test just above
                                                                // guarantees there is at least one.
                                                                Group group = termStoreDest.Groups.Cast<Group>().Where(grp => grp.Name == taxfield.Group).ToList()[0];
                                                                var lstTermsets = group.TermSets.Cast<TermSet>().Where(existingSet => existingSet.Name == termSet.Name);
                                                                if (lstTermsets.ToList().Count == 0)
                                                                {
                                                                    newGuid = Guid.NewGuid();
                                                                    group.CreateTermSet(termSet.Name, newGuid);
                                                                    termSetDest = termStoreDest.GetTermSet(newGuid);
                                                                    int termLangaugeId = termStoreDest.DefaultLanguage;
                                                                    foreach (Term term in termSet.GetAllTerms())
                                                                    {
                                                                        termSetDest.CreateTerm(term.Name, termLangaugeId);
                                                                    }
                                                                    termStoreDest.CommitAll();
                                                                }
                                                                else
                                                                {
                                                                    // An existing set with that name is reused as it is;
                                                                    // its terms are not compared with the source set or
                                                                    // topped up.
                                                                    termSetDest = lstTermsets.ToList()[0];
                                                                }
                                                                TaxonomyField taxonomyField = (TaxonomyField)destList.Fields.CreateNewField(fld.TypeAsString, fld.Title);
                                                                taxonomyField.SspId = termStoreDest.Id;
                                                                taxonomyField.Group = taxfield.Group;
                                                                taxonomyField.TermSetId = termSetDest.Id;
                                                                taxonomyField.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                                taxonomyField.Title = fld.Title;
                                                                destList.Fields.Add(taxonomyField);
                                                                destList.Update();
                                                            }
                                                        }
                                                        // Cross-site taxonomy columns are added to the
                                                        // default view by title here, while the schema
                                                        // copies below add to it through AddFieldAsXml's
                                                        // second argument.
                                                        SPView view = destList.DefaultView;
                                                        view.ViewFields.Add(fld.Title);
                                                        view.Update();
                                                        destList.Update();
                                                    }
                                                    else
                                                    {
                                                        // Same site collection: the source schema is added
                                                        // unchanged unless the column is mapped, so the
                                                        // column keeps pointing at the shared term store.
                                                        if (!checkresutlt)
                                                        {
                                                            destList.Fields.AddFieldAsXml(fld.SchemaXml, true, SPAddFieldOptions.Default);
                                                        }
                                                    }
                                                });
                                            }
                                            else
                                            {
                                                // Every other column type is copied from its schema
                                                // XML and added to the default view; mapped source
                                                // columns are again left out.
                                                if (!checkresutlt)
                                                {
                                                    destList.Fields.AddFieldAsXml(fld.SchemaXml, true, SPAddFieldOptions.Default);
                                                }
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // A failure on one column is logged and audited with
                                            // the column and destination list, and the loop goes
                                            // on with the next column.
                                            proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                            proxy.AddAuditObjectEntry(fld.Title, destList.Title, "Field", destList.DefaultViewUrl);
                                            proxy.AddAuditDetailsEntry(fld.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                            LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++1");
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                    proxy.AddAuditObjectEntry(fld.Title, destList.Title, "Field", destList.DefaultViewUrl);
                                    proxy.AddAuditDetailsEntry(fld.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                    LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++2");
                                }
                            }
                            // Column changes are saved before items are read, and url, an instance
                            // field, is set to the destination list's title.
                            destList.Update();
                            url = destList.Title;
                            // The fields are put back before the item pass because it reads
                            // srcListId, destlistId, the mapping lists and filterQuery.
                            restoreListFields();
                            // RecursiveAll returns files and folders from every subfolder;
                            // RowLimit 1000 splits them into pages read one at a time.
                            SPQuery query = new SPQuery();
                            query.ViewAttributes = "Scope=\"RecursiveAll\"";
                            query.RowLimit = 1000;
                            // The optional CAML filter for this source list becomes the query
                            // body; without it every item in the library is read.
                            if (filterQuery != "")
                            {
                                query.Query = filterQuery;
                            }
                            // Paging: each page's ListItemCollectionPosition is copied into the
                            // query, and the loop stops when the last page leaves it null. An
                            // empty page leaves it as it was, which on the first page is null.
                            do
                            {
                                SPListItemCollection items = srcList.GetItems(query);
                                if (items.Count != 0)
                                {
                                    foreach (SPListItem item in items)
                                    {
                                        try
                                        {
                                            // Definition now describes the item rather than a
                                            // column, so audit entries written while its columns
                                            // are copied name this item.
                                            StringWriter swriter = new StringWriter();

                                            DataTable dtMergeLists = new DataTable("MergeLists");
                                            dtMergeLists.Columns.Add("SrcList");
                                            dtMergeLists.Columns.Add("DestList");
                                            dtMergeLists.Columns.Add("ItemName");

                                            DataRow drList = dtMergeLists.NewRow();
                                            drList["SrcList"] = srcList.Title;
                                            drList["DestList"] = destList.Title;
                                            drList["ItemName"] = item.DisplayName;

                                            dtMergeLists.Rows.Add(drList);

                                            dtMergeLists.WriteXml(swriter);
                                            Definition = swriter.ToString();
                                            // An item with a file is a document; one without is a
                                            // folder, which is copied in the else branch.
                                            if (item.File != null)
                                            {
                                                Stream stream = item.File.OpenBinaryStream();
                                                // The library root plus '/' is cut from the item URL
                                                // to get the path inside the library, which is put
                                                // under the destination root. Example: item
                                                // 'Docs/Plans/a.txt' with root 'Docs' gives
                                                // 'Plans/a.txt'; with destination root 'Archive',
                                                // destStrpath is 'Archive/Plans/a.txt' and destUrl
                                                // is the destination web URL plus
                                                // '/Archive/Plans/a.txt'.
                                                string[] rootPath = { srcList.RootFolder.Url + "/" };
                                                string[] idealPath = item.Url.Split(rootPath, StringSplitOptions.RemoveEmptyEntries);
                                                string destStrpath = destList.RootFolder.Url + "/" + idealPath[0];
                                                string destUrl = destWeb.Url + "/" + destStrpath;
                                                try
                                                {
                                                    // At most 100 destination items are read for this
                                                    // path; any result means a file already sits at the
                                                    // target location.
                                                    SPQuery kQuery = new SPQuery();
                                                    kQuery.ViewAttributes = "Scope=\"RecursiveAll\"";
                                                    kQuery.RowLimit = 100;
                                                    // The match is on FileRef, the server-relative path,
                                                    // so the web's server-relative URL is put in front.
                                                    // SecurityElement.Escape keeps characters such as &
                                                    // valid inside the CAML.
                                                    string kQuer = string.Format("<Where><Eq><FieldRef Name='{0}'/><Value Type='Lookup'>{1}</Value></Eq></Where>", "FileRef", SecurityElement.Escape(destWeb.ServerRelativeUrl.TrimEnd('/') + "/" + destStrpath));
                                                    kQuery.Query = kQuer;
                                                    SPListItemCollection kListItemCollection = destList.GetItems(kQuery);
                                                    // A matching file is recycled only when
                                                    // versioningIndex is 0. With another value it stays,
                                                    // and the non-versioned Files.Add below, which does
                                                    // not overwrite, then throws into the item's catch.
                                                    if (kListItemCollection.Count > 0)
                                                    {
                                                        SPListItem moveListItem = destWeb.GetListItem(destUrl);
                                                        if (versioningIndex == 0)
                                                            moveListItem.Recycle();
                                                    }
                                                }
                                                catch (Exception ex)
                                                {
                                                    // A failure while checking or recycling is audited
                                                    // against the item, but the copy below still runs.
                                                    LoggingService.LogError("SPIOService", ex.Message);
                                                    proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                                    proxy.AddAuditObjectEntry(item.Title, destList.Title, "Item", destList.DefaultViewUrl);
                                                    proxy.AddAuditDetailsEntry(item.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                                }

                                                // With a filter, the query may return a file without
                                                // the folders above it, so EnsureParentFolder is
                                                // asked to make the folder path of destUrl exist
                                                // first.
                                                if (filterQuery != "")
                                                {
                                                    this.EnsureParentFolder(destWeb, destUrl);
                                                }
                                                // When both lists keep versions, MovingWithVersions
                                                // copies the file to destUrl and the column copy
                                                // below is skipped for this file.
                                                if (srcList.EnableVersioning && destList.EnableVersioning)
                                                {
                                                    this.MovingWithVersions(item, destUrl);
                                                }
                                                else
                                                {
                                                    // The file content is added at the in-library path;
                                                    // the third argument false means an existing file at
                                                    // that path is not replaced.
                                                    destList.RootFolder.Files.Add(destStrpath, stream, false);
                                                    // The new file's list item is read back by its full
                                                    // URL so the column values can be written onto it.
                                                    SPListItem currentitem = destWeb.GetListItem(destWeb.Url + "/" + destStrpath);
                                                    // A new item that comes out Approved on a moderated
                                                    // list is set back to Pending and saved over the
                                                    // current version without adding one.
                                                    SPModerationInformation moderationInformation = currentitem.ModerationInformation;
                                                    if (moderationInformation != null)
                                                    {
                                                        SPModerationStatusType status = moderationInformation.Status;
                                                        if (status == SPModerationStatusType.Approved)
                                                        {
                                                            moderationInformation.Status = SPModerationStatusType.Pending;
                                                            currentitem.UpdateOverwriteVersion();
                                                        }
                                                    }
                                                    // Each source column is looked at twice: first as a
                                                    // mapped column sent to its mapped target, then as
                                                    // an ordinary column copied to the destination
                                                    // column with the same title.
                                                    foreach (SPField field1 in srcList.Fields)
                                                    {
                                                        try
                                                        {
                                                            // FieldDisplayName, FieldValue and MappingValue are
                                                            // instance fields holding the column and value
                                                            // currently being copied.
                                                            this.FieldDisplayName = field1.Title;
                                                            // Values travel as text from GetFieldValueAsText and
                                                            // are turned back into the destination's type by
                                                            // ConvertValueToFieldType.
                                                            string fieldCol = field1.GetFieldValueAsText(item[field1.InternalName]);
                                                            // Mapped path: srcmappingColumns is the narrowed
                                                            // list for this source list, so only the mapped
                                                            // columns of this list qualify.
                                                            if (mappingEnable && srcmappingColumns.Contains(field1.Title))
                                                            {
                                                                SPList srcSPlist = srcWeb.Lists[srcListId];
                                                                SPList destSPlist = destWeb.Lists[destlistId];
                                                                // num is the column's position in the narrowed list,
                                                                // which is the position of its target in
                                                                // destmappedColumns. Example: narrowed source
                                                                // columns Owner and Due with targets Manager and
                                                                // Deadline; for Due, num is 1 and the value goes to
                                                                // Deadline.
                                                                int num = srcmappingColumns.IndexOf(field1.Title);
                                                                SPField srcField = srcSPlist.Fields[srcmappingColumns[num]];
                                                                SPField destField = destList.Fields[destmappedColumns[num]];
                                                                // The value is read again through srcField, which
                                                                // resolves to the same source column by its title.
                                                                fieldCol = srcField.GetFieldValueAsText(item[srcField.InternalName]);
                                                                this.FieldValue = fieldCol;
                                                                this.MappingValue = this.FieldValue;
                                                                // Empty values are not written, so the destination
                                                                // keeps whatever it already holds.
                                                                if (fieldCol != "")
                                                                {
                                                                    try
                                                                    {
                                                                        // Ordinary columns are converted and set directly.
                                                                        // Custom types such as taxonomy and business data
                                                                        // report Type as Invalid, ContentType is Computed
                                                                        // and person columns need the source item, so those
                                                                        // go to the else branch, which dispatches on
                                                                        // TypeAsString or the internal name.
                                                                        if (destField.Type != SPFieldType.Invalid && destField.Type != SPFieldType.Computed && srcField.Type != SPFieldType.User && destField.Type != SPFieldType.User)
                                                                        {
                                                                            currentitem[destField.InternalName] = ConvertValueToFieldType(destField, fieldCol, currentitem);
                                                                        }
                                                                        else
                                                                        {
                                                                            // Business data columns write the related field, the
                                                                            // main field and each secondary field. Secondary
                                                                            // values are addressed as the source column title, a
                                                                            // colon and a space, and the secondary name; for a
                                                                            // column Customer with secondary Region the key is
                                                                            // 'Customer: Region'.
                                                                            if (destField.TypeAsString == "BusinessData")
                                                                            {
                                                                                SPBusinessDataField businessDataField = (SPBusinessDataField)destField;
                                                                                currentitem[businessDataField.RelatedField] = ConvertValueToFieldType(destField, fieldCol, currentitem);
                                                                                currentitem[destField.InternalName] = ConvertValueToFieldType(destField, fieldCol, currentitem);
                                                                                string[] secondaryFields = businessDataField.GetSecondaryFieldsNames();
                                                                                if (secondaryFields.Length != 0)
                                                                                {
                                                                                    foreach (string fieldName1 in secondaryFields)
                                                                                    {
                                                                                        fieldCol = field1.GetFieldValueAsText(item[field1.Title + ": " + fieldName1]);
                                                                                        currentitem[field1.Title + ": " + fieldName1] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                                    }
                                                                                }
                                                                            }
                                                                            // Related items values are copied only when the
                                                                            // source site is the destination site, via the
                                                                            // field's own GetFieldValue on the source text.
                                                                            if (destField.TypeAsString == "RelatedItems" && srcsiteId == destsite.ID)
                                                                            {
                                                                                RelatedItemsField rf = (RelatedItemsField)destField;
                                                                                currentitem[destField.InternalName] = rf.GetFieldValue(item[rf.Title].ToString());
                                                                            }
                                                                            // Person values are converted with srcField and the
                                                                            // source item rather than the destination item.
                                                                            if (destField.Type == SPFieldType.User || srcField.Type == SPFieldType.User)
                                                                            {
                                                                                currentitem[destField.InternalName] = ConvertValueToFieldType(srcField, fieldCol, item);
                                                                            }
                                                                            // A value for the ContentType column is written into
                                                                            // ContentTypeId instead of the column itself.
                                                                            if (destField.InternalName == "ContentType")
                                                                            {
                                                                                currentitem["ContentTypeId"] = ConvertValueToFieldType(destField, fieldCol, currentitem);
                                                                            }
                                                                            // Single managed metadata: the text value is looked
                                                                            // up as a label in the term set bound to the
                                                                            // destination column and the first match is set.
                                                                            // With no match, reading the first entry of the
                                                                            // empty result throws and the catch below audits it.
                                                                            if (destField.TypeAsString == "TaxonomyFieldType")
                                                                            {
                                                                                destWeb.AllowUnsafeUpdates = true;
                                                                                TaxonomyField taxField = (TaxonomyField)destField;
                                                                                TaxonomySession session = new TaxonomySession(destsite);
                                                                                TermStore termStore = session.TermStores[taxField.SspId];
                                                                                TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                                TermCollection termValues = termSet.GetTerms(fieldCol, true);
                                                                                taxField.SetFieldValue(currentitem, termValues[0]);
                                                                            }
                                                                            // Multi-value managed metadata: FieldValue is split
                                                                            // on ';' and each part is looked up the same way.
                                                                            // Example: 'Red;Blue' gives two label lookups and a
                                                                            // value holding two terms.
                                                                            if (destField.TypeAsString == "TaxonomyFieldTypeMulti")
                                                                            {
                                                                                destWeb.AllowUnsafeUpdates = true;
                                                                                TaxonomyField taxField = (TaxonomyField)destField;
                                                                                TaxonomySession session = new TaxonomySession(destsite);
                                                                                TermStore termStore = session.TermStores[taxField.SspId];
                                                                                TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                                List<Term> terms = new List<Term>();
                                                                                string[] _fieldValues = FieldValue.Split(';');
                                                                                foreach (string termValue in _fieldValues)
                                                                                {
                                                                                    TermCollection termValues = termSet.GetTerms(termValue, true);
                                                                                    terms.Add(termValues[0]);
                                                                                }
                                                                                taxField.SetFieldValue(currentitem, terms);
                                                                            }
                                                                        }
                                                                    }
                                                                    catch (Exception exception1)
                                                                    {
                                                                        // A conversion failure on a mapped column is logged
                                                                        // and audited with the column title, and the next
                                                                        // column is tried.
                                                                        LoggingService.LogError("SPIOServiceError", exception1.Message + "+++++++3");

                                                                        proxy.AddActionEntry("MergeLists", Definition, currentUser,
                                                                            DateTime.UtcNow, exception1.Message, "Error");
                                                                        proxy.AddAuditObjectEntry(field1.Title, destList.Title,
                                                                            "Field", destList.DefaultViewUrl);
                                                                        proxy.AddAuditDetailsEntry(field1.Title, "", "",
                                                                            DateTime.UtcNow, exception1.Message, "Error");
                                                                    }
                                                                }
                                                            }
                                                            // Ordinary path: visible, non-unique, writable
                                                            // columns other than ID and Attachments that exist
                                                            // in the destination by title and are not themselves
                                                            // a mapping target.
                                                            if (!field1.Hidden && !field1.EnforceUniqueValues && field1.InternalName != "ID" &&
                                                                field1.InternalName.ToLower() != "attachments" && !field1.ReadOnlyField &&
                                                                destList.Fields.ContainsField(field1.Title) && !destmappedColumns.Contains(field1.Title))
                                                            {
                                                                this.FieldValue = fieldCol;
                                                                if (fieldCol != "")
                                                                {
                                                                    try
                                                                    {
                                                                        // The same type split as in the mapped path, but the
                                                                        // source column itself decides the conversion and
                                                                        // the destination column of the same internal name
                                                                        // is written.
                                                                        if (field1.Type != SPFieldType.Invalid && field1.Type != SPFieldType.Computed && !destmappedColumns.Contains(field1.Title) && field1.Type != SPFieldType.User)
                                                                        {
                                                                            currentitem[field1.InternalName] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                        }
                                                                        else
                                                                        {
                                                                            if (field1.TypeAsString == "BusinessData")
                                                                            {
                                                                                SPBusinessDataField businessDataField = (SPBusinessDataField)field1;
                                                                                currentitem[businessDataField.RelatedField] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                                currentitem[field1.InternalName] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                                string[] secondaryFields = businessDataField.GetSecondaryFieldsNames();
                                                                                if (secondaryFields.Length != 0)
                                                                                {
                                                                                    foreach (string fieldName1 in secondaryFields)
                                                                                    {
                                                                                        fieldCol = field1.GetFieldValueAsText(item[field1.Title + ": " + fieldName1]);
                                                                                        currentitem[field1.Title + ": " + fieldName1] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                                    }
                                                                                }
                                                                            }
                                                                            if (field1.TypeAsString == "RelatedItems" && srcsiteId == destsite.ID)
                                                                            {
                                                                                RelatedItemsField rf = (RelatedItemsField)field1;
                                                                                currentitem[field1.InternalName] = rf.GetFieldValue(item[rf.Title].ToString());
                                                                            }
                                                                            if (field1.Type == SPFieldType.User)
                                                                            {
                                                                                currentitem[field1.InternalName] = ConvertValueToFieldType(field1, fieldCol, item);
                                                                            }
                                                                            if (field1.InternalName == "ContentType")
                                                                            {
                                                                                currentitem["ContentTypeId"] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                            }
                                                                            if (field1.TypeAsString == "TaxonomyFieldType")
                                                                            {
                                                                                destWeb.AllowUnsafeUpdates = true;
                                                                                // The destination column is read by title because
                                                                                // after a cross-site copy it is bound to the
                                                                                // destination store's term set, not to the source
                                                                                // one.
                                                                                TaxonomyField taxField = (TaxonomyField)destList.Fields[field1.Title];
                                                                                TaxonomySession session = new TaxonomySession(destsite);
                                                                                TermStore termStore = session.TermStores[taxField.SspId];
                                                                                TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                                TermCollection termValues = termSet.GetTerms(fieldCol, true);
                                                                                taxField.SetFieldValue(currentitem, termValues[0]);
                                                                            }
                                                                            if (field1.TypeAsString == "TaxonomyFieldTypeMulti")
                                                                            {
                                                                                destWeb.AllowUnsafeUpdates = true;
                                                                                TaxonomyField taxField = (TaxonomyField)destList.Fields[field1.Title];
                                                                                TaxonomySession session = new TaxonomySession(destsite);
                                                                                TermStore termStore = session.TermStores[taxField.SspId];
                                                                                TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                                List<Term> terms = new List<Term>();
                                                                                string[] _fieldValues = FieldValue.Split(';');
                                                                                foreach (string termValue in _fieldValues)
                                                                                {
                                                                                    TermCollection termValues = termSet.GetTerms(termValue, true);
                                                                                    terms.Add(termValues[0]);
                                                                                }
                                                                                taxField.SetFieldValue(currentitem, terms);
                                                                            }
                                                                        }
                                                                    }
                                                                    catch (Exception exception2)
                                                                    {
                                                                        // A failure on one ordinary column is audited and
                                                                        // the remaining columns of the item are still
                                                                        // copied.
                                                                        LoggingService.LogError("SPIOServiceError", exception2.Message + "+++++++4");

                                                                        proxy.AddActionEntry("MergeLists", Definition, currentUser,
                                                                            DateTime.UtcNow, exception2.Message, "Error");
                                                                        proxy.AddAuditObjectEntry(field1.Title, destList.Title,
                                                                            "Field", destList.DefaultViewUrl);
                                                                        proxy.AddAuditDetailsEntry(field1.Title, "", "",
                                                                            DateTime.UtcNow, exception2.Message, "Error");
                                                                    }
                                                                }
                                                            }
                                                        }
                                                        catch (Exception ex)
                                                        {
                                                            // Any other failure for one column, such as reading
                                                            // its value, is audited against the item URL and the
                                                            // loop continues.
                                                            proxy.AddActionEntry("MergeLists", Definition, currentUser,
                                                                DateTime.UtcNow, ex.Message, "Error");
                                                            proxy.AddAuditObjectEntry(field1.Title, destList.Title,
                                                                "Field", item.Url);
                                                            proxy.AddAuditDetailsEntry(item.DisplayName, "", "",
                                                                DateTime.UtcNow, ex.Message, "Error");
                                                            LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++5");
                                                        }
                                                    }
                                                    // UpdateOverwriteVersion saves all column values
                                                    // into the current version without adding one;
                                                    // SystemFieldsUpdate then receives the source and
                                                    // new items.
                                                    currentitem.UpdateOverwriteVersion();
                                                    this.SystemFieldsUpdate(item, currentitem);
                                                }
                                            }
                                            else
                                            {
                                                // Folder items: the root is cut from the folder URL
                                                // to rebuild it under the destination root. Example:
                                                // root 'Docs' and folder 'Docs/Plans' leave
                                                // '/Plans', so 'Archive/Plans' is added; the second
                                                // split, with a trailing '/', gives 'Plans' for the
                                                // item path 'Archive/Plans'.
                                                string[] srcRelativeFilePath = { item.ParentList.RootFolder.Url };
                                                string[] srcFilePath = item.Folder.Url.Split(srcRelativeFilePath, StringSplitOptions.RemoveEmptyEntries);
                                                string[] srcRelativeFileUrl = { item.ParentList.RootFolder.Url + "/" };
                                                string[] srcFileUrl = item.Url.Split(srcRelativeFileUrl, StringSplitOptions.RemoveEmptyEntries);
                                                string destpath = destList.RootFolder.Url + "/" + srcFileUrl[0];
                                                destWeb.Folders.Add(destList.RootFolder.Url + srcFilePath[0]);
                                                // The folder's list item is read back by its full
                                                // URL to receive the column values.
                                                SPListItem newItem = destWeb.GetListItem(destWeb.Url + "/" + destpath);
                                                try
                                                {
                                                    SPModerationInformation moderationInformation = newItem.ModerationInformation;
                                                    if (moderationInformation != null)
                                                    {
                                                        SPModerationStatusType status = moderationInformation.Status;
                                                        if (status == SPModerationStatusType.Approved)
                                                        {
                                                            moderationInformation.Status = SPModerationStatusType.Pending;
                                                            newItem.UpdateOverwriteVersion();
                                                        }
                                                    }
                                                    foreach (SPField field1 in srcList.Fields)
                                                    {
                                                        try
                                                        {
                                                            this.FieldDisplayName = field1.Title;
                                                            // Here the value is read by the column title,
                                                            // whereas the file path reads it by internal name.
                                                            string fieldCol = field1.GetFieldValueAsText(item[field1.Title]);
                                                            // In the folder path the ordinary copy runs before
                                                            // the mapped one, the reverse of the file path.
                                                            if (!field1.Hidden && !field1.EnforceUniqueValues && field1.InternalName != "ID" &&
                                                                !field1.ReadOnlyField && field1.InternalName.ToLower() != "attachments" && destList.Fields.ContainsField(field1.Title) && !destmappedColumns.Contains(field1.Title))
                                                            {
                                                                this.FieldValue = fieldCol;
                                                                if (fieldCol != "")
                                                                {
                                                                    try
                                                                    {
                                                                        if (field1.Type != SPFieldType.Invalid && field1.Type != SPFieldType.Computed && field1.Type != SPFieldType.User)
                                                                        {
                                                                            newItem[field1.InternalName] = ConvertValueToFieldType(field1, fieldCol, newItem);
                                                                        }
                                                                        else
                                                                        {
                                                                            if (field1.TypeAsString == "BusinessData")
                                                                            {
                                                                                SPBusinessDataField businessDataField = (SPBusinessDataField)field1;
                                                                                newItem[businessDataField.RelatedField] = ConvertValueToFieldType(field1, fieldCol, newItem);
                                                                                newItem[field1.InternalName] = ConvertValueToFieldType(field1, fieldCol, newItem);
                                                                                string[] secondaryFields = businessDataField.GetSecondaryFieldsNames();
                                                                                if (secondaryFields.Length != 0)
                                                                                {
                                                                                    foreach (string fieldName1 in secondaryFields)
                                                                                    {
                                                                                        fieldCol = field1.GetFieldValueAsText(item[field1.Title + ": " + fieldName1]);
                                                                                        newItem[field1.Title + ": " + fieldName1] = ConvertValueToFieldType(field1, fieldCol, newItem);
                                                                                    }
                                                                                }
                                                                            }
                                                                            if (field1.TypeAsString == "RelatedItems" && srcsiteId == destsite.ID)
                                                                            {
                                                                                RelatedItemsField rf = (RelatedItemsField)field1;
                                                                                newItem[field1.InternalName] = rf.GetFieldValue(item[rf.Title].ToString());
                                                                            }
                                                                            if (field1.Type == SPFieldType.User)
                                                                            {
                                                                                newItem[field1.InternalName] = ConvertValueToFieldType(field1, fieldCol, item);
                                                                            }
                                                                            if (field1.InternalName == "ContentType")
                                                                            {
                                                                                newItem["ContentTypeId"] = ConvertValueToFieldType(field1, fieldCol, newItem);
                                                                            }
                                                                            if (field1.TypeAsString == "TaxonomyFieldType")
                                                                            {
                                                                                destWeb.AllowUnsafeUpdates = true;
                                                                                TaxonomyField taxField = (TaxonomyField)destList.Fields[field1.Title];
                                                                                TaxonomySession session = new TaxonomySession(destsite);
                                                                                TermStore termStore = session.TermStores[taxField.SspId];
                                                                                TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                                TermCollection termValues = termSet.GetTerms(fieldCol, true);
                                                                                taxField.SetFieldValue(newItem, termValues[0]);
                                                                            }
                                                                            if (field1.TypeAsString == "TaxonomyFieldTypeMulti")
                                                                            {
                                                                                destWeb.AllowUnsafeUpdates = true;
                                                                                TaxonomyField taxField = (TaxonomyField)destList.Fields[field1.Title];
                                                                                TaxonomySession session = new TaxonomySession(destsite);
                                                                                TermStore termStore = session.TermStores[taxField.SspId];
                                                                                TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                                List<Term> terms = new List<Term>();
                                                                                string[] _fieldValues = FieldValue.Split(';');
                                                                                foreach (string termValue in _fieldValues)
                                                                                {
                                                                                    TermCollection termValues = termSet.GetTerms(termValue, true);
                                                                                    terms.Add(termValues[0]);
                                                                                }
                                                                                taxField.SetFieldValue(newItem, terms);
                                                                            }
                                                                        }
                                                                    }
                                                                    catch (Exception exception2)
                                                                    {
                                                                        LoggingService.LogError("SPIOServiceError", exception2.Message + "+++++++6");

                                                                        proxy.AddActionEntry("MergeLists", Definition, currentUser,
                                                                            DateTime.UtcNow, exception2.Message, "Error");
                                                                        proxy.AddAuditObjectEntry(field1.Title, destList.Title,
                                                                            "Field", item.Url);
                                                                        proxy.AddAuditDetailsEntry(field1.Title, "", "",
                                                                            DateTime.UtcNow, exception2.Message, "Error");
                                                                    }
                                                                }
                                                            }
                                                            // Mapped copy for folders, using the same narrowed
                                                            // list and position pairing as for files.
                                                            if (mappingEnable && srcmappingColumns.Contains(field1.Title))
                                                            {
                                                                SPList srcSPlist = srcWeb.Lists[srcListId];
                                                                SPList destSPlist = destWeb.Lists[destlistId];
                                                                int num = srcmappingColumns.IndexOf(field1.Title);
                                                                SPField srcField = srcSPlist.Fields[srcmappingColumns[num]];
                                                                SPField destField = destList.Fields[destmappedColumns[num]];
                                                                fieldCol = srcField.GetFieldValueAsText(item[srcField.InternalName]);
                                                                this.FieldValue = fieldCol;
                                                                this.MappingValue = this.FieldValue;
                                                                // If the destination also has a column titled like
                                                                // the source one, the mapped target is set from the
                                                                // source column's conversion before the empty test,
                                                                // so this write happens for empty values too.
                                                                if (destList.Fields.ContainsField(srcField.Title))
                                                                {
                                                                    SPField fld = destList.Fields[srcField.Title];
                                                                    newItem[destField.InternalName] = ConvertValueToFieldType(srcField, fieldCol, newItem);
                                                                }
                                                                // Non-empty values are written again below, through
                                                                // the destination column's type for ordinary
                                                                // columns, which replaces the value just set.
                                                                if (fieldCol != "")
                                                                {
                                                                    try
                                                                    {
                                                                        if (destField.Type != SPFieldType.Invalid && destField.Type != SPFieldType.Computed && srcField.Type != SPFieldType.User && destField.Type != SPFieldType.User)
                                                                        {
                                                                            newItem[destField.InternalName] = ConvertValueToFieldType(destField, fieldCol, newItem);
                                                                        }
                                                                        else
                                                                        {
                                                                            if (destField.TypeAsString == "BusinessData")
                                                                            {
                                                                                SPBusinessDataField businessDataField = (SPBusinessDataField)destField;
                                                                                newItem[businessDataField.RelatedField] = ConvertValueToFieldType(destField, fieldCol, newItem);
                                                                                newItem[destField.InternalName] = ConvertValueToFieldType(destField, fieldCol, newItem);
                                                                                string[] secondaryFields = businessDataField.GetSecondaryFieldsNames();
                                                                                if (secondaryFields.Length != 0)
                                                                                {
                                                                                    foreach (string fieldName1 in secondaryFields)
                                                                                    {
                                                                                        fieldCol = field1.GetFieldValueAsText(item[field1.Title + ": " + fieldName1]);
                                                                                        newItem[field1.Title + ": " + fieldName1] = ConvertValueToFieldType(field1, fieldCol, newItem);
                                                                                    }
                                                                                }
                                                                            }
                                                                            if (destField.TypeAsString == "RelatedItems" && srcsiteId == destsite.ID)
                                                                            {
                                                                                RelatedItemsField rf = (RelatedItemsField)destField;
                                                                                newItem[destField.InternalName] = rf.GetFieldValue(item[rf.Title].ToString());
                                                                            }
                                                                            if (destField.Type == SPFieldType.User || srcField.Type == SPFieldType.User)
                                                                            {
                                                                                newItem[destField.InternalName] = ConvertValueToFieldType(srcField, fieldCol, item);
                                                                            }
                                                                            if (destField.InternalName == "ContentType")
                                                                            {
                                                                                newItem["ContentTypeId"] = ConvertValueToFieldType(destField, fieldCol, newItem);
                                                                            }
                                                                            if (destField.TypeAsString == "TaxonomyFieldType")
                                                                            {
                                                                                destWeb.AllowUnsafeUpdates = true;
                                                                                TaxonomyField taxField = (TaxonomyField)destField;
                                                                                TaxonomySession session = new TaxonomySession(destsite);
                                                                                TermStore termStore = session.TermStores[taxField.SspId];
                                                                                TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                                TermCollection termValues = termSet.GetTerms(fieldCol, true);
                                                                                taxField.SetFieldValue(newItem, termValues[0]);
                                                                            }
                                                                            if (destField.TypeAsString == "TaxonomyFieldTypeMulti")
                                                                            {
                                                                                destWeb.AllowUnsafeUpdates = true;
                                                                                TaxonomyField taxField = (TaxonomyField)destField;
                                                                                TaxonomySession session = new TaxonomySession(destsite);
                                                                                TermStore termStore = session.TermStores[taxField.SspId];
                                                                                TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                                List<Term> terms = new List<Term>();
                                                                                string[] _fieldValues = FieldValue.Split(';');
                                                                                foreach (string termValue in _fieldValues)
                                                                                {
                                                                                    TermCollection termValues = termSet.GetTerms(termValue, true);
                                                                                    terms.Add(termValues[0]);
                                                                                }
                                                                                taxField.SetFieldValue(newItem, terms);
                                                                            }
                                                                        }
                                                                    }
                                                                    catch (Exception exception2)
                                                                    {
                                                                        proxy.AddActionEntry("MergeLists", Definition, currentUser,
                                                                            DateTime.UtcNow, exception2.Message, "Error");
                                                                        proxy.AddAuditObjectEntry(field1.Title, destList.Title,
                                                                            "Field", item.Url);
                                                                        proxy.AddAuditDetailsEntry(field1.Title, "", "",
                                                                            DateTime.UtcNow, exception2.Message, "Error");
                                                                        LoggingService.LogError("SPIOServiceError", exception2.Message + "+++++++7");
                                                                    }
                                                                }
                                                            }
                                                        }
                                                        catch (Exception ex)
                                                        {
                                                            LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++8");
                                                            proxy.AddActionEntry("MergeLists", Definition, currentUser,
                                                                DateTime.UtcNow, ex.Message, "Error");
                                                            proxy.AddAuditObjectEntry(field1.Title, destList.Title,
                                                                "Field", item.Url);
                                                            proxy.AddAuditDetailsEntry(item.DisplayName, "", "",
                                                                DateTime.UtcNow, ex.Message, "Error");
                                                        }
                                                    }
                                                }
                                                catch (Exception ex)
                                                {
                                                    // A failure reading moderation or looping over the
                                                    // columns is audited against the destination web,
                                                    // and the folder is still saved below.
                                                    LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++9");

                                                    proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                                    proxy.AddAuditObjectEntry(item.DisplayName, destWeb.Title, "List", item.Url);
                                                    proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                                }
                                                // The folder item is saved without a new version and
                                                // without stamping Modified and Editor, even after a
                                                // failure above.
                                                newItem.SystemUpdate(false);
                                                SystemFieldsUpdate(item, newItem);
                                            }
                                            // Success entries for the item; every item that gets
                                            // here, file or folder, receives them.
                                            proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                                            proxy.AddAuditObjectEntry(item.DisplayName, destWeb.Title, "SharePoint List", item.Url);
                                            proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, "Done", "Success");
                                        }
                                        catch (Exception ex)
                                        {
                                            // A failure for one item, such as a file already
                                            // present at the path, is audited and the page
                                            // continues with the next item.
                                            LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++10");
                                            proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                            proxy.AddAuditObjectEntry(item.DisplayName, destWeb.Title, "List", item.Url);
                                            proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                        }
                                        // Each item copies the same page position into the query;
                                        // only the value left after the last item matters for the
                                        // loop test.
                                        query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                                    }
                                }
                            } while (query.ListItemCollectionPosition != null);
                        }
                        else if (srcList.BaseType == SPBaseType.GenericList && destList.BaseType == SPBaseType.GenericList && srcList.BaseTemplate != SPListTemplateType.DiscussionBoard && srcList.BaseTemplate != SPListTemplateType.Events)
                        {
                            // Both lists are reopened by the IDs set at the top of this pass,
                            // before any recursion in the column loop can change those fields.
                            SPList srcSPlist = srcWeb.Lists[srcListId];
                            SPList destSPlist = destWeb.Lists[destlistId];
                            foreach (SPField fld in srcList.Fields)
                            {
                                try
                                {
                                    // Definition names the column for any audit entry written
                                    // while it is examined.
                                    StringWriter swriter = new StringWriter();

                                    DataTable dtMergeLists = new DataTable("MergeLists");
                                    dtMergeLists.Columns.Add("SrcList");
                                    dtMergeLists.Columns.Add("DestList");
                                    dtMergeLists.Columns.Add("fldName");

                                    DataRow drList = dtMergeLists.NewRow();
                                    drList["SrcList"] = srcList.Title;
                                    drList["DestList"] = destList.Title;
                                    drList["fldName"] = fld.Title;

                                    dtMergeLists.Rows.Add(drList);

                                    dtMergeLists.WriteXml(swriter);
                                    Definition = swriter.ToString();
                                    // A column is added only when its internal name is absent and
                                    // it is neither hidden nor limited to unique values.
                                    if (!destList.Fields.ContainsField(fld.InternalName) && !fld.Hidden && !fld.EnforceUniqueValues)
                                    {
                                        try
                                        {
                                            // As in the library branch, a mapped source column is
                                            // never created in the destination.
                                            bool checkresutlt = mappingEnable && srcmappingColumns.Contains(fld.Title);
                                            // Lookup handling matches the library branch: the
                                            // target is found or created, merged through recursion
                                            // unless already in listsInMerge, and the new lookup
                                            // and its dependent columns point at the destination
                                            // copy.
                                            if (fld.Type == SPFieldType.Lookup && srcWeb.ID != destWeb.ID)
                                            {
                                                SPFieldLookup spFieldLkp = fld as SPFieldLookup;
                                                SPList targetList = srcWeb.Lists[new Guid(spFieldLkp.LookupList)];
                                                var existLukList = from lukupList in destWeb.Lists.Cast<SPList>().Where(list => list.BaseType == targetList.BaseType && list.Title == targetList.Title)
                                                                   select new { lookuptitle = lukupList.Title };
                                                if (existLukList.ToList().Count != 0 || lookuplistCreation)
                                                {
                                                    if (existLukList.ToList().Count == 0)
                                                    {
                                                        destWeb.Lists.Add(targetList.Title, targetList.Description, targetList.BaseTemplate);
                                                        destWeb.Update();
                                                    }
                                                    SPList srcLookupList = srcWeb.Lists[targetList.Title];
                                                    SPField keyField = srcLookupList.Fields.GetField(spFieldLkp.LookupField);
                                                    List<string> srclistnames = new List<string>();
                                                    srclistnames.Add(targetList.Title);
                                                    if (!listsInMerge.Contains(targetList.ID))
                                                    {
                                                        MergingLists(siteId, srcsiteids, destwebId, srcWebids, currentUser, targetList.Title, srclistnames, queryGen,
                                                            mappingEnable, fullSrcColumns, destmappingColumn, versioningIndex, lookuplistCreation, refColumn);
                                                    }
                                                    // After this line srcLookupList names the
                                                    // destination list with the target's title.
                                                    srcLookupList = destWeb.Lists.TryGetList(targetList.Title);
                                                    SPFieldLookup fldLook = (SPFieldLookup)srcList.Fields[fld.Title];
                                                    string fldnewname = destList.Fields.AddLookup(fld.Title, srcLookupList.ID, fld.Required);
                                                    SPFieldLookup fldNewLookup = (SPFieldLookup)destList.Fields.GetFieldByInternalName(fldnewname);
                                                    fldNewLookup.Title = fld.Title;
                                                    fldNewLookup.AllowMultipleValues = fldLook.AllowMultipleValues;
                                                    fldNewLookup.LookupWebId = destWeb.ID;
                                                    fldNewLookup.LookupField = srcLookupList.Fields[keyField.Title].InternalName;
                                                    fldNewLookup.StaticName = fld.StaticName;
                                                    fldNewLookup.Update();
                                                    SPView view = destList.DefaultView;
                                                    view.ViewFields.Add(destList.Fields.GetField(fldnewname));
                                                    destWeb.Update();
                                                    List<string> dependLkpList = fldLook.GetDependentLookupInternalNames();
                                                    foreach (string dependfldnames in dependLkpList)
                                                    {
                                                        SPField depfld = srcList.Fields.GetFieldByInternalName(dependfldnames);
                                                        SPFieldLookup deplkpfld = (SPFieldLookup)depfld;
                                                        string depstr = destList.Fields.AddDependentLookup(deplkpfld.Title, fldNewLookup.Id);
                                                        SPFieldLookup deplkpnewfld = destList.Fields.GetFieldByInternalName(depstr) as SPFieldLookup;
                                                        deplkpnewfld.LookupWebId = destWeb.ID;
                                                        deplkpnewfld.LookupField = srcLookupList.Fields.GetField(deplkpfld.LookupField).InternalName;
                                                        deplkpnewfld.Update();
                                                        view.ViewFields.Add(destList.Fields.GetField(depstr));
                                                        destWeb.Update();
                                                    }
                                                    view.Update();
                                                }
                                            }
                                            else if (fld.TypeAsString == "TaxonomyFieldType" || fld.TypeAsString == "TaxonomyFieldTypeMulti")
                                            {
                                                if (srcsite.ID != destsite.ID)
                                                {
                                                    TaxonomyField taxfield = (TaxonomyField)fld;
                                                    TaxonomySession srcSession = new TaxonomySession(srcsite);
                                                    TaxonomySession destSession = new TaxonomySession(destsite);
                                                    TermStore termStoreSrc = srcSession.TermStores[0];
                                                    TermStore termStoreDest = destSession.TermStores[0];
                                                    try
                                                    {
                                                        termStoreDest.AddTermStoreAdministrator(destWeb.CurrentUser.LoginName);
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        LoggingService.LogError("SPIOServiceError", "Cannot add permissions for the user " + destWeb.CurrentUser.LoginName + " due to " + ex.Message);
                                                    }
                                                    var lstGroups = from taxgrup in termStoreDest.Groups.Cast<Group>().Where(grp => grp.Name == taxfield.Group)
                                                                    select taxgrup.Name;
                                                    Guid newGuid = Guid.NewGuid();
                                                    if (lstGroups.ToList().Count == 0)
                                                    {
                                                        Group newGroup = termStoreDest.CreateGroup(taxfield.Group);
                                                        TermSet termSet = termStoreSrc.GetTermSet(taxfield.TermSetId);
                                                        newGroup.CreateTermSet(termSet.Name, newGuid);
                                                        TermSet termSetDest = termStoreDest.GetTermSet(newGuid);
                                                        int termLangaugeId = termStoreDest.DefaultLanguage;
                                                        foreach (Term term in termSet.GetAllTerms())
                                                        {
                                                            termSetDest.CreateTerm(term.Name, termLangaugeId);
                                                        }
                                                        termStoreDest.CommitAll();
                                                        if (!checkresutlt)
                                                        {
                                                            TaxonomyField taxonomyField = (TaxonomyField)destList.Fields.CreateNewField(fld.TypeAsString, fld.Title);
                                                            taxonomyField.SspId = termStoreDest.Id;
                                                            taxonomyField.Group = newGroup.Name;
                                                            taxonomyField.TermSetId = termSetDest.Id;
                                                            taxonomyField.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                            taxonomyField.Title = fld.Title;
                                                            destList.Fields.Add(taxonomyField);
                                                            destList.Update();
                                                        }
                                                    }
                                                    else
                                                    {
                                                        if (!checkresutlt)
                                                        {
                                                            TermSet termSet = termStoreSrc.GetTermSet(taxfield.TermSetId);
                                                            TermSet termSetDest = null;
                                                            Group group = termStoreDest.Groups.Cast<Group>().Where(grp => grp.Name == taxfield.Group).ToList()[0];
                                                            var lstTermsets = group.TermSets.Cast<TermSet>().Where(existingSet => existingSet.Name == termSet.Name);
                                                            if (lstTermsets.ToList().Count == 0)
                                                            {
                                                                newGuid = Guid.NewGuid();
                                                                group.CreateTermSet(termSet.Name, newGuid);
                                                                termSetDest = termStoreDest.GetTermSet(newGuid);
                                                                int termLangaugeId = termStoreDest.DefaultLanguage;
                                                                foreach (Term term in termSet.GetAllTerms())
                                                                {
                                                                    termSetDest.CreateTerm(term.Name, termLangaugeId);
                                                                }
                                                                termStoreDest.CommitAll();
                                                            }
                                                            else
                                                            {
                                                                termSetDest = lstTermsets.ToList()[0];
                                                            }
                                                            TaxonomyField taxonomyField = (TaxonomyField)destList.Fields.CreateNewField(fld.TypeAsString, fld.Title);
                                                            taxonomyField.SspId = termStoreDest.Id;
                                                            taxonomyField.Group = taxfield.Group;
                                                            taxonomyField.TermSetId = termSetDest.Id;
                                                            taxonomyField.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                            taxonomyField.Title = fld.Title;
                                                            destList.Fields.Add(taxonomyField);
                                                            destList.Update();
                                                        }
                                                    }
                                                    SPView view = destList.DefaultView;
                                                    view.ViewFields.Add(fld.Title);
                                                    view.Update();
                                                    destList.Update();
                                                }
                                                else
                                                {
                                                    if (!checkresutlt)
                                                    {
                                                        destList.Fields.AddFieldAsXml(fld.SchemaXml, true, SPAddFieldOptions.Default);
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                if (!checkresutlt)
                                                {
                                                    destList.Fields.AddFieldAsXml(fld.SchemaXml, true, SPAddFieldOptions.Default);
                                                }
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // A column that fails to be created is audited and the
                                            // items are still copied, without that column.
                                            LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++11");
                                            proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                            proxy.AddAuditObjectEntry(fld.Title, destList.Title, "Field", destList.DefaultViewUrl);
                                            proxy.AddAuditDetailsEntry(fld.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                    proxy.AddAuditObjectEntry(fld.Title, destList.Title, "Field", destList.DefaultViewUrl);
                                    proxy.AddAuditDetailsEntry(fld.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                    LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++12");
                                }
                            }
                            // After the column pass, whatever shared fields its recursive merges
                            // changed are set back before items are read.
                            restoreListFields();
                            SPQuery query = new SPQuery();
                            query.ViewAttributes = "Scope=\"RecursiveAll\"";
                            // The optional filter is applied before paging starts; RowLimit then
                            // caps each page at 1000 items.
                            if (filterQuery != "")
                            {
                                query.Query = filterQuery;
                            }
                            query.RowLimit = 1000;
                            do
                            {
                                SPListItemCollection items = srcList.GetItems(query);
                                // An empty page simply runs no body, so the position stays as it
                                // was and, on the first page, ends the loop.
                                foreach (SPListItem item in items)
                                {
                                    try
                                    {
                                        StringWriter swriter = new StringWriter();

                                        DataTable dtMergeLists = new DataTable("MergeLists");
                                        dtMergeLists.Columns.Add("SrcList");
                                        dtMergeLists.Columns.Add("DestList");
                                        dtMergeLists.Columns.Add("ItemName");

                                        DataRow drList = dtMergeLists.NewRow();
                                        drList["SrcList"] = srcList.Title;
                                        drList["DestList"] = destList.Title;
                                        drList["ItemName"] = item.DisplayName;

                                        dtMergeLists.Rows.Add(drList);

                                        dtMergeLists.WriteXml(swriter);
                                        Definition = swriter.ToString();
                                        try
                                        {
                                            // refColumn is looked up by title in the source list;
                                            // if it is missing, the throw is caught below and this
                                            // item is not copied.
                                            SPField keyField = srcSPlist.Fields[refColumn];
                                            string keyFieldValue = keyField.GetFieldValueAsText(item[keyField.InternalName]);

                                            SPQuery kQuery = new SPQuery();
                                            kQuery.ViewAttributes = "Scope=\"RecursiveAll\"";
                                            kQuery.RowLimit = 100;
                                            // The match query needs Title and the key column both
                                            // equal. Values are escaped for XML, and the key's
                                            // Value Type is its TypeAsString. Example: title 'A &
                                            // B' with key column Code 'X1' yields Title Eq 'A
                                            // &amp; B' And Code Eq 'X1'.
                                            string keyQueryStr = string.Format("<Where><And><Eq><FieldRef Name='{0}'/><Value Type='Text'>{1}</Value></Eq>", "Title", SecurityElement.Escape(item.Title));
                                            string keyQueryStr1 = string.Format("<Eq><FieldRef Name='{0}'/><Value Type='{1}'>{2}</Value></Eq></And></Where>", keyField.InternalName, keyField.TypeAsString, SecurityElement.Escape(keyFieldValue));
                                            kQuery.Query = keyQueryStr + keyQueryStr1;
                                            SPListItemCollection kListItemCollection = destList.GetItems(kQuery);
                                            // With versioningIndex 1, each matching destination
                                            // item gets the source values through
                                            // CurrentVersionAdder and no new item is made. In
                                            // every other case, including a match with another
                                            // versioningIndex, a new item is added.
                                            if (kListItemCollection.Count != 0 && versioningIndex == 1)
                                            {
                                                foreach (SPListItem kListItem in kListItemCollection)
                                                {
                                                    CurrentVersionAdder(item, kListItem);
                                                }
                                            }
                                            else
                                            {
                                                // AddItem creates the destination item, and
                                                // MovingItemsWithVersions receives it before any
                                                // column value is set here.
                                                SPListItem currentitem = destList.AddItem();
                                                this.MovingItemsWithVersions(item, currentitem);
                                                // A new item that comes out Approved on a moderated
                                                // list is set back to Pending, saved over the
                                                // current version.
                                                SPModerationInformation moderationInformation = currentitem.ModerationInformation;
                                                if (moderationInformation != null)
                                                {
                                                    SPModerationStatusType status = moderationInformation.Status;
                                                    if (status == SPModerationStatusType.Approved)
                                                    {
                                                        moderationInformation.Status = SPModerationStatusType.Pending;
                                                        currentitem.UpdateOverwriteVersion();
                                                    }
                                                }
                                                // Attachments are copied by reading each file at the
                                                // item's attachment URL prefix plus its name into
                                                // memory and adding it under the same name.
                                                SPAttachmentCollection attachments = item.Attachments;
                                                if (attachments.Count != 0)
                                                {
                                                    foreach (string name1 in attachments)
                                                    {
                                                        SPFile srcFile = item.ParentList.ParentWeb.GetFile(item.Attachments.UrlPrefix + name1);
                                                        byte[] fileContent = srcFile.OpenBinary();
                                                        currentitem.Attachments.Add(name1, fileContent);
                                                    }
                                                }
                                                try
                                                {
                                                    // Each column gets its own Definition, and the
                                                    // item-level audit entries after the loop carry
                                                    // whichever one was written last.
                                                    foreach (SPField field1 in srcList.Fields)
                                                    {
                                                        StringWriter swriter1 = new StringWriter();

                                                        DataTable dtMergeList = new DataTable("MergeLists");
                                                        dtMergeList.Columns.Add("SrcList");
                                                        dtMergeList.Columns.Add("DestList");
                                                        dtMergeList.Columns.Add("fldName");

                                                        DataRow drList1 = dtMergeList.NewRow();
                                                        drList1["SrcList"] = srcList.Title;
                                                        drList1["DestList"] = destList.Title;
                                                        drList1["fldName"] = field1.Title;

                                                        dtMergeList.Rows.Add(drList1);

                                                        dtMergeList.WriteXml(swriter1);
                                                        Definition = swriter1.ToString();

                                                        try
                                                        {
                                                            // The value is read before the column filter, so
                                                            // even skipped columns are read; a read failure
                                                            // lands in the per-column catch.
                                                            string fieldCol = field1.GetFieldValueAsText(item[field1.InternalName]);
                                                            FieldDisplayName = field1.Title;
                                                            // Ordinary copy: visible, non-unique, writable
                                                            // columns other than ID and Attachments that exist
                                                            // in the destination by title and are not a mapping
                                                            // target.
                                                            if (!field1.Hidden && !field1.EnforceUniqueValues && field1.InternalName != "ID" &&
                                                                field1.InternalName.ToLower() != "attachments" && !field1.ReadOnlyField && destList.Fields.ContainsField(field1.Title) && !destmappedColumns.Contains(field1.Title))
                                                            {
                                                                FieldValue = fieldCol;
                                                                if (fieldCol != "")
                                                                {
                                                                    // Custom types reporting Invalid, Computed columns
                                                                    // and person columns go to the else branch;
                                                                    // everything else is converted and set directly.
                                                                    if (field1.Type != SPFieldType.Invalid && field1.Type != SPFieldType.Computed && field1.Type != SPFieldType.User)
                                                                    {
                                                                        currentitem[field1.InternalName] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                    }
                                                                    else
                                                                    {
                                                                        if (field1.TypeAsString == "BusinessData")
                                                                        {
                                                                            SPBusinessDataField businessDataField = (SPBusinessDataField)field1;
                                                                            currentitem[businessDataField.RelatedField] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                            currentitem[field1.InternalName] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                            string[] secondaryFields = businessDataField.GetSecondaryFieldsNames();
                                                                            if (secondaryFields.Length != 0)
                                                                            {
                                                                                foreach (string fieldName1 in secondaryFields)
                                                                                {
                                                                                    fieldCol = field1.GetFieldValueAsText(item[field1.Title + ": " + fieldName1]);
                                                                                    currentitem[field1.Title + ": " + fieldName1] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                                }
                                                                            }
                                                                        }
                                                                        if (field1.TypeAsString == "RelatedItems" && srcsiteId == destsite.ID)
                                                                        {
                                                                            RelatedItemsField rf = (RelatedItemsField)field1;
                                                                            currentitem[field1.InternalName] = rf.GetFieldValue(item[rf.Title].ToString());
                                                                        }
                                                                        if (field1.Type == SPFieldType.User)
                                                                        {
                                                                            currentitem[field1.InternalName] = ConvertValueToFieldType(field1, fieldCol, item);
                                                                        }
                                                                        if (field1.InternalName == "ContentType")
                                                                        {
                                                                            currentitem["ContentTypeId"] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                        }
                                                                        if (field1.TypeAsString == "TaxonomyFieldType")
                                                                        {
                                                                            destWeb.AllowUnsafeUpdates = true;
                                                                            // The destination list's column of the same title
                                                                            // supplies the store and term set used for the label
                                                                            // lookup.
                                                                            TaxonomyField taxField = (TaxonomyField)destSPlist.Fields[field1.Title];
                                                                            TaxonomySession session = new TaxonomySession(destsite);
                                                                            TermStore termStore = session.TermStores[taxField.SspId];
                                                                            TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                            TermCollection termValues = termSet.GetTerms(fieldCol, true);
                                                                            taxField.SetFieldValue(currentitem, termValues[0]);
                                                                        }
                                                                        if (field1.TypeAsString == "TaxonomyFieldTypeMulti")
                                                                        {
                                                                            destWeb.AllowUnsafeUpdates = true;
                                                                            TaxonomyField taxField = (TaxonomyField)destSPlist.Fields[field1.Title];
                                                                            TaxonomySession session = new TaxonomySession(destsite);
                                                                            TermStore termStore = session.TermStores[taxField.SspId];
                                                                            TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                            List<Term> terms = new List<Term>();
                                                                            string[] _fieldValues = FieldValue.Split(';');
                                                                            foreach (string termValue in _fieldValues)
                                                                            {
                                                                                TermCollection termValues = termSet.GetTerms(termValue, true);
                                                                                terms.Add(termValues[0]);
                                                                            }
                                                                            taxField.SetFieldValue(currentitem, terms);
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                            // Mapped copy for generic lists, taken after the
                                                            // ordinary copy of the same column.
                                                            if (mappingEnable && srcmappingColumns.Contains(field1.Title))
                                                            {
                                                                // The lists are reopened by the restored IDs, so
                                                                // srcmappingColumns positions and destmappedColumns
                                                                // refer to this pass.
                                                                srcSPlist = srcWeb.Lists[srcListId];
                                                                destSPlist = destWeb.Lists[destlistId];
                                                                int num = srcmappingColumns.IndexOf(field1.Title);
                                                                SPField srcField = srcSPlist.Fields[srcmappingColumns[num]];
                                                                SPField destField = destList.Fields[destmappedColumns[num]];
                                                                fieldCol = "";
                                                                fieldCol = srcField.GetFieldValueAsText(item[srcField.InternalName]);
                                                                // Before the empty test the mapped target is set
                                                                // when the destination has a column with the source
                                                                // column's title, so empty values reach it too.
                                                                if (destList.Fields.ContainsField(srcField.Title))
                                                                {
                                                                    SPField fld = destList.Fields[srcField.Title];
                                                                    currentitem[destField.InternalName] = ConvertValueToFieldType(destField, fieldCol, currentitem);
                                                                }
                                                                FieldValue = fieldCol;
                                                                this.MappingValue = this.FieldValue;
                                                                if (fieldCol != "")
                                                                {
                                                                    try
                                                                    {
                                                                        if (destField.Type != SPFieldType.Invalid && destField.Type != SPFieldType.Computed && field1.Type != SPFieldType.User && destField.Type != SPFieldType.User)
                                                                        {
                                                                            currentitem[destField.InternalName] = ConvertValueToFieldType(destField, fieldCol, currentitem);
                                                                        }
                                                                        else
                                                                        {
                                                                            if (destField.TypeAsString == "BusinessData")
                                                                            {
                                                                                SPBusinessDataField businessDataField = (SPBusinessDataField)destField;
                                                                                currentitem[businessDataField.RelatedField] = ConvertValueToFieldType(destField, fieldCol, currentitem);
                                                                                currentitem[destField.InternalName] = ConvertValueToFieldType(destField, fieldCol, currentitem);
                                                                                string[] secondaryFields = businessDataField.GetSecondaryFieldsNames();
                                                                                if (secondaryFields.Length != 0)
                                                                                {
                                                                                    foreach (string fieldName1 in secondaryFields)
                                                                                    {
                                                                                        fieldCol = field1.GetFieldValueAsText(item[field1.Title + ": " + fieldName1]);
                                                                                        currentitem[field1.Title + ": " + fieldName1] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                                    }
                                                                                }
                                                                            }
                                                                            if (destField.TypeAsString == "RelatedItems" && srcsiteId == destsite.ID)
                                                                            {
                                                                                RelatedItemsField rf = (RelatedItemsField)destField;
                                                                                currentitem[destField.InternalName] = rf.GetFieldValue(item[rf.Title].ToString());
                                                                            }
                                                                            // Here a person value is copied only when both the
                                                                            // source and the destination columns are person
                                                                            // columns.
                                                                            if (destField.Type == SPFieldType.User && field1.Type == SPFieldType.User)
                                                                            {
                                                                                currentitem[destField.InternalName] = ConvertValueToFieldType(srcField, fieldCol, item);
                                                                            }
                                                                            if (destField.InternalName == "ContentType")
                                                                            {
                                                                                currentitem["ContentTypeId"] = ConvertValueToFieldType(destField, fieldCol, currentitem);
                                                                            }
                                                                            if (destField.TypeAsString == "TaxonomyFieldType")
                                                                            {
                                                                                destWeb.AllowUnsafeUpdates = true;
                                                                                TaxonomyField taxField = (TaxonomyField)destField;
                                                                                TaxonomySession session = new TaxonomySession(destsite);
                                                                                TermStore termStore = session.TermStores[taxField.SspId];
                                                                                TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                                TermCollection termValues = termSet.GetTerms(fieldCol, true);
                                                                                taxField.SetFieldValue(currentitem, termValues[0]);
                                                                            }
                                                                            if (destField.TypeAsString == "TaxonomyFieldTypeMulti")
                                                                            {
                                                                                destWeb.AllowUnsafeUpdates = true;
                                                                                TaxonomyField taxField = (TaxonomyField)destField;
                                                                                TaxonomySession session = new TaxonomySession(destsite);
                                                                                TermStore termStore = session.TermStores[taxField.SspId];
                                                                                TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                                List<Term> terms = new List<Term>();
                                                                                string[] _fieldValues = FieldValue.Split(';');
                                                                                foreach (string termValue in _fieldValues)
                                                                                {
                                                                                    TermCollection termValues = termSet.GetTerms(termValue, true);
                                                                                    terms.Add(termValues[0]);
                                                                                }
                                                                                taxField.SetFieldValue(currentitem, terms);
                                                                            }
                                                                        }
                                                                    }
                                                                    catch (Exception exception2)
                                                                    {
                                                                        LoggingService.LogError("SPIOServiceError", exception2.Message + "+++++++13");

                                                                        proxy.AddActionEntry("MergeLists", Definition, currentUser,
                                                                            DateTime.UtcNow, exception2.Message, "Error");
                                                                        proxy.AddAuditObjectEntry(field1.Title, destList.Title,
                                                                            "Field", destList.DefaultViewUrl);
                                                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "",
                                                                            DateTime.UtcNow, exception2.Message, "Error");
                                                                    }
                                                                }
                                                                // The item is saved without a new version after each
                                                                // mapped column; ordinary values set earlier are
                                                                // saved in the same call.
                                                                currentitem.SystemUpdate(false);
                                                            }
                                                        }
                                                        catch (Exception ex)
                                                        {
                                                            proxy.AddActionEntry("MergeLists", Definition, currentUser,
                                                                DateTime.UtcNow, ex.Message, "Error");
                                                            proxy.AddAuditObjectEntry(field1.Title, destList.Title,
                                                                "Field", destList.DefaultViewUrl);
                                                            proxy.AddAuditDetailsEntry(item.DisplayName, "", "",
                                                                DateTime.UtcNow, ex.Message, "Error");
                                                            LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++14");
                                                        }
                                                    }
                                                    // SystemFieldsUpdate runs once after all columns,
                                                    // and is skipped when something inside this try
                                                    // fails outside the per-column catch.
                                                    SystemFieldsUpdate(item, currentitem);
                                                }
                                                catch (Exception ex)
                                                {
                                                    LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++15");
                                                    proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                                    proxy.AddAuditObjectEntry("", destList.Title, "Field", destList.DefaultViewUrl);
                                                    proxy.AddAuditDetailsEntry("", "", "", DateTime.UtcNow, ex.Message, "Error");
                                                }
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // A failure in matching or creating the item is
                                            // audited under the ListItem kind.
                                            LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++16");
                                            proxy.AddActionEntry("MergeList", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                            proxy.AddAuditObjectEntry(item.DisplayName, destSPlist.Title, "ListItem", item.Url);
                                            proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                        }
                                        // The page position is copied before the success entries,
                                        // which are written once the matching and copy steps have
                                        // returned.
                                        query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                                        proxy.AddActionEntry("MergeList", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                                        proxy.AddAuditObjectEntry(item.DisplayName, destSPlist.Title, "ListItem", item.Url);
                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, "Done", "Success");
                                    }
                                    catch (Exception ex)
                                    {
                                        // Failures before the inner try, such as building
                                        // Definition, are audited here and the next item is taken.
                                        LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++17");
                                        proxy.AddActionEntry("MergeList", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                        proxy.AddAuditObjectEntry(item.DisplayName, destSPlist.Title, "ListItem", item.Url);
                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                    }
                                    query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                                }
                            } while (query.ListItemCollectionPosition != null);
                        }
                        else if (srcList.BaseType == SPBaseType.Issue && destList.BaseType == SPBaseType.Issue && srcList.BaseTemplate != SPListTemplateType.DiscussionBoard && srcList.BaseTemplate != SPListTemplateType.Events)
                        {
                            SPList srcSPlist = srcWeb.Lists[srcListId];
                            SPList destSPlist = destWeb.Lists[destlistId];
                            foreach (SPField fld in srcList.Fields)
                            {
                                try
                                {
                                    StringWriter swriter = new StringWriter();

                                    DataTable dtMergeLists = new DataTable("MergeLists");
                                    dtMergeLists.Columns.Add("SrcList");
                                    dtMergeLists.Columns.Add("DestList");
                                    dtMergeLists.Columns.Add("fldName");

                                    DataRow drList = dtMergeLists.NewRow();
                                    drList["SrcList"] = srcList.Title;
                                    drList["DestList"] = destList.Title;
                                    drList["fldName"] = fld.Title;

                                    dtMergeLists.Rows.Add(drList);

                                    dtMergeLists.WriteXml(swriter);
                                    Definition = swriter.ToString();
                                    // Same column test as the generic branch: absent by internal
                                    // name, not hidden, not unique-only.
                                    if (!destList.Fields.ContainsField(fld.InternalName) && !fld.Hidden && !fld.EnforceUniqueValues)
                                    {
                                        try
                                        {
                                            bool checkresutlt = mappingEnable && srcmappingColumns.Contains(fld.Title);
                                            if (fld.Type == SPFieldType.Lookup && srcWeb.ID != destWeb.ID)
                                            {
                                                SPFieldLookup spFieldLkp = fld as SPFieldLookup;
                                                SPList targetList = srcWeb.Lists[new Guid(spFieldLkp.LookupList)];
                                                var existLukList = from lukupList in destWeb.Lists.Cast<SPList>().Where(list => list.BaseType == targetList.BaseType && list.Title == targetList.Title)
                                                                   select new { lookuptitle = lukupList.Title };
                                                // The lookup column is dropped without an audit
                                                // entry when its target list is absent from the
                                                // destination and creation is off.
                                                if (existLukList.ToList().Count != 0 || lookuplistCreation)
                                                {
                                                    if (existLukList.ToList().Count == 0)
                                                    {
                                                        destWeb.Lists.Add(targetList.Title, targetList.Description, targetList.BaseTemplate);
                                                        destWeb.Update();
                                                    }
                                                    SPList srcLookupList = srcWeb.Lists[targetList.Title];
                                                    SPField keyField = srcLookupList.Fields.GetField(spFieldLkp.LookupField);
                                                    List<string> srclistnames = new List<string>();
                                                    srclistnames.Add(targetList.Title);
                                                    if (!listsInMerge.Contains(targetList.ID))
                                                    {
                                                        MergingLists(siteId, srcsiteids, destwebId, srcWebids, currentUser, targetList.Title, srclistnames, queryGen,
                                                            mappingEnable, fullSrcColumns, destmappingColumn, versioningIndex, lookuplistCreation, refColumn);
                                                    }
                                                    srcLookupList = destWeb.Lists.TryGetList(targetList.Title);
                                                    SPFieldLookup fldLook = (SPFieldLookup)srcList.Fields[fld.Title];
                                                    string fldnewname = destList.Fields.AddLookup(fld.Title, srcLookupList.ID, fld.Required);
                                                    SPFieldLookup fldNewLookup = (SPFieldLookup)destList.Fields.GetFieldByInternalName(fldnewname);
                                                    fldNewLookup.Title = fld.Title;
                                                    fldNewLookup.AllowMultipleValues = fldLook.AllowMultipleValues;
                                                    fldNewLookup.LookupWebId = destWeb.ID;
                                                    fldNewLookup.LookupField = srcLookupList.Fields[keyField.Title].InternalName;
                                                    fldNewLookup.StaticName = fld.StaticName;
                                                    fldNewLookup.Update();
                                                    SPView view = destList.DefaultView;
                                                    view.ViewFields.Add(destList.Fields.GetField(fldnewname));
                                                    destWeb.Update();
                                                    List<string> dependLkpList = fldLook.GetDependentLookupInternalNames();
                                                    foreach (string dependfldnames in dependLkpList)
                                                    {
                                                        SPField depfld = srcList.Fields.GetFieldByInternalName(dependfldnames);
                                                        SPFieldLookup deplkpfld = (SPFieldLookup)depfld;
                                                        string depstr = destList.Fields.AddDependentLookup(deplkpfld.Title, fldNewLookup.Id);
                                                        SPFieldLookup deplkpnewfld = destList.Fields.GetFieldByInternalName(depstr) as SPFieldLookup;
                                                        deplkpnewfld.LookupWebId = destWeb.ID;
                                                        deplkpnewfld.LookupField = srcLookupList.Fields.GetField(deplkpfld.LookupField).InternalName;
                                                        deplkpnewfld.Update();
                                                        view.ViewFields.Add(destList.Fields.GetField(depstr));
                                                        destWeb.Update();
                                                    }
                                                    view.Update();
                                                }
                                            }
                                            else if (fld.TypeAsString == "TaxonomyFieldType" || fld.TypeAsString == "TaxonomyFieldTypeMulti")
                                            {
                                                // Cross-site term copy without elevation; same-site
                                                // columns keep their schema.
                                                if (srcsite.ID != destsite.ID)
                                                {
                                                    TaxonomyField taxfield = (TaxonomyField)fld;
                                                    TaxonomySession srcSession = new TaxonomySession(srcsite);
                                                    TaxonomySession destSession = new TaxonomySession(destsite);
                                                    TermStore termStoreSrc = srcSession.TermStores[0];
                                                    TermStore termStoreDest = destSession.TermStores[0];
                                                    try
                                                    {
                                                        termStoreDest.AddTermStoreAdministrator(destWeb.CurrentUser.LoginName);
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        LoggingService.LogError("SPIOServiceError", "Cannot add permissions for the user " + destWeb.CurrentUser.LoginName + " due to " + ex.Message);
                                                    }
                                                    var lstGroups = from taxgrup in termStoreDest.Groups.Cast<Group>().Where(grp => grp.Name == taxfield.Group)
                                                                    select taxgrup.Name;
                                                    Guid newGuid = Guid.NewGuid();
                                                    if (lstGroups.ToList().Count == 0)
                                                    {
                                                        Group newGroup = termStoreDest.CreateGroup(taxfield.Group);
                                                        TermSet termSet = termStoreSrc.GetTermSet(taxfield.TermSetId);
                                                        newGroup.CreateTermSet(termSet.Name, newGuid);
                                                        TermSet termSetDest = termStoreDest.GetTermSet(newGuid);
                                                        int termLangaugeId = termStoreDest.DefaultLanguage;
                                                        foreach (Term term in termSet.GetAllTerms())
                                                        {
                                                            termSetDest.CreateTerm(term.Name, termLangaugeId);
                                                        }
                                                        termStoreDest.CommitAll();
                                                        if (!checkresutlt)
                                                        {
                                                            TaxonomyField taxonomyField = (TaxonomyField)destList.Fields.CreateNewField(fld.TypeAsString, fld.Title);
                                                            taxonomyField.SspId = termStoreDest.Id;
                                                            taxonomyField.Group = newGroup.Name;
                                                            taxonomyField.TermSetId = termSetDest.Id;
                                                            taxonomyField.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                            taxonomyField.Title = fld.Title;
                                                            destList.Fields.Add(taxonomyField);
                                                            destList.Update();
                                                        }
                                                    }
                                                    else
                                                    {
                                                        if (!checkresutlt)
                                                        {
                                                            TermSet termSet = termStoreSrc.GetTermSet(taxfield.TermSetId);
                                                            TermSet termSetDest = null;
                                                            Group group = termStoreDest.Groups.Cast<Group>().Where(grp => grp.Name == taxfield.Group).ToList()[0];
                                                            var lstTermsets = group.TermSets.Cast<TermSet>().Where(existingSet => existingSet.Name == termSet.Name);
                                                            if (lstTermsets.ToList().Count == 0)
                                                            {
                                                                newGuid = Guid.NewGuid();
                                                                group.CreateTermSet(termSet.Name, newGuid);
                                                                termSetDest = termStoreDest.GetTermSet(newGuid);
                                                                int termLangaugeId = termStoreDest.DefaultLanguage;
                                                                foreach (Term term in termSet.GetAllTerms())
                                                                {
                                                                    termSetDest.CreateTerm(term.Name, termLangaugeId);
                                                                }
                                                                termStoreDest.CommitAll();
                                                            }
                                                            else
                                                            {
                                                                termSetDest = lstTermsets.ToList()[0];
                                                            }
                                                            TaxonomyField taxonomyField = (TaxonomyField)destList.Fields.CreateNewField(fld.TypeAsString, fld.Title);
                                                            taxonomyField.SspId = termStoreDest.Id;
                                                            taxonomyField.Group = taxfield.Group;
                                                            taxonomyField.TermSetId = termSetDest.Id;
                                                            taxonomyField.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                            taxonomyField.Title = fld.Title;
                                                            destList.Fields.Add(taxonomyField);
                                                            destList.Update();
                                                        }
                                                    }
                                                    SPView view = destList.DefaultView;
                                                    view.ViewFields.Add(fld.Title);
                                                    view.Update();
                                                    destList.Update();
                                                }
                                                else
                                                {
                                                    if (!checkresutlt)
                                                    {
                                                        destList.Fields.AddFieldAsXml(fld.SchemaXml, true, SPAddFieldOptions.Default);
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                if (!checkresutlt)
                                                {
                                                    destList.Fields.AddFieldAsXml(fld.SchemaXml, true, SPAddFieldOptions.Default);
                                                }
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++18");
                                            proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                            proxy.AddAuditObjectEntry(fld.Title, destList.Title, "Field", destList.DefaultViewUrl);
                                            proxy.AddAuditDetailsEntry(fld.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                    proxy.AddAuditObjectEntry(fld.Title, destList.Title, "Field", destList.DefaultViewUrl);
                                    proxy.AddAuditDetailsEntry(fld.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                    LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++19");
                                }
                            }
                            // Fields restored before the issue items are read.
                            restoreListFields();
                            SPQuery query = new SPQuery();
                            query.ViewAttributes = "Scope=\"RecursiveAll\"";
                            if (filterQuery != "")
                            {
                                query.Query = filterQuery;
                            }
                            query.RowLimit = 1000;
                            do
                            {
                                SPListItemCollection items = srcList.GetItems(query);
                                foreach (SPListItem item in items)
                                {
                                    try
                                    {
                                        StringWriter swriter = new StringWriter();

                                        DataTable dtMergeLists = new DataTable("MergeLists");
                                        dtMergeLists.Columns.Add("SrcList");
                                        dtMergeLists.Columns.Add("DestList");
                                        dtMergeLists.Columns.Add("ItemName");

                                        DataRow drList = dtMergeLists.NewRow();
                                        drList["SrcList"] = srcList.Title;
                                        drList["DestList"] = destList.Title;
                                        drList["ItemName"] = item.DisplayName;

                                        dtMergeLists.Rows.Add(drList);

                                        dtMergeLists.WriteXml(swriter);
                                        Definition = swriter.ToString();

                                        try
                                        {
                                            // The key column comes from the source list by title
                                            // for each item; the match query also requires equal
                                            // Title.
                                            SPField keyField = srcSPlist.Fields[refColumn];
                                            string keyFieldValue = keyField.GetFieldValueAsText(item[keyField.InternalName]);

                                            SPQuery kQuery = new SPQuery();
                                            kQuery.ViewAttributes = "Scope=\"RecursiveAll\"";
                                            kQuery.RowLimit = 100;
                                            string keyQueryStr = string.Format("<Where><And><Eq><FieldRef Name='{0}'/><Value Type='Text'>{1}</Value></Eq>", "Title", SecurityElement.Escape(item.Title));
                                            string keyQueryStr1 = string.Format("<Eq><FieldRef Name='{0}'/><Value Type='{1}'>{2}</Value></Eq></And></Where>", keyField.InternalName, keyField.TypeAsString, SecurityElement.Escape(keyFieldValue));
                                            kQuery.Query = keyQueryStr + keyQueryStr1;
                                            SPListItemCollection kListItemCollection = destList.GetItems(kQuery);
                                            // Matches are versioned only with versioningIndex 1;
                                            // otherwise a new issue is added beside any match.
                                            if (kListItemCollection.Count != 0 && versioningIndex == 1)
                                            {
                                                foreach (SPListItem kListItem in kListItemCollection)
                                                {
                                                    CurrentVersionAdder(item, kListItem);
                                                }
                                            }
                                            else
                                            {
                                                // The new issue is created and handed to
                                                // MovingItemsWithVersions before moderation,
                                                // attachments and columns are handled.
                                                SPListItem currentitem = destList.AddItem();
                                                this.MovingItemsWithVersions(item, currentitem);
                                                SPModerationInformation moderationInformation = currentitem.ModerationInformation;
                                                if (moderationInformation != null)
                                                {
                                                    SPModerationStatusType status = moderationInformation.Status;
                                                    if (status == SPModerationStatusType.Approved)
                                                    {
                                                        moderationInformation.Status = SPModerationStatusType.Pending;
                                                        currentitem.UpdateOverwriteVersion();
                                                    }
                                                }
                                                // Attachment files are read in full and added to the
                                                // new issue under their original names.
                                                SPAttachmentCollection attachments = item.Attachments;
                                                if (attachments.Count != 0)
                                                {
                                                    foreach (string name1 in attachments)
                                                    {
                                                        SPFile srcFile = item.ParentList.ParentWeb.GetFile(item.Attachments.UrlPrefix + name1);
                                                        byte[] fileContent = srcFile.OpenBinary();
                                                        currentitem.Attachments.Add(name1, fileContent);
                                                    }
                                                }
                                                try
                                                {
                                                    foreach (SPField field1 in srcList.Fields)
                                                    {
                                                        StringWriter swriter1 = new StringWriter();

                                                        DataTable dtMergeList = new DataTable("MergeLists");
                                                        dtMergeList.Columns.Add("SrcList");
                                                        dtMergeList.Columns.Add("DestList");
                                                        dtMergeList.Columns.Add("fldName");

                                                        DataRow drList1 = dtMergeList.NewRow();
                                                        drList1["SrcList"] = srcList.Title;
                                                        drList1["DestList"] = destList.Title;
                                                        drList1["fldName"] = field1.Title;

                                                        dtMergeList.Rows.Add(drList1);

                                                        dtMergeList.WriteXml(swriter1);
                                                        Definition = swriter1.ToString();
                                                        try
                                                        {
                                                            string fieldCol = field1.GetFieldValueAsText(item[field1.InternalName]);
                                                            FieldDisplayName = field1.Title;
                                                            // Ordinary column copy for issues, under the same
                                                            // filter as the generic branch.
                                                            if (!field1.Hidden && !field1.EnforceUniqueValues && field1.InternalName != "ID" &&
                                                                field1.InternalName.ToLower() != "attachments" && !field1.ReadOnlyField && destList.Fields.ContainsField(field1.Title) && !destmappedColumns.Contains(field1.Title))
                                                            {
                                                                FieldValue = fieldCol;
                                                                if (fieldCol != "")
                                                                {
                                                                    if (field1.Type != SPFieldType.Invalid && field1.Type != SPFieldType.Computed && field1.Type != SPFieldType.User)
                                                                    {
                                                                        currentitem[field1.InternalName] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                    }
                                                                    else
                                                                    {
                                                                        if (field1.TypeAsString == "BusinessData")
                                                                        {
                                                                            SPBusinessDataField businessDataField = (SPBusinessDataField)field1;
                                                                            currentitem[businessDataField.RelatedField] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                            currentitem[field1.InternalName] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                            string[] secondaryFields = businessDataField.GetSecondaryFieldsNames();
                                                                            if (secondaryFields.Length != 0)
                                                                            {
                                                                                foreach (string fieldName1 in secondaryFields)
                                                                                {
                                                                                    fieldCol = field1.GetFieldValueAsText(item[field1.Title + ": " + fieldName1]);
                                                                                    currentitem[field1.Title + ": " + fieldName1] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                                }
                                                                            }
                                                                        }
                                                                        if (field1.TypeAsString == "RelatedItems" && srcsiteId == destsite.ID)
                                                                        {
                                                                            RelatedItemsField rf = (RelatedItemsField)field1;
                                                                            currentitem[field1.InternalName] = rf.GetFieldValue(item[rf.Title].ToString());
                                                                        }
                                                                        if (field1.Type == SPFieldType.User)
                                                                        {
                                                                            currentitem[field1.InternalName] = ConvertValueToFieldType(field1, fieldCol, item);
                                                                        }
                                                                        if (field1.InternalName == "ContentType")
                                                                        {
                                                                            currentitem["ContentTypeId"] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                        }
                                                                        if (field1.TypeAsString == "TaxonomyFieldType")
                                                                        {
                                                                            destWeb.AllowUnsafeUpdates = true;
                                                                            TaxonomyField taxField = (TaxonomyField)destSPlist.Fields[field1.Title];
                                                                            TaxonomySession session = new TaxonomySession(destsite);
                                                                            TermStore termStore = session.TermStores[taxField.SspId];
                                                                            TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                            TermCollection termValues = termSet.GetTerms(fieldCol, true);
                                                                            taxField.SetFieldValue(currentitem, termValues[0]);
                                                                        }
                                                                        if (field1.TypeAsString == "TaxonomyFieldTypeMulti")
                                                                        {
                                                                            destWeb.AllowUnsafeUpdates = true;
                                                                            TaxonomyField taxField = (TaxonomyField)destSPlist.Fields[field1.Title];
                                                                            TaxonomySession session = new TaxonomySession(destsite);
                                                                            TermStore termStore = session.TermStores[taxField.SspId];
                                                                            TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                            List<Term> terms = new List<Term>();
                                                                            string[] _fieldValues = FieldValue.Split(';');
                                                                            foreach (string termValue in _fieldValues)
                                                                            {
                                                                                TermCollection termValues = termSet.GetTerms(termValue, true);
                                                                                terms.Add(termValues[0]);
                                                                            }
                                                                            taxField.SetFieldValue(currentitem, terms);
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                            // Mapped column copy for issues; the mapped target
                                                            // is looked up by its destination name at the same
                                                            // position.
                                                            if (mappingEnable && srcmappingColumns.Contains(field1.Title))
                                                            {
                                                                srcSPlist = srcWeb.Lists[srcListId];
                                                                destSPlist = destWeb.Lists[destlistId];
                                                                int num = srcmappingColumns.IndexOf(field1.Title);
                                                                SPField srcField = srcSPlist.Fields[srcmappingColumns[num]];
                                                                SPField destField = destList.Fields[destmappedColumns[num]];
                                                                fieldCol = "";
                                                                fieldCol = srcField.GetFieldValueAsText(item[srcField.InternalName]);
                                                                if (destList.Fields.ContainsField(srcField.Title))
                                                                {
                                                                    SPField fld = destList.Fields[srcField.Title];
                                                                    currentitem[destField.InternalName] = ConvertValueToFieldType(destField, fieldCol, currentitem);
                                                                }
                                                                FieldValue = fieldCol;
                                                                this.MappingValue = this.FieldValue;
                                                                if (fieldCol != "")
                                                                {
                                                                    try
                                                                    {
                                                                        if (destField.Type != SPFieldType.Invalid && destField.Type != SPFieldType.Computed && field1.Type != SPFieldType.User && destField.Type != SPFieldType.User)
                                                                        {
                                                                            currentitem[destField.InternalName] = ConvertValueToFieldType(destField, fieldCol, currentitem);
                                                                        }
                                                                        else
                                                                        {
                                                                            if (destField.TypeAsString == "BusinessData")
                                                                            {
                                                                                SPBusinessDataField businessDataField = (SPBusinessDataField)destField;
                                                                                currentitem[businessDataField.RelatedField] = ConvertValueToFieldType(destField, fieldCol, currentitem);
                                                                                currentitem[destField.InternalName] = ConvertValueToFieldType(destField, fieldCol, currentitem);
                                                                                string[] secondaryFields = businessDataField.GetSecondaryFieldsNames();
                                                                                if (secondaryFields.Length != 0)
                                                                                {
                                                                                    foreach (string fieldName1 in secondaryFields)
                                                                                    {
                                                                                        fieldCol = field1.GetFieldValueAsText(item[field1.Title + ": " + fieldName1]);
                                                                                        currentitem[field1.Title + ": " + fieldName1] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                                    }
                                                                                }
                                                                            }
                                                                            if (destField.TypeAsString == "RelatedItems" && srcsiteId == destsite.ID)
                                                                            {
                                                                                RelatedItemsField rf = (RelatedItemsField)destField;
                                                                                currentitem[destField.InternalName] = rf.GetFieldValue(item[rf.Title].ToString());
                                                                            }
                                                                            // Unlike the generic branch, either column being a
                                                                            // person column is enough for the person conversion
                                                                            // here.
                                                                            if (destField.Type == SPFieldType.User || field1.Type == SPFieldType.User)
                                                                            {
                                                                                currentitem[destField.InternalName] = ConvertValueToFieldType(srcField, fieldCol, item);
                                                                            }
                                                                            if (destField.InternalName == "ContentType")
                                                                            {
                                                                                currentitem["ContentTypeId"] = ConvertValueToFieldType(destField, fieldCol, currentitem);
                                                                            }
                                                                            if (destField.TypeAsString == "TaxonomyFieldType")
                                                                            {
                                                                                destWeb.AllowUnsafeUpdates = true;
                                                                                TaxonomyField taxField = (TaxonomyField)destField;
                                                                                TaxonomySession session = new TaxonomySession(destsite);
                                                                                TermStore termStore = session.TermStores[taxField.SspId];
                                                                                TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                                TermCollection termValues = termSet.GetTerms(fieldCol, true);
                                                                                taxField.SetFieldValue(currentitem, termValues[0]);
                                                                            }
                                                                            if (destField.TypeAsString == "TaxonomyFieldTypeMulti")
                                                                            {
                                                                                destWeb.AllowUnsafeUpdates = true;
                                                                                TaxonomyField taxField = (TaxonomyField)destField;
                                                                                TaxonomySession session = new TaxonomySession(destsite);
                                                                                TermStore termStore = session.TermStores[taxField.SspId];
                                                                                TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                                List<Term> terms = new List<Term>();
                                                                                string[] _fieldValues = FieldValue.Split(';');
                                                                                foreach (string termValue in _fieldValues)
                                                                                {
                                                                                    TermCollection termValues = termSet.GetTerms(termValue, true);
                                                                                    terms.Add(termValues[0]);
                                                                                }
                                                                                taxField.SetFieldValue(currentitem, terms);
                                                                            }
                                                                        }
                                                                    }
                                                                    catch (Exception exception2)
                                                                    {
                                                                        LoggingService.LogError("SPIOServiceError", exception2.Message + "+++++++20");

                                                                        proxy.AddActionEntry("MergeLists", Definition, currentUser,
                                                                            DateTime.UtcNow, exception2.Message, "Error");
                                                                        proxy.AddAuditObjectEntry(field1.Title, destList.Title,
                                                                            "Field", destList.DefaultViewUrl);
                                                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "",
                                                                            DateTime.UtcNow, exception2.Message, "Error");
                                                                    }
                                                                }
                                                                // Saved without a new version after each mapped
                                                                // column.
                                                                currentitem.SystemUpdate(false);
                                                            }
                                                        }
                                                        catch (Exception ex)
                                                        {
                                                            proxy.AddActionEntry("MergeLists", Definition, currentUser,
                                                                DateTime.UtcNow, ex.Message, "Error");
                                                            proxy.AddAuditObjectEntry(field1.Title, destList.Title,
                                                                "Field", destList.DefaultViewUrl);
                                                            proxy.AddAuditDetailsEntry(item.DisplayName, "", "",
                                                                DateTime.UtcNow, ex.Message, "Error");
                                                            LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++21");
                                                        }
                                                    }
                                                    // SystemFieldsUpdate receives the source and new
                                                    // issue once all columns are done.
                                                    SystemFieldsUpdate(item, currentitem);
                                                }
                                                catch (Exception ex)
                                                {
                                                    LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++22");
                                                    proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                                    proxy.AddAuditObjectEntry("", destList.Title, "Field", destList.DefaultViewUrl);
                                                    proxy.AddAuditDetailsEntry("", "", "", DateTime.UtcNow, ex.Message, "Error");
                                                }
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++23");
                                            proxy.AddActionEntry("MergeList", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                            proxy.AddAuditObjectEntry(item.DisplayName, destSPlist.Title, "ListItem", item.Url);
                                            proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                        }
                                        // Page position and success entries for the issue item.
                                        query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                                        proxy.AddActionEntry("MergeList", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                                        proxy.AddAuditObjectEntry(item.DisplayName, destSPlist.Title, "ListItem", item.Url);
                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, "Done", "Success");
                                    }
                                    catch (Exception ex)
                                    {
                                        // Failures outside the matching try are audited and the
                                        // page continues.
                                        LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++24");
                                        proxy.AddActionEntry("MergeList", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                        proxy.AddAuditObjectEntry(item.DisplayName, destSPlist.Title, "ListItem", item.Url);
                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                    }
                                    query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                                }
                            } while (query.ListItemCollectionPosition != null);
                        }
                        else if (srcList.BaseTemplate == SPListTemplateType.DiscussionBoard && destList.BaseTemplate == SPListTemplateType.DiscussionBoard)
                        {
                            SPList srcSPlist = srcWeb.Lists[srcListId];
                            SPList destSPlist = destWeb.Lists[destlistId];
                            // keyField is read once, outside any inner try; a missing refColumn
                            // throws into the method's outer catch and ends the whole merge.
                            SPField keyField = srcSPlist.Fields[refColumn];

                            // Building Definition and the existence test run outside the inner try
                            // here, so a failure in them ends the merge through the outer catch.
                            foreach (SPField fld in srcList.Fields)
                            {
                                StringWriter swriter = new StringWriter();

                                DataTable dtMergeLists = new DataTable("MergeLists");
                                dtMergeLists.Columns.Add("SrcList");
                                dtMergeLists.Columns.Add("DestList");
                                dtMergeLists.Columns.Add("fldName");

                                DataRow drList = dtMergeLists.NewRow();
                                drList["SrcList"] = srcList.Title;
                                drList["DestList"] = destList.Title;
                                drList["fldName"] = fld.Title;

                                dtMergeLists.Rows.Add(drList);

                                dtMergeLists.WriteXml(swriter);
                                Definition = swriter.ToString();

                                if (!destList.Fields.ContainsField(fld.InternalName) && !fld.Hidden && !fld.EnforceUniqueValues)
                                {
                                    try
                                    {
                                        // This branch tests mapping through mappingFieldEnable,
                                        // the instance copy of mappingEnable set at the top of the
                                        // pass.
                                        bool checkresutlt = mappingFieldEnable && srcmappingColumns.Contains(fld.Title);
                                        if (fld.Type == SPFieldType.Lookup && srcWeb.ID != destWeb.ID)
                                        {
                                            SPFieldLookup spFieldLkp = fld as SPFieldLookup;
                                            SPList targetList = srcWeb.Lists[new Guid(spFieldLkp.LookupList)];
                                            var existLukList = from lukupList in destWeb.Lists.Cast<SPList>().Where(list => list.BaseType == targetList.BaseType && list.Title == targetList.Title)
                                                               select new { lookuptitle = lukupList.Title };
                                            if (existLukList.ToList().Count != 0 || lookuplistCreation)
                                            {
                                                if (existLukList.ToList().Count == 0)
                                                {
                                                    destWeb.Lists.Add(targetList.Title, targetList.Description, targetList.BaseTemplate);
                                                    destWeb.Update();
                                                }
                                                SPList srcLookupList = srcWeb.Lists[targetList.Title];
                                                SPField keyField1 = srcLookupList.Fields.GetField(spFieldLkp.LookupField);
                                                List<string> srclistnames = new List<string>();
                                                srclistnames.Add(targetList.Title);
                                                if (!listsInMerge.Contains(targetList.ID))
                                                {
                                                    MergingLists(siteId, srcsiteids, destwebId, srcWebids, currentUser, targetList.Title, srclistnames, queryGen,
                                                        mappingEnable, fullSrcColumns, destmappingColumn, versioningIndex, lookuplistCreation, refColumn);
                                                }
                                                srcLookupList = destWeb.Lists.TryGetList(targetList.Title);
                                                SPFieldLookup fldLook = (SPFieldLookup)srcList.Fields[fld.Title];
                                                string fldnewname = destList.Fields.AddLookup(fld.Title, srcLookupList.ID, fld.Required);
                                                SPFieldLookup fldNewLookup = (SPFieldLookup)destList.Fields.GetFieldByInternalName(fldnewname);
                                                fldNewLookup.Title = fld.Title;
                                                fldNewLookup.AllowMultipleValues = fldLook.AllowMultipleValues;
                                                fldNewLookup.LookupWebId = destWeb.ID;
                                                fldNewLookup.LookupField = srcLookupList.Fields[keyField1.Title].InternalName;
                                                fldNewLookup.StaticName = fld.StaticName;
                                                fldNewLookup.Update();
                                                SPView view = destList.DefaultView;
                                                view.ViewFields.Add(destList.Fields.GetField(fldnewname));
                                                destWeb.Update();
                                                List<string> dependLkpList = fldLook.GetDependentLookupInternalNames();
                                                foreach (string dependfldnames in dependLkpList)
                                                {
                                                    SPField depfld = srcList.Fields.GetFieldByInternalName(dependfldnames);
                                                    SPFieldLookup deplkpfld = (SPFieldLookup)depfld;
                                                    string depstr = destList.Fields.AddDependentLookup(deplkpfld.Title, fldNewLookup.Id);
                                                    SPFieldLookup deplkpnewfld = destList.Fields.GetFieldByInternalName(depstr) as SPFieldLookup;
                                                    deplkpnewfld.LookupWebId = destWeb.ID;
                                                    deplkpnewfld.LookupField = srcLookupList.Fields.GetField(deplkpfld.LookupField).InternalName;
                                                    deplkpnewfld.Update();
                                                    view.ViewFields.Add(destList.Fields.GetField(depstr));
                                                    destWeb.Update();
                                                }
                                                view.Update();
                                            }
                                        }
                                        else if (fld.TypeAsString == "TaxonomyFieldType" || fld.TypeAsString == "TaxonomyFieldTypeMulti")
                                        {
                                            if (srcsite.ID != destsite.ID)
                                            {
                                                TaxonomyField taxfield = (TaxonomyField)fld;
                                                TaxonomySession srcSession = new TaxonomySession(srcsite);
                                                TaxonomySession destSession = new TaxonomySession(destsite);
                                                TermStore termStoreSrc = srcSession.TermStores[0];
                                                TermStore termStoreDest = destSession.TermStores[0];
                                                try
                                                {
                                                    termStoreDest.AddTermStoreAdministrator(destWeb.CurrentUser.LoginName);
                                                }
                                                catch (Exception ex)
                                                {
                                                    LoggingService.LogError("SPIOServiceError", "Cannot add permissions for the user " + destWeb.CurrentUser.LoginName + " due to " + ex.Message);
                                                }
                                                var lstGroups = from taxgrup in termStoreDest.Groups.Cast<Group>().Where(grp => grp.Name == taxfield.Group)
                                                                select taxgrup.Name;
                                                Guid newGuid = Guid.NewGuid();
                                                if (lstGroups.ToList().Count == 0)
                                                {
                                                    Group newGroup = termStoreDest.CreateGroup(taxfield.Group);
                                                    TermSet termSet = termStoreSrc.GetTermSet(taxfield.TermSetId);
                                                    newGroup.CreateTermSet(termSet.Name, newGuid);
                                                    TermSet termSetDest = termStoreDest.GetTermSet(newGuid);
                                                    int termLangaugeId = termStoreDest.DefaultLanguage;
                                                    foreach (Term term in termSet.GetAllTerms())
                                                    {
                                                        termSetDest.CreateTerm(term.Name, termLangaugeId);
                                                    }
                                                    termStoreDest.CommitAll();
                                                    if (!checkresutlt)
                                                    {
                                                        TaxonomyField taxonomyField = (TaxonomyField)destList.Fields.CreateNewField(fld.TypeAsString, fld.Title);
                                                        taxonomyField.SspId = termStoreDest.Id;
                                                        taxonomyField.Group = newGroup.Name;
                                                        taxonomyField.TermSetId = termSetDest.Id;
                                                        taxonomyField.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                        taxonomyField.Title = fld.Title;
                                                        destList.Fields.Add(taxonomyField);
                                                        destList.Update();
                                                    }
                                                }
                                                else
                                                {
                                                    if (!checkresutlt)
                                                    {
                                                        TermSet termSet = termStoreSrc.GetTermSet(taxfield.TermSetId);
                                                        TermSet termSetDest = null;
                                                        Group group = termStoreDest.Groups.Cast<Group>().Where(grp => grp.Name == taxfield.Group).ToList()[0];
                                                        var lstTermsets = group.TermSets.Cast<TermSet>().Where(existingSet => existingSet.Name == termSet.Name);
                                                        if (lstTermsets.ToList().Count == 0)
                                                        {
                                                            newGuid = Guid.NewGuid();
                                                            group.CreateTermSet(termSet.Name, newGuid);
                                                            termSetDest = termStoreDest.GetTermSet(newGuid);
                                                            int termLangaugeId = termStoreDest.DefaultLanguage;
                                                            foreach (Term term in termSet.GetAllTerms())
                                                            {
                                                                termSetDest.CreateTerm(term.Name, termLangaugeId);
                                                            }
                                                            termStoreDest.CommitAll();
                                                        }
                                                        else
                                                        {
                                                            termSetDest = lstTermsets.ToList()[0];
                                                        }
                                                        TaxonomyField taxonomyField = (TaxonomyField)destList.Fields.CreateNewField(fld.TypeAsString, fld.Title);
                                                        taxonomyField.SspId = termStoreDest.Id;
                                                        taxonomyField.Group = taxfield.Group;
                                                        taxonomyField.TermSetId = termSetDest.Id;
                                                        taxonomyField.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                        taxonomyField.Title = fld.Title;
                                                        destList.Fields.Add(taxonomyField);
                                                        destList.Update();
                                                    }
                                                }
                                                SPView view = destList.DefaultView;
                                                view.ViewFields.Add(fld.Title);
                                                view.Update();
                                                destList.Update();
                                            }
                                            else
                                            {
                                                if (!checkresutlt)
                                                {
                                                    destList.Fields.AddFieldAsXml(fld.SchemaXml, true, SPAddFieldOptions.Default);
                                                }
                                            }
                                        }
                                        else
                                        {
                                            if (!checkresutlt)
                                            {
                                                destList.Fields.AddFieldAsXml(fld.SchemaXml, true, SPAddFieldOptions.Default);
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        // A column that cannot be created is audited against the
                                        // destination board.
                                        LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++26");
                                        proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                        proxy.AddAuditObjectEntry(fld.Title, destSPlist.Title, "Field", destSPlist.DefaultViewUrl);
                                        proxy.AddAuditDetailsEntry(fld.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                    }
                                }
                            }
                            // Fields restored before topics are read.
                            restoreListFields();
                            SPQuery query = new SPQuery();
                            query.ViewAttributes = "Scope=\"RecursiveAll\"";
                            query.RowLimit = 1000;
                            if (filterQuery != "")
                            {
                                query.Query = filterQuery;
                            }
                            do
                            {
                                SPListItemCollection items = srcList.GetItems(query);
                                foreach (SPListItem item in items)
                                {
                                    StringWriter swriter = new StringWriter();

                                    DataTable dtMergeLists = new DataTable("MergeLists");
                                    dtMergeLists.Columns.Add("SrcList");
                                    dtMergeLists.Columns.Add("DestList");
                                    dtMergeLists.Columns.Add("ItemName");

                                    DataRow drList = dtMergeLists.NewRow();
                                    drList["SrcList"] = srcList.Title;
                                    drList["DestList"] = destList.Title;
                                    drList["ItemName"] = item.DisplayName;

                                    dtMergeLists.Rows.Add(drList);

                                    dtMergeLists.WriteXml(swriter);
                                    Definition = swriter.ToString();

                                    try
                                    {
                                        // Only items with a Folder, the topics, are copied;
                                        // replies skip this block yet still receive success
                                        // entries below.
                                        if (item.Folder != null)
                                        {
                                            try
                                            {
                                                // The topic's key value and Title are matched
                                                // against the destination board in the same way as
                                                // ordinary lists.
                                                string keyFieldValue = keyField.GetFieldValueAsText(item[keyField.InternalName]);

                                                SPQuery kQuery = new SPQuery();
                                                kQuery.ViewAttributes = "Scope=\"RecursiveAll\"";
                                                kQuery.RowLimit = 100;
                                                string keyQueryStr = string.Format("<Where><And><Eq><FieldRef Name='{0}'/><Value Type='Text'>{1}</Value></Eq>", "Title", SecurityElement.Escape(item.Title));
                                                string keyQueryStr1 = string.Format("<Eq><FieldRef Name='{0}'/><Value Type='{1}'>{2}</Value></Eq></And></Where>", keyField.InternalName, keyField.TypeAsString, SecurityElement.Escape(keyFieldValue));
                                                kQuery.Query = keyQueryStr + keyQueryStr1;
                                                SPListItemCollection kListItemCollection = destList.GetItems(kQuery);
                                                // Existing topics are versioned only with
                                                // versioningIndex 1; otherwise a new topic is
                                                // created, and its replies are copied under it.
                                                if (kListItemCollection.Count != 0 && versioningIndex == 1)
                                                {
                                                    foreach (SPListItem kListItem in kListItemCollection)
                                                    {
                                                        CurrentVersionAdder(item, kListItem);
                                                    }
                                                }
                                                else
                                                {
                                                    // CreateNewDiscussion makes the topic folder from
                                                    // the source Subject; a missing Subject throws and
                                                    // the topic is audited as failed.
                                                    SPListItem currentitem = SPUtility.CreateNewDiscussion(destList, item["Subject"].ToString());
                                                    // Here moderation is checked before
                                                    // MovingItemsWithVersions, the reverse of the
                                                    // generic branch.
                                                    SPModerationInformation moderationInformation = currentitem.ModerationInformation;
                                                    if (moderationInformation != null)
                                                    {
                                                        SPModerationStatusType status = moderationInformation.Status;
                                                        if (status == SPModerationStatusType.Approved)
                                                        {
                                                            moderationInformation.Status = SPModerationStatusType.Pending;
                                                            currentitem.UpdateOverwriteVersion();
                                                        }
                                                    }
                                                    this.MovingItemsWithVersions(item, currentitem);
                                                    // Topic attachments are copied by reading each file
                                                    // under the attachment URL prefix.
                                                    SPAttachmentCollection attachments = item.Attachments;
                                                    if (attachments.Count != 0)
                                                    {
                                                        foreach (string name1 in attachments)
                                                        {
                                                            SPFile srcFile = item.ParentList.ParentWeb.GetFile(item.Attachments.UrlPrefix + name1);
                                                            byte[] fileContent = srcFile.OpenBinary();
                                                            currentitem.Attachments.Add(name1, fileContent);
                                                        }
                                                    }
                                                    // FieldsUpdate copies the topic's column values; the
                                                    // mapping path is not used for boards.
                                                    FieldsUpdate(item, currentitem);
                                                    SPQuery replyQuery = new SPQuery();
                                                    replyQuery.ViewAttributes = "Scope=\"RecursiveAll\"";
                                                    replyQuery.RowLimit = 100;
                                                    // Scoping the query to the topic folder returns only
                                                    // that topic's replies, read in pages of 100 rows.
                                                    replyQuery.Folder = item.Folder;
                                                    SPListItemCollection replies;
                                                    do
                                                    {
                                                    // Replies are read from the source board in pages,
                                                    // each limited to the topic folder.
                                                    replies = srcSPlist.GetItems(replyQuery);
                                                    foreach (SPListItem reply in replies)
                                                    {
                                                        // Each reply is created under the new topic and
                                                        // given the source body, author, editor and dates;
                                                        // SystemUpdate(false) keeps those values instead of
                                                        // stamping new ones.
                                                        SPListItem newReply = SPUtility.CreateNewDiscussionReply(currentitem);
                                                        newReply[SPBuiltInFieldId.Body] = reply[SPBuiltInFieldId.Body];
                                                        newReply[SPBuiltInFieldId.Author] = reply[SPBuiltInFieldId.Author];
                                                        newReply[SPBuiltInFieldId.Editor] = reply[SPBuiltInFieldId.Editor];
                                                        newReply[SPBuiltInFieldId.Created] = reply[SPBuiltInFieldId.Created];
                                                        newReply[SPBuiltInFieldId.DiscussionLastUpdated] = reply[SPBuiltInFieldId.DiscussionLastUpdated];
                                                        newReply[SPBuiltInFieldId.Modified] = reply[SPBuiltInFieldId.Modified];
                                                        newReply.SystemUpdate(false);
                                                    }
                                                    // The reply page position drives the inner loop,
                                                    // separately from the topic paging.
                                                    replyQuery.ListItemCollectionPosition = replies.ListItemCollectionPosition;
                                                    } while (replyQuery.ListItemCollectionPosition != null);
                                                    // DiscussionLastUpdated is written onto the topic
                                                    // only after all replies exist, so it ends with the
                                                    // source topic's value; the topic is then saved
                                                    // without a new version.
                                                    currentitem[SPBuiltInFieldId.DiscussionLastUpdated] = item[SPBuiltInFieldId.DiscussionLastUpdated];
                                                    currentitem.SystemUpdate(false);
                                                    SystemFieldsUpdate(item, currentitem);
                                                }
                                            }
                                            catch (Exception ex)
                                            {
                                                // A failure in matching or copying a topic is
                                                // audited, and success entries follow below.
                                                LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++27");
                                                proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                                proxy.AddAuditObjectEntry(item.DisplayName, destSPlist.Title, "Listitem", item.Url);
                                                proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                            }
                                        }
                                        proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                                        proxy.AddAuditObjectEntry(item.DisplayName, destSPlist.Title, "Listitem", item.Url);
                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, "Done", "Success");
                                    }
                                    catch (Exception ex)
                                    {
                                        // Failures outside the topic try, such as building
                                        // Definition, are audited here.
                                        LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++28");
                                        proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                        proxy.AddAuditObjectEntry(item.DisplayName, destSPlist.Title, "Listitem", item.Url);
                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                    }
                                    query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                                }
                            } while (query.ListItemCollectionPosition != null);
                        }
                        else if (srcList.BaseType == SPBaseType.Survey && destList.BaseType == SPBaseType.Survey)
                        {
                            foreach (SPField fld in srcList.Fields)
                            {
                                StringWriter swriter = new StringWriter();

                                DataTable dtMergeLists = new DataTable("MergeLists");
                                dtMergeLists.Columns.Add("SrcList");
                                dtMergeLists.Columns.Add("DestList");
                                dtMergeLists.Columns.Add("fldName");

                                DataRow drList = dtMergeLists.NewRow();
                                drList["SrcList"] = srcList.Title;
                                drList["DestList"] = destList.Title;
                                drList["fldName"] = fld.Title;

                                dtMergeLists.Rows.Add(drList);

                                dtMergeLists.WriteXml(swriter);
                                Definition = swriter.ToString();
                                // Read-only columns are skipped here too, besides hidden and
                                // unique-only ones.
                                if (!destList.Fields.ContainsField(fld.InternalName) && !fld.Hidden && !fld.EnforceUniqueValues && !fld.ReadOnlyField)
                                {
                                    try
                                    {
                                        // This branch tests the column against the instance field
                                        // srcmappedColumns.
                                        bool checkresutlt = mappingEnable && srcmappedColumns.Contains(fld.Title);
                                        if (fld.Type == SPFieldType.Lookup && srcWeb.ID != destWeb.ID)
                                        {
                                            SPFieldLookup spFieldLkp = fld as SPFieldLookup;
                                            SPList targetList = srcWeb.Lists[new Guid(spFieldLkp.LookupList)];
                                            var existLukList = from lukupList in destWeb.Lists.Cast<SPList>().Where(list => list.BaseType == targetList.BaseType && list.Title == targetList.Title)
                                                               select new { lookuptitle = lukupList.Title };
                                            if (existLukList.ToList().Count != 0 || lookuplistCreation)
                                            {
                                                if (existLukList.ToList().Count == 0)
                                                {
                                                    destWeb.Lists.Add(targetList.Title, targetList.Description, targetList.BaseTemplate);
                                                    destWeb.Update();
                                                }
                                                SPList srcLookupList = srcWeb.Lists[targetList.Title];
                                                SPField keyField1 = srcLookupList.Fields.GetField(spFieldLkp.LookupField);
                                                List<string> srclistnames = new List<string>();
                                                srclistnames.Add(targetList.Title);
                                                if (!listsInMerge.Contains(targetList.ID))
                                                {
                                                    MergingLists(siteId, srcsiteids, destwebId, srcWebids, currentUser, targetList.Title, srclistnames, queryGen,
                                                        mappingEnable, fullSrcColumns, destmappingColumn, versioningIndex, lookuplistCreation, refColumn);
                                                }
                                                srcLookupList = destWeb.Lists.TryGetList(targetList.Title);
                                                SPFieldLookup fldLook = (SPFieldLookup)srcList.Fields[fld.Title];
                                                string fldnewname = destList.Fields.AddLookup(fld.Title, srcLookupList.ID, fld.Required);
                                                SPFieldLookup fldNewLookup = (SPFieldLookup)destList.Fields.GetFieldByInternalName(fldnewname);
                                                fldNewLookup.Title = fld.Title;
                                                fldNewLookup.AllowMultipleValues = fldLook.AllowMultipleValues;
                                                fldNewLookup.LookupWebId = destWeb.ID;
                                                fldNewLookup.LookupField = srcLookupList.Fields[keyField1.Title].InternalName;
                                                fldNewLookup.StaticName = fld.StaticName;
                                                fldNewLookup.Update();
                                                SPView view = destList.DefaultView;
                                                view.ViewFields.Add(destList.Fields.GetField(fldnewname));
                                                destWeb.Update();
                                                List<string> dependLkpList = fldLook.GetDependentLookupInternalNames();
                                                foreach (string dependfldnames in dependLkpList)
                                                {
                                                    SPField depfld = srcList.Fields.GetFieldByInternalName(dependfldnames);
                                                    SPFieldLookup deplkpfld = (SPFieldLookup)depfld;
                                                    string depstr = destList.Fields.AddDependentLookup(deplkpfld.Title, fldNewLookup.Id);
                                                    SPFieldLookup deplkpnewfld = destList.Fields.GetFieldByInternalName(depstr) as SPFieldLookup;
                                                    deplkpnewfld.LookupWebId = destWeb.ID;
                                                    deplkpnewfld.LookupField = srcLookupList.Fields.GetField(deplkpfld.LookupField).InternalName;
                                                    deplkpnewfld.Update();
                                                    view.ViewFields.Add(destList.Fields.GetField(depstr));
                                                    destWeb.Update();
                                                }
                                                view.Update();
                                            }
                                        }
                                        else if (fld.TypeAsString == "TaxonomyFieldType" || fld.TypeAsString == "TaxonomyFieldTypeMulti")
                                        {
                                            if (srcsite.ID != destsite.ID)
                                            {
                                                TaxonomyField taxfield = (TaxonomyField)fld;
                                                TaxonomySession srcSession = new TaxonomySession(srcsite);
                                                TaxonomySession destSession = new TaxonomySession(destsite);
                                                TermStore termStoreSrc = srcSession.TermStores[0];
                                                TermStore termStoreDest = destSession.TermStores[0];
                                                try
                                                {
                                                    termStoreDest.AddTermStoreAdministrator(destWeb.CurrentUser.LoginName);
                                                }
                                                catch (Exception ex)
                                                {
                                                    LoggingService.LogError("SPIOServiceError", "Cannot add permissions for the user " + destWeb.CurrentUser.LoginName + " due to " + ex.Message);
                                                }
                                                var lstGroups = from taxgrup in termStoreDest.Groups.Cast<Group>().Where(grp => grp.Name == taxfield.Group)
                                                                select taxgrup.Name;
                                                Guid newGuid = Guid.NewGuid();
                                                if (lstGroups.ToList().Count == 0)
                                                {
                                                    Group newGroup = termStoreDest.CreateGroup(taxfield.Group);
                                                    TermSet termSet = termStoreSrc.GetTermSet(taxfield.TermSetId);
                                                    newGroup.CreateTermSet(termSet.Name, newGuid);
                                                    TermSet termSetDest = termStoreDest.GetTermSet(newGuid);
                                                    int termLangaugeId = termStoreDest.DefaultLanguage;
                                                    foreach (Term term in termSet.GetAllTerms())
                                                    {
                                                        termSetDest.CreateTerm(term.Name, termLangaugeId);
                                                    }
                                                    termStoreDest.CommitAll();
                                                    if (!checkresutlt)
                                                    {
                                                        TaxonomyField taxonomyField = (TaxonomyField)destList.Fields.CreateNewField(fld.TypeAsString, fld.Title);
                                                        taxonomyField.SspId = termStoreDest.Id;
                                                        taxonomyField.Group = newGroup.Name;
                                                        taxonomyField.TermSetId = termSetDest.Id;
                                                        taxonomyField.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                        taxonomyField.Title = fld.Title;
                                                        destList.Fields.Add(taxonomyField);
                                                        destList.Update();
                                                    }
                                                }
                                                else
                                                {
                                                    if (!checkresutlt)
                                                    {
                                                        TermSet termSet = termStoreSrc.GetTermSet(taxfield.TermSetId);
                                                        TermSet termSetDest = null;
                                                        Group group = termStoreDest.Groups.Cast<Group>().Where(grp => grp.Name == taxfield.Group).ToList()[0];
                                                        var lstTermsets = group.TermSets.Cast<TermSet>().Where(existingSet => existingSet.Name == termSet.Name);
                                                        if (lstTermsets.ToList().Count == 0)
                                                        {
                                                            newGuid = Guid.NewGuid();
                                                            group.CreateTermSet(termSet.Name, newGuid);
                                                            termSetDest = termStoreDest.GetTermSet(newGuid);
                                                            int termLangaugeId = termStoreDest.DefaultLanguage;
                                                            foreach (Term term in termSet.GetAllTerms())
                                                            {
                                                                termSetDest.CreateTerm(term.Name, termLangaugeId);
                                                            }
                                                            termStoreDest.CommitAll();
                                                        }
                                                        else
                                                        {
                                                            termSetDest = lstTermsets.ToList()[0];
                                                        }
                                                        TaxonomyField taxonomyField = (TaxonomyField)destList.Fields.CreateNewField(fld.TypeAsString, fld.Title);
                                                        taxonomyField.SspId = termStoreDest.Id;
                                                        taxonomyField.Group = taxfield.Group;
                                                        taxonomyField.TermSetId = termSetDest.Id;
                                                        taxonomyField.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                        taxonomyField.Title = fld.Title;
                                                        destList.Fields.Add(taxonomyField);
                                                        destList.Update();
                                                    }
                                                }
                                                SPView view = destList.DefaultView;
                                                view.ViewFields.Add(fld.Title);
                                                view.Update();
                                                destList.Update();
                                            }
                                            else
                                            {
                                                if (!checkresutlt)
                                                {
                                                    destList.Fields.AddFieldAsXml(fld.SchemaXml, true, SPAddFieldOptions.Default);
                                                }
                                            }
                                        }
                                        else
                                        {
                                            if (!checkresutlt)
                                            {
                                                destList.Fields.AddFieldAsXml(fld.SchemaXml, true, SPAddFieldOptions.Default);
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++30");
                                        proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                        proxy.AddAuditObjectEntry(fld.Title, destList.Title, "Field", destList.DefaultViewUrl);
                                        proxy.AddAuditDetailsEntry(fld.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                    }
                                }
                            }
                            // AllowMultiResponses lets the destination hold more than one response
                            // per user, since the copy adds responses as new items.
                            destList.AllowMultiResponses = true;
                            destList.Update();
                            restoreListFields();
                            SPQuery query = new SPQuery();
                            query.ViewAttributes = "Scope=\"RecursiveAll\"";
                            query.RowLimit = 1000;
                            if (filterQuery != "")
                            {
                                query.Query = filterQuery;
                            }
                            do
                            {
                                SPListItemCollection items = srcList.GetItems(query);
                                // The key column is read by title per page, outside the per-item
                                // try; if it is missing, the throw ends the merge through the
                                // outer catch.
                                SPField keyField = srcList.Fields[refColumn];
                                try
                                {
                                    foreach (SPListItem item in items)
                                    {
                                        StringWriter swriter = new StringWriter();

                                        DataTable dtMergeLists = new DataTable("MergeLists");
                                        dtMergeLists.Columns.Add("SrcList");
                                        dtMergeLists.Columns.Add("DestList");
                                        dtMergeLists.Columns.Add("ItemName");

                                        DataRow drList = dtMergeLists.NewRow();
                                        drList["SrcList"] = srcList.Title;
                                        drList["DestList"] = destList.Title;
                                        drList["ItemName"] = item.DisplayName;

                                        dtMergeLists.Rows.Add(drList);

                                        dtMergeLists.WriteXml(swriter);
                                        Definition = swriter.ToString();
                                        try
                                        {
                                            string keyFieldValue = keyField.GetFieldValueAsText(item[keyField.InternalName]);

                                            SPQuery kQuery = new SPQuery();
                                            kQuery.ViewAttributes = "Scope=\"RecursiveAll\"";
                                            kQuery.RowLimit = 100;
                                            // Responses are matched on the key column alone, not
                                            // on Title.
                                            string keyQueryStr1 = string.Format("<Where><Eq><FieldRef Name='{0}'/><Value Type='{1}'>{2}</Value></Eq></Where>", keyField.InternalName, keyField.TypeAsString, SecurityElement.Escape(keyFieldValue));
                                            kQuery.Query = keyQueryStr1;
                                            SPListItemCollection kListItemCollection = destList.GetItems(kQuery);
                                            // IDs are collected first and the items fetched and
                                            // recycled afterwards, so the result collection is not
                                            // changed while it is being enumerated.
                                            List<int> deleteIds = new List<int>();
                                            // Matches are removed only when versioningIndex is 0;
                                            // in every case a new response is added afterwards.
                                            if (kListItemCollection.Count != 0 && versioningIndex == 0)
                                            {
                                                foreach (SPListItem kListItem in kListItemCollection)
                                                {
                                                    deleteIds.Add(kListItem.ID);
                                                }
                                                foreach (int deleteId in deleteIds)
                                                {
                                                    SPListItem oldItem = destList.GetItemById(deleteId);
                                                    oldItem.Recycle();
                                                    destList.Update();
                                                }
                                            }
                                            // Items.Add creates the new response, which is then
                                            // moderated and filled column by column.
                                            SPListItem currentitem = destList.Items.Add();
                                            SPModerationInformation moderationInformation = currentitem.ModerationInformation;
                                            if (moderationInformation != null)
                                            {
                                                SPModerationStatusType status = moderationInformation.Status;
                                                if (status == SPModerationStatusType.Approved)
                                                {
                                                    moderationInformation.Status = SPModerationStatusType.Pending;
                                                    currentitem.UpdateOverwriteVersion();
                                                }
                                            }
                                            // No mapping here: every visible, writable column with
                                            // a same-titled destination column is copied.
                                            foreach (SPField field1 in srcList.Fields)
                                            {
                                                if (!field1.Hidden && !field1.EnforceUniqueValues && field1.InternalName != "ID" &&
                                                    field1.InternalName.ToLower() != "attachments" && !field1.ReadOnlyField && destList.Fields.ContainsField(field1.Title))
                                                {
                                                    string fieldCol = string.Empty;
                                                    FieldDisplayName = field1.Title;
                                                    fieldCol = field1.GetFieldValueAsText(item[field1.InternalName]);
                                                    FieldValue = fieldCol;
                                                    if (fieldCol != "")
                                                    {
                                                        if (field1.Type != SPFieldType.Invalid && field1.Type != SPFieldType.Computed && field1.Type != SPFieldType.User)
                                                        {
                                                            currentitem[field1.InternalName] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                        }
                                                        else
                                                        {
                                                            if (field1.TypeAsString == "BusinessData")
                                                            {
                                                                SPBusinessDataField businessDataField = (SPBusinessDataField)field1;
                                                                currentitem[businessDataField.RelatedField] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                currentitem[field1.InternalName] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                string[] secondaryFields = businessDataField.GetSecondaryFieldsNames();
                                                                if (secondaryFields.Length != 0)
                                                                {
                                                                    foreach (string fieldName1 in secondaryFields)
                                                                    {
                                                                        fieldCol = field1.GetFieldValueAsText(item[field1.Title + ": " + fieldName1]);
                                                                        currentitem[field1.Title + ": " + fieldName1] = ConvertValueToFieldType(field1, fieldCol, currentitem);
                                                                    }
                                                                }
                                                            }
                                                            if (field1.TypeAsString == "RelatedItems" && srcsiteId == destsite.ID)
                                                            {
                                                                RelatedItemsField rf = (RelatedItemsField)field1;
                                                                currentitem[field1.InternalName] = rf.GetFieldValue(item[rf.Title].ToString());
                                                            }
                                                            if (field1.Type == SPFieldType.User)
                                                            {
                                                                currentitem[field1.InternalName] = ConvertValueToFieldType(field1, fieldCol, item);
                                                            }
                                                            if (field1.TypeAsString == "TaxonomyFieldType")
                                                            {
                                                                destWeb.AllowUnsafeUpdates = true;
                                                                TaxonomyField taxField = (TaxonomyField)destList.Fields[field1.Title];
                                                                TaxonomySession session = new TaxonomySession(destsite);
                                                                TermStore termStore = session.TermStores[taxField.SspId];
                                                                TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                TermCollection termValues = termSet.GetTerms(fieldCol, true);
                                                                taxField.SetFieldValue(currentitem, termValues[0]);
                                                            }
                                                            if (field1.TypeAsString == "TaxonomyFieldTypeMulti")
                                                            {
                                                                destWeb.AllowUnsafeUpdates = true;
                                                                TaxonomyField taxField = (TaxonomyField)destList.Fields[field1.Title];
                                                                TaxonomySession session = new TaxonomySession(destsite);
                                                                TermStore termStore = session.TermStores[taxField.SspId];
                                                                TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                List<Term> terms = new List<Term>();
                                                                string[] _fieldValues = FieldValue.Split(';');
                                                                foreach (string termValue in _fieldValues)
                                                                {
                                                                    TermCollection termValues = termSet.GetTerms(termValue, true);
                                                                    terms.Add(termValues[0]);
                                                                }
                                                                taxField.SetFieldValue(currentitem, terms);
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                            // The response is saved without a new version, then
                                            // SystemFieldsUpdate receives both items.
                                            currentitem.SystemUpdate(false);
                                            SystemFieldsUpdate(item, currentitem);
                                            query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                                            proxy.AddActionEntry("MergeList", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                                            proxy.AddAuditObjectEntry(item.DisplayName, destList.Title, "ListItem", item.Url);
                                            proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, "Done", "Success");
                                        }
                                        catch (Exception ex)
                                        {
                                            // A failure on one response is audited and the loop
                                            // moves to the next.
                                            LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++31");
                                            proxy.AddActionEntry("MergeList", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                            proxy.AddAuditObjectEntry(item.DisplayName, destList.Title, "ListItem", item.Url);
                                            proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                        }
                                        query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // Failures that escape the per-item loop are audited against
                                    // the destination list and the page loop tests the last
                                    // position set.
                                    LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++32");
                                    proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                    proxy.AddAuditObjectEntry("", destList.Title, "Field", destList.DefaultViewUrl);
                                    proxy.AddAuditDetailsEntry("", "", "", DateTime.UtcNow, ex.Message, "Error");
                                }
                            } while (query.ListItemCollectionPosition != null);
                        }
                        else if (srcList.BaseTemplate == SPListTemplateType.Events && destList.BaseTemplate == SPListTemplateType.Events)
                        {
                            // The whole column pass sits in one try; a failure outside the
                            // per-column try stops the pass, but the item copy still runs.
                            try
                            {
                                foreach (SPField fld in srcList.Fields)
                                {
                                    StringWriter swriter = new StringWriter();

                                    DataTable dtMergeLists = new DataTable("MergeLists");
                                    dtMergeLists.Columns.Add("SrcList");
                                    dtMergeLists.Columns.Add("DestList");
                                    dtMergeLists.Columns.Add("fldName");

                                    DataRow drList = dtMergeLists.NewRow();
                                    drList["SrcList"] = srcList.Title;
                                    drList["DestList"] = destList.Title;
                                    drList["fldName"] = fld.Title;

                                    dtMergeLists.Rows.Add(drList);

                                    dtMergeLists.WriteXml(swriter);
                                    Definition = swriter.ToString();
                                    if (!destList.Fields.ContainsField(fld.InternalName) && !fld.Hidden && !fld.EnforceUniqueValues && !fld.ReadOnlyField)
                                    {
                                        try
                                        {
                                            // The mapped test reads the instance field
                                            // srcmappedColumns, as in the survey branch.
                                            bool checkresutlt = mappingEnable && srcmappedColumns.Contains(fld.Title);
                                            if (fld.Type == SPFieldType.Lookup && srcWeb.ID != destWeb.ID)
                                            {
                                                SPFieldLookup spFieldLkp = fld as SPFieldLookup;
                                                SPList targetList = srcWeb.Lists[new Guid(spFieldLkp.LookupList)];
                                                var existLukList = from lukupList in destWeb.Lists.Cast<SPList>().Where(list => list.BaseType == targetList.BaseType && list.Title == targetList.Title)
                                                                   select new { lookuptitle = lukupList.Title };
                                                if (existLukList.ToList().Count != 0 || lookuplistCreation)
                                                {
                                                    if (existLukList.ToList().Count == 0)
                                                    {
                                                        destWeb.Lists.Add(targetList.Title, targetList.Description, targetList.BaseTemplate);
                                                        destWeb.Update();
                                                    }
                                                    SPList srcLookupList = srcWeb.Lists[targetList.Title];
                                                    SPField keyField1 = srcLookupList.Fields.GetField(spFieldLkp.LookupField);
                                                    List<string> srclistnames = new List<string>();
                                                    srclistnames.Add(targetList.Title);
                                                    if (!listsInMerge.Contains(targetList.ID))
                                                    {
                                                        MergingLists(siteId, srcsiteids, destwebId, srcWebids, currentUser, targetList.Title, srclistnames, queryGen,
                                                            mappingEnable, fullSrcColumns, destmappingColumn, versioningIndex, lookuplistCreation, refColumn);
                                                    }
                                                    srcLookupList = destWeb.Lists.TryGetList(targetList.Title);
                                                    SPFieldLookup fldLook = (SPFieldLookup)srcList.Fields[fld.Title];
                                                    string fldnewname = destList.Fields.AddLookup(fld.Title, srcLookupList.ID, fld.Required);
                                                    SPFieldLookup fldNewLookup = (SPFieldLookup)destList.Fields.GetFieldByInternalName(fldnewname);
                                                    fldNewLookup.Title = fld.Title;
                                                    fldNewLookup.AllowMultipleValues = fldLook.AllowMultipleValues;
                                                    fldNewLookup.LookupWebId = destWeb.ID;
                                                    fldNewLookup.LookupField = srcLookupList.Fields[keyField1.Title].InternalName;
                                                    fldNewLookup.StaticName = fld.StaticName;
                                                    fldNewLookup.Update();
                                                    SPView view = destList.DefaultView;
                                                    view.ViewFields.Add(destList.Fields.GetField(fldnewname));
                                                    destWeb.Update();
                                                    List<string> dependLkpList = fldLook.GetDependentLookupInternalNames();
                                                    foreach (string dependfldnames in dependLkpList)
                                                    {
                                                        SPField depfld = srcList.Fields.GetFieldByInternalName(dependfldnames);
                                                        SPFieldLookup deplkpfld = (SPFieldLookup)depfld;
                                                        string depstr = destList.Fields.AddDependentLookup(deplkpfld.Title, fldNewLookup.Id);
                                                        SPFieldLookup deplkpnewfld = destList.Fields.GetFieldByInternalName(depstr) as SPFieldLookup;
                                                        deplkpnewfld.LookupWebId = destWeb.ID;
                                                        deplkpnewfld.LookupField = srcLookupList.Fields.GetField(deplkpfld.LookupField).InternalName;
                                                        deplkpnewfld.Update();
                                                        view.ViewFields.Add(destList.Fields.GetField(depstr));
                                                        destWeb.Update();
                                                    }
                                                    view.Update();
                                                }
                                            }
                                            else if (fld.TypeAsString == "TaxonomyFieldType" || fld.TypeAsString == "TaxonomyFieldTypeMulti")
                                            {
                                                if (srcsite.ID != destsite.ID)
                                                {
                                                    TaxonomyField taxfield = (TaxonomyField)fld;
                                                    TaxonomySession srcSession = new TaxonomySession(srcsite);
                                                    TaxonomySession destSession = new TaxonomySession(destsite);
                                                    TermStore termStoreSrc = srcSession.TermStores[0];
                                                    TermStore termStoreDest = destSession.TermStores[0];
                                                    try
                                                    {
                                                        termStoreDest.AddTermStoreAdministrator(destWeb.CurrentUser.LoginName);
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        LoggingService.LogError("SPIOServiceError", "Cannot add permissions for the user " + destWeb.CurrentUser.LoginName + " due to " + ex.Message);
                                                    }
                                                    var lstGroups = from taxgrup in termStoreDest.Groups.Cast<Group>().Where(grp => grp.Name == taxfield.Group)
                                                                    select taxgrup.Name;
                                                    Guid newGuid = Guid.NewGuid();
                                                    if (lstGroups.ToList().Count == 0)
                                                    {
                                                        Group newGroup = termStoreDest.CreateGroup(taxfield.Group);
                                                        TermSet termSet = termStoreSrc.GetTermSet(taxfield.TermSetId);
                                                        newGroup.CreateTermSet(termSet.Name, newGuid);
                                                        TermSet termSetDest = termStoreDest.GetTermSet(newGuid);
                                                        int termLangaugeId = termStoreDest.DefaultLanguage;
                                                        foreach (Term term in termSet.GetAllTerms())
                                                        {
                                                            termSetDest.CreateTerm(term.Name, termLangaugeId);
                                                        }
                                                        termStoreDest.CommitAll();
                                                        if (!checkresutlt)
                                                        {
                                                            TaxonomyField taxonomyField = (TaxonomyField)destList.Fields.CreateNewField(fld.TypeAsString, fld.Title);
                                                            taxonomyField.SspId = termStoreDest.Id;
                                                            taxonomyField.Group = newGroup.Name;
                                                            taxonomyField.TermSetId = termSetDest.Id;
                                                            taxonomyField.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                            taxonomyField.Title = fld.Title;
                                                            destList.Fields.Add(taxonomyField);
                                                            destList.Update();
                                                        }
                                                    }
                                                    else
                                                    {
                                                        if (!checkresutlt)
                                                        {
                                                            TermSet termSet = termStoreSrc.GetTermSet(taxfield.TermSetId);
                                                            TermSet termSetDest = null;
                                                            Group group = termStoreDest.Groups.Cast<Group>().Where(grp => grp.Name == taxfield.Group).ToList()[0];
                                                            var lstTermsets = group.TermSets.Cast<TermSet>().Where(existingSet => existingSet.Name == termSet.Name);
                                                            if (lstTermsets.ToList().Count == 0)
                                                            {
                                                                newGuid = Guid.NewGuid();
                                                                group.CreateTermSet(termSet.Name, newGuid);
                                                                termSetDest = termStoreDest.GetTermSet(newGuid);
                                                                int termLangaugeId = termStoreDest.DefaultLanguage;
                                                                foreach (Term term in termSet.GetAllTerms())
                                                                {
                                                                    termSetDest.CreateTerm(term.Name, termLangaugeId);
                                                                }
                                                                termStoreDest.CommitAll();
                                                            }
                                                            else
                                                            {
                                                                termSetDest = lstTermsets.ToList()[0];
                                                            }
                                                            TaxonomyField taxonomyField = (TaxonomyField)destList.Fields.CreateNewField(fld.TypeAsString, fld.Title);
                                                            taxonomyField.SspId = termStoreDest.Id;
                                                            taxonomyField.Group = taxfield.Group;
                                                            taxonomyField.TermSetId = termSetDest.Id;
                                                            taxonomyField.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                            taxonomyField.Title = fld.Title;
                                                            destList.Fields.Add(taxonomyField);
                                                            destList.Update();
                                                        }
                                                    }
                                                    SPView view = destList.DefaultView;
                                                    view.ViewFields.Add(fld.Title);
                                                    view.Update();
                                                    destList.Update();
                                                }
                                                else
                                                {
                                                    if (!checkresutlt)
                                                    {
                                                        destList.Fields.AddFieldAsXml(fld.SchemaXml, true, SPAddFieldOptions.Default);
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                if (!checkresutlt)
                                                {
                                                    destList.Fields.AddFieldAsXml(fld.SchemaXml, true, SPAddFieldOptions.Default);
                                                }
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++33");
                                            proxy.AddActionEntry("MergeList", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                            proxy.AddAuditObjectEntry(fld.Title, destList.Title, "Field", destList.DefaultViewUrl);
                                            proxy.AddAuditDetailsEntry(fld.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                        }
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // A failure that stops the column pass is audited with no column
                                // name.
                                LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++34");
                                proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                proxy.AddAuditObjectEntry("", destList.Title, "Field", destList.DefaultViewUrl);
                                proxy.AddAuditDetailsEntry("", "", "", DateTime.UtcNow, ex.Message, "Error");
                            }
                            // Fields restored, then both lists reopened by the restored IDs.
                            restoreListFields();
                            SPList srcSPlist = srcWeb.Lists[srcListId];
                            SPList destSPlist = destWeb.Lists[destlistId];
                            SPQuery query = new SPQuery();
                            query.ViewAttributes = "Scope=\"RecursiveAll\"";
                            query.RowLimit = 1000;
                            if (filterQuery != "")
                            {
                                query.Query = filterQuery;
                            }
                            do
                            {
                                SPListItemCollection items = srcList.GetItems(query);
                                try
                                {
                                    foreach (SPListItem item in items)
                                    {
                                        try
                                        {
                                            StringWriter swriter = new StringWriter();

                                            DataTable dtMergeLists = new DataTable("MergeLists");
                                            dtMergeLists.Columns.Add("SrcList");
                                            dtMergeLists.Columns.Add("DestList");
                                            dtMergeLists.Columns.Add("ItemName");

                                            DataRow drList = dtMergeLists.NewRow();
                                            drList["SrcList"] = srcList.Title;
                                            drList["DestList"] = destList.Title;
                                            drList["ItemName"] = item.DisplayName;

                                            dtMergeLists.Rows.Add(drList);

                                            dtMergeLists.WriteXml(swriter);
                                            Definition = swriter.ToString();

                                            // The key column is resolved per item here, inside the
                                            // item try, so a missing column only fails that item.
                                            SPField keyField = srcSPlist.Fields[refColumn];
                                            string keyFieldValue = keyField.GetFieldValueAsText(item[keyField.InternalName]);

                                            SPQuery kQuery = new SPQuery();
                                            kQuery.ViewAttributes = "Scope=\"RecursiveAll\"";
                                            kQuery.RowLimit = 100;
                                            string keyQueryStr = string.Format("<Where><And><Eq><FieldRef Name='{0}'/><Value Type='Text'>{1}</Value></Eq>", "Title", SecurityElement.Escape(item.Title));
                                            string keyQueryStr1 = string.Format("<Eq><FieldRef Name='{0}'/><Value Type='{1}'>{2}</Value></Eq></And></Where>", keyField.InternalName, keyField.TypeAsString, SecurityElement.Escape(keyFieldValue));
                                            kQuery.Query = keyQueryStr + keyQueryStr1;
                                            SPListItemCollection kListItemCollection = destList.GetItems(kQuery);
                                            // Existing events are versioned only with
                                            // versioningIndex 1; otherwise a new event is added.
                                            if (kListItemCollection.Count != 0 && versioningIndex == 1)
                                            {
                                                foreach (SPListItem kListItem in kListItemCollection)
                                                {
                                                    CurrentVersionAdder(item, kListItem);
                                                }
                                            }
                                            else
                                            {
                                                // A new event is created and moderation checked
                                                // before MovingItemsWithVersions receives it.
                                                SPListItem currentitem = destList.AddItem();
                                                SPModerationInformation moderationInformation = currentitem.ModerationInformation;
                                                if (moderationInformation != null)
                                                {
                                                    SPModerationStatusType status = moderationInformation.Status;
                                                    if (status == SPModerationStatusType.Approved)
                                                    {
                                                        moderationInformation.Status = SPModerationStatusType.Pending;
                                                        currentitem.UpdateOverwriteVersion();
                                                    }
                                                }
                                                this.MovingItemsWithVersions(item, currentitem);
                                                // Attachments are copied before the event's own
                                                // columns are set.
                                                SPAttachmentCollection attachments = item.Attachments;
                                                if (attachments.Count != 0)
                                                {
                                                    foreach (string name1 in attachments)
                                                    {
                                                        SPFile srcFile = item.ParentList.ParentWeb.GetFile(item.Attachments.UrlPrefix + name1);
                                                        byte[] fileContent = srcFile.OpenBinary();
                                                        currentitem.Attachments.Add(name1, fileContent);
                                                    }
                                                }
                                                // Core event columns are copied as raw values by
                                                // name; UID gets a new Guid so the copy is a
                                                // distinct event.
                                                currentitem["Location"] = item["Location"];
                                                currentitem["Start Time"] = item["Start Time"];
                                                currentitem["End Time"] = item["End Time"];
                                                currentitem["Description"] = item["Description"];
                                                currentitem["Title"] = item["Title"];
                                                currentitem["fAllDayEvent"] = item["fAllDayEvent"];
                                                currentitem["UID"] = Guid.NewGuid();
                                                // Recurrence is read as text, and 'true' in any case
                                                // marks a recurring event; a null value throws and
                                                // the item is audited as failed.
                                                string recurr = item["Recurrence"].ToString();
                                                if (recurr.ToLower() == "true")
                                                {
                                                    // EventType is parsed as an int, TimeZone copied as
                                                    // text, Recurrence set to 1, and the recurrence
                                                    // pattern and time zone XML copied as text.
                                                    currentitem["EventType"] = int.Parse(item["EventType"].ToString());
                                                    currentitem["TimeZone"] = item["TimeZone"].ToString();
                                                    currentitem["Recurrence"] = 1;
                                                    SPField recurrdatafield = srcList.Fields["RecurrenceData"];
                                                    string reccrdata = recurrdatafield.GetFieldValueAsText(item["RecurrenceData"]);
                                                    SPField xmltzonefield = srcList.Fields["XMLTZone"];
                                                    currentitem["RecurrenceData"] = reccrdata;
                                                    string xmlzn = xmltzonefield.GetFieldValueAsText(item["XMLTZone"]);
                                                    currentitem["XMLTZone"] = xmlzn;
                                                }
                                                // The general copy skips the columns set above:
                                                // WorkspaceLink, End Time, fAllDayEvent and
                                                // recurrence columns.
                                                foreach (SPField field2 in srcSPlist.Fields)
                                                {
                                                    string fieldCol3 = "";
                                                    try
                                                    {
                                                        // A value that cannot be read stays empty and is
                                                        // therefore skipped by the empty test.
                                                        fieldCol3 = field2.GetFieldValueAsText(item[field2.InternalName]);
                                                    }
                                                    catch { }
                                                    FieldDisplayName = field2.Title;
                                                    if (!field2.Hidden && !field2.EnforceUniqueValues && field2.InternalName != "ID" &&
                                                        field2.InternalName.ToLower() != "attachments" && !field2.ReadOnlyField && destList.Fields.ContainsField(field2.Title) &&
                                                        field2.InternalName != "WorkspaceLink" && field2.Title != "End Time" && field2.InternalName != "fAllDayEvent" &&
                                                        field2.Type != SPFieldType.Recurrence)
                                                    {
                                                        FieldValue = fieldCol3;
                                                        if (fieldCol3 != "")
                                                        {
                                                            if (field2.Type != SPFieldType.Invalid && field2.Type != SPFieldType.Computed && field2.Type != SPFieldType.User)
                                                            {
                                                                currentitem[field2.InternalName] = ConvertValueToFieldType(field2, fieldCol3, currentitem);
                                                            }
                                                            else
                                                            {
                                                                if (field2.TypeAsString == "BusinessData")
                                                                {
                                                                    SPBusinessDataField businessDataField = (SPBusinessDataField)field2;
                                                                    currentitem[businessDataField.RelatedField] = ConvertValueToFieldType(field2, fieldCol3, currentitem);
                                                                    currentitem[field2.InternalName] = ConvertValueToFieldType(field2, fieldCol3, currentitem);
                                                                    string[] secondaryFields = businessDataField.GetSecondaryFieldsNames();
                                                                    if (secondaryFields.Length != 0)
                                                                    {
                                                                        foreach (string fieldName1 in secondaryFields)
                                                                        {
                                                                            fieldCol3 = field2.GetFieldValueAsText(item[field2.Title + ": " + fieldName1]);
                                                                            currentitem[field2.Title + ": " + fieldName1] = ConvertValueToFieldType(field2, fieldCol3, currentitem);
                                                                        }
                                                                    }
                                                                }
                                                                if (field2.TypeAsString == "RelatedItems" && srcsiteId == destsite.ID)
                                                                {
                                                                    RelatedItemsField rf = (RelatedItemsField)field2;
                                                                    currentitem[field2.InternalName] = rf.GetFieldValue(item[rf.Title].ToString());
                                                                }
                                                                if (field2.Type == SPFieldType.User)
                                                                {
                                                                    currentitem[field2.InternalName] = ConvertValueToFieldType(field2, fieldCol3, item);
                                                                }
                                                                if (field2.InternalName == "ContentType")
                                                                {
                                                                    currentitem["ContentTypeId"] = ConvertValueToFieldType(field2, fieldCol3, currentitem);
                                                                }
                                                                if (field2.TypeAsString == "TaxonomyFieldType")
                                                                {
                                                                    destWeb.AllowUnsafeUpdates = true;
                                                                    TaxonomyField taxField = (TaxonomyField)destSPlist.Fields[field2.Title];
                                                                    TaxonomySession session = new TaxonomySession(destsite);
                                                                    TermStore termStore = session.TermStores[taxField.SspId];
                                                                    TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                    TermCollection termValues = termSet.GetTerms(fieldCol3, true);
                                                                    taxField.SetFieldValue(currentitem, termValues[0]);
                                                                }
                                                                if (field2.TypeAsString == "TaxonomyFieldTypeMulti")
                                                                {
                                                                    destWeb.AllowUnsafeUpdates = true;
                                                                    TaxonomyField taxField = (TaxonomyField)destSPlist.Fields[field2.Title];
                                                                    TaxonomySession session = new TaxonomySession(destsite);
                                                                    TermStore termStore = session.TermStores[taxField.SspId];
                                                                    TermSet termSet = termStore.GetTermSet(taxField.TermSetId);
                                                                    List<Term> terms = new List<Term>();
                                                                    string[] _fieldValues = FieldValue.Split(';');
                                                                    foreach (string termValue in _fieldValues)
                                                                    {
                                                                        TermCollection termValues = termSet.GetTerms(termValue, true);
                                                                        terms.Add(termValues[0]);
                                                                    }
                                                                    taxField.SetFieldValue(currentitem, terms);
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                                // The event is saved without a new version, then
                                                // SystemFieldsUpdate receives both items.
                                                currentitem.SystemUpdate(false);
                                                SystemFieldsUpdate(item, currentitem);
                                            }
                                            // Page position and success entries for the event.
                                            query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                                            proxy.AddActionEntry("MergeList", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                                            proxy.AddAuditObjectEntry(item.DisplayName, destSPlist.Title, "ListItem", destSPlist.DefaultViewUrl);
                                            proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, "Done", "Success");
                                        }
                                        catch (Exception ex)
                                        {
                                            // A failure on one event is audited and the next event
                                            // is taken.
                                            LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++35");
                                            proxy.AddActionEntry("MergeList", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                            proxy.AddAuditObjectEntry(item.DisplayName, destSPlist.Title, "ListItem", destSPlist.DefaultViewUrl);
                                            proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                        }
                                        query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++36");
                                    proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                    proxy.AddAuditObjectEntry("", destSPlist.Title, "ListItem", destSPlist.DefaultViewUrl);
                                    proxy.AddAuditDetailsEntry("", "", "", DateTime.UtcNow, ex.Message, "Error");
                                }
                            } while (query.ListItemCollectionPosition != null);
                        }
                        // Both webs and the source site are disposed at the end of each pass; the
                        // destination site stays open for the next pass.
                        srcWeb.Dispose();
                        destWeb.Dispose();
                        srcsite.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // Only the message is logged; later source lists are not merged and the caller
                // receives no exception.
                LoggingService.LogError("SPIOService", ex.Message + "+++++++37");
            }
        }
    }
}
