/*
 * Merges a source list into an existing destination list of the same kind, with separate paths for
 * document libraries, custom lists, event lists, issue lists, discussion boards and surveys; any
 * other pairing only gets its views copied. Each path first adds the source columns the
 * destination lacks, merging a cross-web lookup's target list through a nested call before the
 * lookup column is built. It then pages through the source items 1000 at a time and copies their
 * values. Instance fields such as listsInMerge, iterCount and Definition carry state across nested
 * calls, and each outcome is reported through the proxy and the logging service.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using Microsoft.SharePoint;
using System.IO;
using System.Data;
using Microsoft.SharePoint.Taxonomy;
using System.Linq;
using Microsoft.SharePoint.Utilities;
using System.Xml;

namespace DORNEMEX.Service.Metadata
{
    /// <summary>
    /// CopyListContent class defination
    /// </summary>
    public partial class CopyListContent
    {
        /// <summary>
        /// Merge list items of source site to destination site
        /// </summary>
        /// <param name="srcsiteid">Source site Id</param>
        /// <param name="destsiteid">Destination site Id</param>
        /// <param name="srcwebid">Source Web Id</param>
        /// <param name="destwebid">Destination Web Id</param>
        /// <param name="currentUser">Login name of current user</param>
        /// <param name="destlstname">Destination List Name</param>
        /// <param name="srclstName">Source list Name</param>
        /// <param name="versioningIndex">Identifier for versioning</param>
        /// <param name="permissionsMigrate">Identifier to indicate to migrate permissions</param>
        /// <param name="viewsMigrate">Identifier to indicate to migrate Views</param>
        /// <param name="queryValues">Query used to select source items</param>
        public void MergingLists(Guid srcsiteid, Guid destsiteid, Guid srcwebid, Guid destwebid, string currentUser, string destlstname, string srclstName, int versioningIndex, bool permissionsMigrate, bool viewsMigrate, string queryValues)
        {
            // Everything below runs inside this try, and its catch at the very end only writes to
            // the logging service. The caller therefore never sees an exception from this method,
            // and the proxy gets no entry for such a failure. For example, a list title that is
            // not in srcWeb.Lists or destWeb.Lists makes the indexer throw before any column or
            // item is touched, and the merge of that list stops there.
            try
            {
                // The destination site is disposed when this block ends. The source site and both
                // webs are not.
                using (SPSite destsite = new SPSite(destsiteid))
                {
                    // srcsite is used up to the end of the merge. Its ID is compared with
                    // destsite.ID in the custom list, event, issue, discussion and survey
                    // branches, and in the rebuild case it opens the source TaxonomySession. When
                    // both IDs name the same site collection, those comparisons are false, and
                    // managed metadata columns are added from their schema instead of being
                    // rebuilt.
                    SPSite srcsite = new SPSite(srcsiteid);

                    //Initiate proxy object
                    proxy = DORNEMEXServiceClient.GetProxy();

                    //Open source and destination webs
                    SPWeb srcWeb = srcsite.OpenWeb(srcwebid);

                    // The webs are opened by ID from the two site objects, so srcWeb and destWeb
                    // can be the same web when both ID pairs match. In that case the lookup paths
                    // below never run, because they require srcWeb.ID and destWeb.ID to differ,
                    // and lookup columns are added from their schema.
                    SPWeb destWeb = destsite.OpenWeb(destwebid);

                    // Unsafe updates are allowed on both webs, so writes from this non-form
                    // context are accepted.
                    srcWeb.AllowUnsafeUpdates = true;

                    // The flag is set only on these two SPWeb objects. Webs opened later, such as
                    // the one inside the elevated taxonomy delegate, are separate objects, and
                    // this method does not set the flag on them. The taxonomy value code further
                    // down sets it on destWeb again before each term lookup.
                    destWeb.AllowUnsafeUpdates = true;

                    //Use variable of a source list fir manipulation
                    SPList srcList = srcWeb.Lists[srclstName];

                    //Use variable of a destination list fir manipulation
                    SPList destList = destWeb.Lists[destlstname];

                    //Revert Content type
                    if (srcList.ContentTypesEnabled)
                    {
                        // The destination's content type setting is made to match the source, so
                        // copied ContentTypeId values can take effect.
                        destList.ContentTypesEnabled = true;
                        // Each list setting is saved by its own Update here, before any column or
                        // item work starts. A failure later in the merge therefore still leaves
                        // the destination with the changed content type, versioning and approval
                        // settings.
                        destList.Update();
                    }

                    // This second test makes the setting follow the source in both directions, so
                    // a destination with content types enabled is switched off when the source
                    // does not use them. The two conditions are exact opposites, so exactly one of
                    // the two blocks runs.
                    if (!srcList.ContentTypesEnabled)
                    {
                        destList.ContentTypesEnabled = false;
                        destList.Update();
                    }

                    //Revert versioning Changes
                    if (srcList.EnableVersioning)
                    {
                        // Versioning and minor versions are only ever switched on here, never off,
                        // so the destination can take the source history.
                        if (!destList.EnableVersioning)
                        {
                            // Versioning is saved on its own before minor versions are looked at.
                            // By the time EnableMinorVersions is set, the list has already been
                            // stored with versioning on.
                            destList.EnableVersioning = true;
                            destList.Update();
                        }
                        // Minor versions are only considered when the source has versioning on.
                        // For example, a source with versioning on and minor versions off leaves
                        // the destination's minor version setting as it was, whether on or off.
                        if (srcList.EnableMinorVersions)
                        {
                            if (!destList.EnableMinorVersions)
                            {
                                destList.EnableMinorVersions = true;
                                destList.Update();
                            }
                        }
                    }
                    //Restore Approval list settings
                    if (srcList.EnableModeration)
                    {
                        // Approval is switched on when the source uses it. Copied approved items
                        // are later reset to Pending.
                        if (!destList.EnableModeration)
                        {
                            // Approval is only ever raised here, never lowered. A source list
                            // without approval leaves a destination that already requires approval
                            // as it is.
                            destList.EnableModeration = true;
                            destList.Update();
                        }
                    }
                    //Set Id for source and destination id's
                    srcListId = srcList.ID;
                    // The source list's ID goes into listsInMerge before any column is examined,
                    // so a lookup chain that leads back to this list, directly or through other
                    // lists, finds it already there. This method only adds to listsInMerge and
                    // never removes from it. On an instance used for several merges, a list
                    // handled by an earlier call is therefore also skipped when a lookup reaches
                    // it.
                    listsInMerge.Add(srcList.ID);
                    // srcListId and destlistId are read again at the start of the custom list,
                    // issue and discussion branches to open second references to these lists. That
                    // happens before the column loop, so a nested merge started by a lookup column
                    // overwrites both fields without changing which lists those branches open.
                    destlistId = destList.ID;

                    // iterCount counts calls on this instance. Only the first call records the
                    // destination list ID, so the top-level list is the one kept.
                    if (iterCount == 0)
                    {
                        destlstwebid = new System.Collections.Generic.List<string>();
                        destlstwebid.Add(destList.ID.ToString());
                    }
                    // iterCount goes up on every call, nested ones included. For example, a
                    // top-level merge whose columns look up two other lists in a different web
                    // runs three calls and leaves iterCount at 3. destlstwebid still holds only
                    // the first call's destination list ID.
                    iterCount += 1;

                    //Declare global variables
                    versioningOption = versioningIndex;
                    // These fields copy the call's arguments onto the instance. A nested merge
                    // passes the same arguments again, so after it returns these values still
                    // match this call. Only fields tied to the list itself, such as srcListId,
                    // destlistId, url and Definition, then describe the lookup's list.
                    srcWebId = srcwebid;
                    destWebId = destwebid;
                    srcsiteId = srcsiteid;
                    currentSiteId = destsiteid;
                    currentWebUser = currentUser;
                    permissions = permissionsMigrate;
                    // The item queries in every branch read queryGen, not queryValues. Nested
                    // merges receive queryValues unchanged and store it here again, so the two
                    // never differ during a merge, and the same caller query is applied to every
                    // lookup target list as well.
                    queryGen = queryValues;


                    //If Source and destination list base type = BaseType
                    if (srcList.BaseType == SPBaseType.DocumentLibrary && destList.BaseType == SPBaseType.DocumentLibrary)
                    {
                        //Get source list fields for mergining in destination list
                        foreach (SPField fld in srcList.Fields)
                        {
                            // In this document library branch, a source column is added when the
                            // destination has no column with its title; ContainsField matches a
                            // display or internal name. Unlike the other branches, this stage has
                            // no Hidden or EnforceUniqueValues test, so hidden columns the
                            // destination lacks also go through the add step. The elevated
                            // delegate is reset for each column and is only assigned for managed
                            // metadata columns.
                            SPSecurity.CodeToRunElevated elevated = null;
                            // The two nested tries write the same proxy entries. This outer one
                            // catches what happens outside the inner try, such as a failure in
                            // ContainsField or in reading fld.Title. Its log line carries a
                            // different suffix, so the two can be told apart.
                            try
                            {
                                //Check if source list field exists in destination list or not
                                if (!destList.Fields.ContainsField(fld.Title))
                                {
                                    // The inner try covers building the log entry and every
                                    // creation step for one column, including the nested merge of
                                    // a lookup's target list. A failure anywhere in them ends only
                                    // this column's work.
                                    try
                                    {
                                        //Log using single line transaction log
                                        StringWriter writer = new StringWriter();
                                        // The log entry is a one-row DataTable named CopySites
                                        // with three text columns. WriteXml on a table without a
                                        // DataSet wraps it in a DocumentElement root. Definition
                                        // therefore becomes, for example, a DocumentElement
                                        // holding one CopySites element with SrcList Documents,
                                        // DestList Archive and fldName Status.
                                        DataTable dtAnnounce = new DataTable("CopySites");
                                        dtAnnounce.Columns.Add("SrcList");
                                        dtAnnounce.Columns.Add("DestList");
                                        dtAnnounce.Columns.Add("fldName");
                                        DataRow drAnnounce = dtAnnounce.NewRow();
                                        drAnnounce["SrcList"] = srcList.Title;
                                        drAnnounce["DestList"] = destList.Title;
                                        drAnnounce["fldName"] = fld.Title;
                                        dtAnnounce.Rows.Add(drAnnounce);
                                        // WriteXml with a TextWriter writes only the data, without
                                        // an inline schema, so Definition holds just the row. The
                                        // StringWriter is created fresh for every entry, so no
                                        // text from an earlier column is carried over.
                                        dtAnnounce.WriteXml(writer);
                                        // Definition is set before any work on this column starts,
                                        // so a failure at any later point in this column is logged
                                        // with this column's details.
                                        Definition = writer.ToString();

                                        //If Source list field type is lookup and source web id is not equal to destination web id
                                        if (fld.Type == SPFieldType.Lookup && (srcWeb.ID != destWeb.ID))
                                        {
                                            // A lookup is rebuilt only when the webs differ.
                                            // Within one web, the source lookup's schema still
                                            // names a list in that same web, so such a column
                                            // takes the else path and is added from its schema
                                            // unchanged.
                                            SPFieldLookup lookup = fld as SPFieldLookup;

                                            // The lookup's target is opened in the source web from
                                            // LookupList, parsed as a GUID. new Guid throws when
                                            // that text is not a GUID, and the indexer throws when
                                            // no list in srcWeb has that ID. In either case the
                                            // column is logged as failed and no list is created.
                                            SPList targetList = srcWeb.Lists[new Guid(lookup.LookupList)];

                                            //Check if look up list exists in destination web
                                            var destLookupList = from SPList lukupList in destWeb.Lists where lukupList.Title == targetList.Title select new { ListName = lukupList.Title };
                                            // Titles are compared with ==, which is ordinal and
                                            // case-sensitive, so a destination list called
                                            // "projects" is not taken as the copy of a source list
                                            // "Projects". When nothing matches, an empty list is
                                            // created with the source's title, description and
                                            // base template. The nested merge below, when it runs,
                                            // then fills in its columns and items.
                                            if (destLookupList.ToList().Count == 0)
                                            {
                                                //If not exists then create lookup list in destination web
                                                destWeb.Lists.Add(targetList.Title, targetList.Description, targetList.BaseTemplate);
                                                destWeb.Update();
                                            }

                                            SPList list = srcWeb.Lists[targetList.Title];

                                            // fromField is the source column that the lookup
                                            // displays. GetField accepts an internal or display
                                            // name, so the column is found whichever form
                                            // LookupField holds. Its title is used later to find
                                            // the matching column in the destination copy of the
                                            // target list.
                                            SPField fromField = list.Fields.GetField(lookup.LookupField);

                                            List<string> listNames = new List<string>();
                                            listNames.Add(targetList.Title);

                                            // The lookup's target list is merged into the
                                            // destination web before the lookup column is created.
                                            // The new column can then point at a destination list
                                            // that already holds the target's items and columns.
                                            // The call runs the whole merge again for the target
                                            // list, with the same query, versioning and permission
                                            // options, and it overwrites the shared fields set
                                            // earlier in this call. A lookup that points at its own
                                            // list, or at a list whose merge is running or done, is
                                            // not merged again.
                                            if (!listsInMerge.Contains(targetList.ID))
                                            {
                                                // The nested call writes Definition for its own
                                                // columns and items. Until Definition is set again
                                                // for the next column here, a failure in the
                                                // remaining steps of this lookup is logged with the
                                                // last entry the nested merge wrote, not with this
                                                // column's entry.
                                                MergingLists(srcsiteid, destsiteid, srcwebid, destwebid, currentUser, targetList.Title, targetList.Title, versioningIndex, permissionsMigrate, viewsMigrate, queryValues);
                                            }

                                            //Get uptodate lookup field list from destination web
                                            SPList destLookupListWithOutID = destWeb.Lists.TryGetList(targetList.Title);

                                            // TryGetList above returns null when the destination
                                            // web has no list with the target's title. The
                                            // AddLookup call below then throws on its ID, and this
                                            // column is logged as failed. The source lookup is
                                            // read again from srcList by title to get its
                                            // multi-value flag and the names of its dependent
                                            // columns.
                                            SPFieldLookup parentLookup = (SPFieldLookup)srcList.Fields[fld.Title];

                                            //Create lookup field in destination list
                                            String fIDField = destList.Fields.AddLookup(fld.Title, destLookupListWithOutID.ID, fld.Required);

                                            //Get newly created lookup field
                                            SPFieldLookup newLookupInSite = (SPFieldLookup)destList.Fields.GetFieldByInternalName(fIDField);
                                            // AddLookup returns the internal name it gave the new
                                            // column, which may differ from the source's, and the
                                            // column is found again by that name so its properties
                                            // can be set. The title is set to the source title
                                            // again. The multi-value flag follows the source, so
                                            // values copied into items later fit the column.
                                            newLookupInSite.Title = fld.Title;
                                            newLookupInSite.AllowMultipleValues = parentLookup.AllowMultipleValues;
                                            // The lookup column must point at the destination web
                                            // and at the matching column in the destination copy
                                            // of the target list. Otherwise it would keep
                                            // referring to the source web's list.
                                            newLookupInSite.LookupWebId = destWeb.ID;
                                            // The lookup column on the source side is resolved
                                            // through its title, and that title is used to find
                                            // the destination column. The two lists are assumed to
                                            // share column titles, which the nested merge above
                                            // tries to ensure.
                                            newLookupInSite.LookupField = destLookupListWithOutID.Fields[fromField.Title].InternalName;
                                            // StaticName is carried over from the source, so code
                                            // that refers to the column by static name works the
                                            // same on both lists.
                                            newLookupInSite.StaticName = fld.StaticName;
                                            // This Update saves all the property changes above
                                            // together. If the LookupField line before it throws,
                                            // because the destination target list has no column
                                            // with fromField's title, the column stays as
                                            // AddLookup created it and is logged as failed.
                                            newLookupInSite.Update();

                                            //Create default view for destinaion list
                                            SPView listView = destList.DefaultView;
                                            // The new column is added to the default view object
                                            // in memory. destWeb.Update saves the web's own
                                            // properties, not the view, and the view is saved once
                                            // by listView.Update after the dependent columns.
                                            listView.ViewFields.Add(destList.Fields.GetField(fIDField));
                                            destWeb.Update();

                                            // Dependent lookups are the extra projected columns
                                            // tied to a primary lookup. On the destination they
                                            // can only be created after the primary lookup exists,
                                            // because AddDependentLookup needs its ID.
                                            List<string> listDependentLookups = parentLookup.GetDependentLookupInternalNames();

                                            // When the list of dependent names is empty, this loop
                                            // is skipped and only the primary lookup goes into the
                                            // view. Each name is an internal name in the source
                                            // list, so it is resolved there with
                                            // GetFieldByInternalName.
                                            foreach (string dependenFiled in listDependentLookups)
                                            {
                                                SPField childField = srcList.Fields.GetFieldByInternalName(dependenFiled);

                                                // The cast treats each dependent column as a lookup
                                                // column. Its Title gives the new dependent column
                                                // its title, and its LookupField names the projected
                                                // column in the target list.
                                                SPFieldLookup childLookup = (SPFieldLookup)childField;

                                                // Each dependent column is created against the new
                                                // primary lookup's ID. It is then repointed at the
                                                // destination web and the matching projected column,
                                                // in the same way as the primary.
                                                String fIDDependField = destList.Fields.AddDependentLookup(childLookup.Title, newLookupInSite.Id);

                                                SPFieldLookup newChildLookupInSite = destList.Fields.GetFieldByInternalName(fIDDependField) as SPFieldLookup;

                                                newChildLookupInSite.LookupWebId = destWeb.ID;
                                                // The projected column is found in the destination
                                                // copy of the target list by the source's internal
                                                // name, and GetField throws when that copy holds the
                                                // column under another internal name and title. The
                                                // remaining dependents and listView.Update are then
                                                // skipped. The primary lookup stays in the list but
                                                // is not saved into the default view.
                                                newChildLookupInSite.LookupField = destLookupListWithOutID.Fields.GetField(childLookup.LookupField).InternalName;
                                                newChildLookupInSite.Update();

                                                listView.ViewFields.Add(destList.Fields.GetField(fIDDependField));
                                                destWeb.Update();
                                            }

                                            // Columns added through ViewFields.Add are saved only
                                            // when the view is updated. This call saves the
                                            // primary and all dependent columns together.
                                            listView.Update();

                                        }
                                        else
                                        {

                                            //If Field is managed metadata field
                                            if (fld.TypeAsString == "TaxonomyFieldType" || fld.TypeAsString == "TaxonomyFieldTypeMulti")
                                            {
                                                // The delegate runs under the application pool
                                                // identity. The site and web are opened again inside
                                                // it, so the objects it uses carry the elevated
                                                // rights and not the caller's.
                                                elevated = new SPSecurity.CodeToRunElevated(

                                                 delegate()
                                                 {
                                                     //Open destination site

                                                     using (SPSite taxSite = new SPSite(destWeb.Url))
                                                     {
                                                         //Open destination web
                                                         using (SPWeb taxWeb = taxSite.OpenWeb())
                                                         {
                                                             //Open destination list
                                                             SPList destListTaxReference = taxWeb.Lists[destList.ID];

                                                             // The check is repeated inside the elevated context,
                                                             // against the list as it was opened there. The
                                                             // column is then not added twice if it appeared
                                                             // since the outer check.
                                                             if (!destListTaxReference.Fields.ContainsField(fld.Title))
                                                             {

                                                                 // The delegate uses only values from outside:
                                                                 // destWeb.Url to open the site, destList.ID to find
                                                                 // the list, and fld for its title and schema. The
                                                                 // list it writes to is destListTaxReference, which
                                                                 // was opened under the elevated identity.
                                                                 TaxonomyField taxfield = fld as TaxonomyField;

                                                                 //Get taxonomy session of the site
                                                                 TaxonomySession session = new TaxonomySession(taxSite, true);

                                                                 //Get Taxonomy store
                                                                 TermStore store = session.TermStores[taxfield.SspId];

                                                                 // The column is not rebuilt from term store objects
                                                                 // in this branch. The source schema is reused, so
                                                                 // SspId, the term set ID and the other attributes
                                                                 // stay those of the source column.
                                                                 XmlDocument docs = new XmlDocument();

                                                                 docs.LoadXml(taxfield.SchemaXml);

                                                                 // SelectNodes("Field") matches only the document's
                                                                 // root Field element. Only its List attribute is
                                                                 // rewritten to the destination list ID.
                                                                 foreach (XmlNode node in docs.SelectNodes("Field"))
                                                                 {
                                                                     // node.Attributes["List"] is null when the root
                                                                     // element has no List attribute, and reading Value
                                                                     // then throws a NullReferenceException. The
                                                                     // exception leaves the delegate, and the column is
                                                                     // logged as failed under its own title.
                                                                     node.Attributes["List"].Value = destList.ID.ToString();
                                                                 }

                                                                 string xml = docs.InnerXml.ToString();
                                                                 // Passing true as the second argument adds the
                                                                 // column to the list's default view.
                                                                 destListTaxReference.Fields.AddFieldAsXml(xml, true, SPAddFieldOptions.Default);

                                                                 // AddFieldAsXml has already stored the column. These
                                                                 // Update calls save the list and both web objects,
                                                                 // the caller's destWeb and the elevated taxWeb.
                                                                 destListTaxReference.Update();

                                                                 destWeb.Update();
                                                                 taxWeb.Update();
                                                             }
                                                         }
                                                     }


                                                 });

                                                // Any exception thrown inside the delegate comes
                                                // back out of RunWithElevatedPrivileges. It is then
                                                // logged by the catch below under the same field
                                                // title.
                                                SPSecurity.RunWithElevatedPrivileges(elevated);
                                            }
                                            else
                                            {
                                                //Create new field in destination list with source list fields
                                                destList.Fields.AddFieldAsXml(fld.SchemaXml, true, SPAddFieldOptions.Default);
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        // One column failing is logged and does not stop the other
                                        // columns from being merged.
                                        proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                        proxy.AddAuditObjectEntry(fld.Title, destList.Title, "Field", destList.DefaultViewUrl);

                                        proxy.AddAuditDetailsEntry(fld.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                        // Every handler in this method appends its own run of plus
                                        // signs and a number to the logged message, so lines from
                                        // different handlers can be told apart in the log. The
                                        // proxy entries carry no such marker.
                                        DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++1");
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // Definition is set inside the inner try. When this outer handler
                                // fires before that point, the entry logged still describes the
                                // previous column, or holds whatever the last item or nested merge
                                // wrote.
                                proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                proxy.AddAuditObjectEntry(fld.Title, destList.Title, "Field", destList.DefaultViewUrl);

                                proxy.AddAuditDetailsEntry(fld.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++2");
                            }
                        }

                        // This saves the list-level changes made while adding columns, before
                        // items are copied into it.
                        destList.Update();

                        // url is an instance field. In this branch it receives the destination
                        // list's title, not a web address, once all columns have been handled.
                        url = destList.Title;

                        //Get all items from source list
                        SPQuery query = new SPQuery();
                        // RecursiveAll returns the files and the folders of every subfolder, so
                        // the folder structure and its contents are both copied.
                        query.ViewAttributes = "Scope=\"RecursiveAll\"";
                        if (queryGen != string.Empty || queryGen != null)
                        {
                            // When a caller query is applied, only matching items are copied. The
                            // RecursiveAll scope and the row limit still apply to it.
                            query.Query = queryGen;
                        }
                        // Items are read in pages of 1000. ListItemCollectionPosition carries the
                        // paging position from one page to the next, and a null position ends the
                        // do/while loop.
                        query.RowLimit = 1000;
                        // The do/while always asks for at least one page. With RowLimit 1000 and
                        // 2500 matching items, the pages hold 1000, 1000 and 500 items. After the
                        // third page the position comes back null and the loop stops.
                        do
                        {

                            // GetItems starts at the position left by the previous page, or at the
                            // beginning while the position is still null.
                            SPListItemCollection items = srcList.GetItems(query);
                            // An empty page sets no position. On the first pass the position is
                            // still null, so an empty source list ends the loop after one query.
                            if (items.Count != 0)
                            {
                                foreach (SPListItem item in items)
                                {
                                    // Each item has its own try, so one failing item is logged and
                                    // the next one is processed. A success entry is written only
                                    // when the whole item went through without an exception
                                    // reaching this level.
                                    try
                                    {
                                        //Log using single transaction log
                                        StringWriter writer = new StringWriter();
                                        DataTable dtAnnounce = new DataTable("CopySites");
                                        dtAnnounce.Columns.Add("SrcList");
                                        dtAnnounce.Columns.Add("DestList");
                                        dtAnnounce.Columns.Add("ItemName");
                                        DataRow drAnnounce = dtAnnounce.NewRow();
                                        drAnnounce["SrcList"] = srcList.Title;
                                        drAnnounce["DestList"] = destList.Title;
                                        drAnnounce["ItemName"] = item.DisplayName;
                                        dtAnnounce.Rows.Add(drAnnounce);
                                        dtAnnounce.WriteXml(writer);
                                        // Definition now describes the item. In this branch it is
                                        // not replaced per column, so column failures for this
                                        // file or folder are logged with this item entry.
                                        Definition = writer.ToString();


                                        //If item is a file then execute below code
                                        if (item.File != null)
                                        {
                                            // The stream is opened up front. It is used only by
                                            // the non-versioned upload, because MovingWithVersions
                                            // copies the file's history itself.
                                            Stream stream = item.File.OpenBinaryStream();

                                            //Pick file url
                                            string[] delim = { srcList.RootFolder.Url + "/" };
                                            // The source library's root folder URL is split off to
                                            // get the path inside the library. For example,
                                            // "Shared Documents/A/b.docx" becomes "A/b.docx",
                                            // which is then put under the destination root folder.
                                            string[] strref = item.Url.Split(delim, StringSplitOptions.RemoveEmptyEntries);

                                            //Get absolute url of destination file
                                            string doclibfolderUrl = destList.RootFolder.Url + "/" + strref[0];
                                            // docpath is the absolute URL of the destination file.
                                            // It is used both for the existence check and for
                                            // creating missing parent folders.
                                            string docpath = destWeb.Url + "/" + doclibfolderUrl;

                                            //Get destination list items
                                            try
                                            {
                                                // This query checks whether the destination already
                                                // holds a file at the same path. An exact FileRef
                                                // match can return at most one item, so the RowLimit
                                                // of 100 never cuts it short.
                                                SPQuery folderQuery = new SPQuery();
                                                folderQuery.ViewAttributes = "Scope=\"RecursiveAll\"";
                                                folderQuery.RowLimit = 100;

                                                String FIELD_FILE_REF = "FileRef";

                                                // The destination item is located by exact FileRef,
                                                // which is the server-relative path. Escape keeps
                                                // characters such as & or < from breaking the CAML.
                                                string CAMLViewQuery = string.Format("<Where><Eq><FieldRef Name='{0}'/><Value Type='Lookup'>{1}</Value></Eq></Where>", FIELD_FILE_REF, System.Security.SecurityElement.Escape(destWeb.ServerRelativeUrl.TrimEnd('/') + "/" + doclibfolderUrl));
                                                // For example, with a destination web at /sites/b
                                                // and doclibfolderUrl Shared Documents/A/b.docx, the
                                                // value compared is /sites/b/Shared
                                                // Documents/A/b.docx. TrimEnd('/') keeps a root
                                                // web's server-relative URL "/" from producing a
                                                // double slash.
                                                folderQuery.Query = CAMLViewQuery;

                                                SPListItemCollection destListItems = destList.GetItems(folderQuery);

                                                // When no file is at that path, nothing is recycled
                                                // and the file is simply added below.
                                                if (destListItems.Count > 0)
                                                {
                                                    // The existing item is opened by the same absolute
                                                    // docpath that is used later to create parent
                                                    // folders.
                                                    SPListItem item1 = destWeb.GetListItem(docpath);
                                                    // When versioningIndex is 0, an existing destination
                                                    // file is sent to the recycle bin before the new
                                                    // copy goes in, so the destination ends up with the
                                                    // source file only. With any other value the old
                                                    // file is kept.
                                                    if (versioningIndex == 0)
                                                    {
                                                        item1.Recycle();
                                                    }
                                                }
                                            }
                                            catch (Exception ex)
                                            {
                                                // Failures while checking for or recycling an
                                                // existing file are logged under the action name
                                                // MergeLists, not CopySites. The copy of this file
                                                // still goes ahead.
                                                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOService", ex.Message);
                                                proxy.AddActionEntry("MergeLists", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                                proxy.AddAuditObjectEntry(item.Title, destList.Title, "Item", destList.DefaultViewUrl);
                                                proxy.AddAuditDetailsEntry(item.Title, "", "", DateTime.UtcNow, ex.Message, "Error");

                                            }

                                            // Parent folders are created first, so the upload or
                                            // the versioned copy has a folder to write into.
                                            EnsureParentFolder(destWeb, docpath);

                                            // Versioning and minor versions are switched on for
                                            // the destination before the versioned copy runs, so
                                            // the incoming history has somewhere to go.
                                            if (srcList.EnableVersioning)
                                            {
                                                // These checks repeat the ones at the start of the
                                                // method against the same destList object. When the
                                                // start-up step succeeded, they find the settings
                                                // already on and change nothing.
                                                if (!destList.EnableVersioning)
                                                {
                                                    destList.EnableVersioning = true;
                                                    destList.Update();
                                                }
                                                if (srcList.EnableMinorVersions)
                                                {
                                                    if (!destList.EnableMinorVersions)
                                                    {
                                                        destList.EnableMinorVersions = true;
                                                        destList.Update();
                                                    }
                                                }

                                                // MovingWithVersions replaces the upload and the
                                                // metadata copy below when the source library keeps
                                                // versions.
                                                MovingWithVersions(item, docpath);

                                            }
                                            else
                                            {
                                                //Upload file into destination document library
                                                destList.RootFolder.Files.Add(doclibfolderUrl, stream, false);

                                                //Open destination list item collection
                                                SPListItem item2 = destWeb.GetListItem(destWeb.Url + "/" + doclibfolderUrl);

                                                // item2 is the list item of the uploaded file, read
                                                // by the same path the upload used. When a file was
                                                // already at that path and was kept because
                                                // versioningIndex is not 0, Files.Add with overwrite
                                                // false throws before this line, and the item is
                                                // logged as failed.
                                                SPModerationInformation modInfo = item2.ModerationInformation;

                                                // Moderation data exists only when content approval
                                                // is on. An approved upload is set back to Pending
                                                // and saved over the same version, so no extra
                                                // version is created.
                                                if (modInfo != null)
                                                {
                                                    // Only Approved is changed. Pending, Denied, Draft
                                                    // and Scheduled stay as they are.
                                                    SPModerationStatusType status = modInfo.Status;

                                                    if (status == SPModerationStatusType.Approved)
                                                    {
                                                        modInfo.Status = SPModerationStatusType.Pending;
                                                        // This first UpdateOverwriteVersion saves the status
                                                        // change. The column values set in the loop below
                                                        // are saved by a second UpdateOverwriteVersion after
                                                        // it.
                                                        item2.UpdateOverwriteVersion();
                                                    }
                                                }


                                                //Check if source field exists in destination field
                                                foreach (SPField field in srcList.Fields)
                                                {
                                                    // Each column has its own try, so an exception while
                                                    // reading a source value or checking the column is
                                                    // logged and the next column is tried.
                                                    try
                                                    {
                                                        // FieldDisplayName and FieldValue are instance
                                                        // fields updated for each column. After a failure
                                                        // they still hold the last column tried and its text
                                                        // value.
                                                        FieldDisplayName = field.Title;

                                                        // Values are copied as display text and turned back
                                                        // into typed values by ConvertValueToFieldType.
                                                        // Lookup, user and taxonomy values therefore go
                                                        // through their text form.
                                                        string copyData = field.GetFieldValueAsText(item[field.InternalName]);

                                                        // Hidden, unique-value, ID, attachments and
                                                        // read-only columns are skipped, as are columns the
                                                        // destination lacks. Unique-value columns are left
                                                        // out so the copy cannot collide with values that
                                                        // already exist.
                                                        if (!field.Hidden && !field.EnforceUniqueValues && field.InternalName != "ID" && field.InternalName.ToLower() != "attachments" && !field.ReadOnlyField && destList.Fields.ContainsField(field.InternalName))
                                                        {

                                                            List<string> selectedItems = new List<string>();

                                                            FieldValue = copyData;

                                                            // Empty source values are skipped, so an existing
                                                            // destination value is never cleared by this copy.
                                                            if (copyData != string.Empty)
                                                            {
                                                                try
                                                                {
                                                                    // Ordinary column types are converted against the
                                                                    // destination item. The Invalid, Computed and User
                                                                    // types fall through to the special cases below.
                                                                    if (field.Type != SPFieldType.Invalid && field.Type != SPFieldType.Computed && field.Type != SPFieldType.User)
                                                                    {
                                                                        // ConvertValueToFieldType gets the source column,
                                                                        // its text and the destination item, and its result
                                                                        // is written under the source column's internal
                                                                        // name. Columns of type Invalid, Computed or User
                                                                        // skip this line and go to the special cases
                                                                        // instead.
                                                                        item2[field.InternalName] = ConvertValueToFieldType(field, copyData, item2);
                                                                    }
                                                                    else
                                                                    {
                                                                        // Each test in this block stands on its own, so a
                                                                        // column can match more than one. Business data,
                                                                        // user, content type and taxonomy columns are
                                                                        // handled here. An Invalid or Computed column that
                                                                        // matches none of them is left unset.
                                                                        if (field.TypeAsString == "BusinessData")
                                                                        {
                                                                            // A business data column also fills its related ID
                                                                            // column and each secondary column. The secondary
                                                                            // columns are read from the source and written under
                                                                            // the key "<title>: <name>".
                                                                            SPBusinessDataField busdatafld = (SPBusinessDataField)field;
                                                                            // The related ID column and the column itself both
                                                                            // receive the same converted value, computed from
                                                                            // the primary column's text.
                                                                            item2[busdatafld.RelatedField] = ConvertValueToFieldType(field, copyData, item2);
                                                                            item2[field.InternalName] = ConvertValueToFieldType(field, copyData, item2);

                                                                            // A business data column with no secondary fields
                                                                            // returns an empty array, and only the two writes
                                                                            // above happen.
                                                                            string[] strSecondaryFields = busdatafld.GetSecondaryFieldsNames();
                                                                            if (strSecondaryFields.Length > 0)
                                                                            {
                                                                                foreach (string strSecField in strSecondaryFields)
                                                                                {
                                                                                    // Each secondary value is read from the source item
                                                                                    // under the same "<title>: <name>" key it is written
                                                                                    // to, and it is converted with the primary column's
                                                                                    // definition. For a column titled Customer with a
                                                                                    // secondary field Region, the key is "Customer:
                                                                                    // Region".
                                                                                    copyData = field.GetFieldValueAsText(item[field.Title + ": " + strSecField]);
                                                                                    item2[field.Title + ": " + strSecField] = ConvertValueToFieldType(field, copyData, item2);
                                                                                }

                                                                            }

                                                                        }

                                                                        if (field.Type == SPFieldType.User)
                                                                        {
                                                                            // User values are converted with the source item
                                                                            // passed in, so the conversion can resolve the
                                                                            // person from the source context.
                                                                            item2[field.InternalName] = ConvertValueToFieldType(field, copyData, item);
                                                                        }

                                                                        if (field.InternalName.ToString() == "ContentType")
                                                                        {
                                                                            // The content type is written through ContentTypeId,
                                                                            // because the ContentType column is computed.
                                                                            item2["ContentTypeId"] = ConvertValueToFieldType(field, copyData, item2);
                                                                        }

                                                                        //If file field is managed metadata field, Set new value in destination taxonomy field
                                                                        if (field.TypeAsString == "TaxonomyFieldType")
                                                                        {
                                                                            destWeb.AllowUnsafeUpdates = true;
                                                                            // The destination column is found by the source
                                                                            // title, and its SspId and TermSetId decide where
                                                                            // the label is looked up. The source term set is not
                                                                            // consulted, so a label with no matching term in the
                                                                            // destination term set fails here.
                                                                            TaxonomyField taxonomyField = destList.Fields[field.Title] as TaxonomyField;
                                                                            // A new TaxonomySession on the destination site is
                                                                            // opened for each taxonomy value of each item.
                                                                            TaxonomySession session = new TaxonomySession(destsite);
                                                                            TermStore termStore = session.TermStores[taxonomyField.SspId];
                                                                            TermSet termSet = termStore.GetTermSet(taxonomyField.TermSetId);
                                                                            // The term is looked up by its label in the
                                                                            // destination term set. terms[0] throws when no term
                                                                            // matches, and that failure is logged for this
                                                                            // column only.
                                                                            TermCollection terms = termSet.GetTerms(copyData, true);
                                                                            string strTermName = terms[0].Name;

                                                                            // SetFieldValue writes the term into item2. The
                                                                            // change reaches the list with the
                                                                            // UpdateOverwriteVersion after the column loop.
                                                                            taxonomyField.SetFieldValue(item2, terms[0]);
                                                                        }

                                                                        //If file field is manage metadata multi value field, Set new value in destination taxonomy field
                                                                        if (field.TypeAsString == "TaxonomyFieldTypeMulti")
                                                                        {
                                                                            destWeb.AllowUnsafeUpdates = true;
                                                                            TaxonomyField taxonomyField = destList.Fields[field.Title] as TaxonomyField;
                                                                            TaxonomySession session = new TaxonomySession(destsite);
                                                                            TermStore termStore = session.TermStores[taxonomyField.SspId];
                                                                            TermSet termSet = termStore.GetTermSet(taxonomyField.TermSetId);
                                                                            List<Term> terms1 = new List<Term>();
                                                                            // Multi-value text is split on ';', and each part is
                                                                            // matched to a term by its label. For example, "A;B"
                                                                            // yields two lookups and sets both terms on the
                                                                            // item.
                                                                            foreach (string strItem in FieldValue.Split(';'))
                                                                            {
                                                                                TermCollection terms = termSet.GetTerms(strItem, true);
                                                                                // terms[0] throws when a part has no term. For
                                                                                // example, with "A;B;C" and no term for "B", the
                                                                                // loop stops at "B". SetFieldValue is then never
                                                                                // reached, and this column keeps whatever value the
                                                                                // new file already had.
                                                                                terms1.Add(terms[0]);

                                                                            }

                                                                            taxonomyField.SetFieldValue(item2, terms1);
                                                                        }

                                                                    }
                                                                }
                                                                catch (Exception ex)
                                                                {
                                                                    // A failed conversion is logged against the column
                                                                    // with the item's Definition. The item is still
                                                                    // saved with the columns that did convert.
                                                                    DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++4");
                                                                    proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                                                    proxy.AddAuditObjectEntry(field.Title, destList.Title, "Field", destList.DefaultViewUrl);

                                                                    proxy.AddAuditDetailsEntry(field.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                                                }
                                                            }

                                                        }
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        // This handler catches errors that happen before the
                                                        // conversion's own try, such as reading the source
                                                        // value. Its audit entry points at the source item's
                                                        // URL, and its details entry names the item, not the
                                                        // column.
                                                        proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                                        proxy.AddAuditObjectEntry(field.Title, destList.Title, "Field", item.Url);

                                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                                        DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++5");
                                                    }
                                                }
                                                //Overwrite destination item
                                                item2.UpdateOverwriteVersion();

                                                //Create file role assignments in destination item based on source item role assignments
                                                try
                                                {
                                                    if (item.HasUniqueRoleAssignments)
                                                    {
                                                        // Permissions are copied only for items that break
                                                        // inheritance. Items that inherit pick up the
                                                        // destination's permissions. A failure here is
                                                        // logged, and the item still counts as copied.
                                                        itemroleAssignments(item, item2, srcWeb, destWeb);
                                                    }
                                                }
                                                catch (Exception ex)
                                                {
                                                    // A failed role assignment copy only reaches the
                                                    // logging service, not the proxy, so the audit
                                                    // entries written later still show the item as done.
                                                    DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message);
                                                }

                                                //Update system fields values accoring to source item
                                                SystemFieldsUpdate(item, item2);


                                            }
                                        }
                                        else //Folder found
                                        {
                                            //Get folder end url portion 
                                            SPFolder fld = item.Folder;
                                            string[] folderLevel = fld.Url.Split('/');
                                            // For folders the root folder URL comes from
                                            // item.ParentList, which is the source list. It is
                                            // therefore the same value the file branch takes from
                                            // srcList.
                                            string[] reFolder = { item.ParentList.RootFolder.Url };
                                            // The text after the source root folder URL is the
                                            // folder's relative path, with a leading slash. For
                                            // example, "Lib/A/B" becomes "/A/B", which is then
                                            // appended to the destination root folder.
                                            string[] tmpHldr = item.Folder.Url.Split(reFolder, StringSplitOptions.RemoveEmptyEntries);

                                            //Pick file url
                                            string[] delim = { item.ParentList.RootFolder.Url + "/" };
                                            // strref[0] is the folder path inside the library
                                            // without a leading slash, for example "A/B" for
                                            // "Lib/A/B". It is used to open the destination folder
                                            // item, while tmpHldr[0], which keeps its leading
                                            // slash, is used to create the folder.
                                            string[] strref = item.Url.Split(delim, StringSplitOptions.RemoveEmptyEntries);

                                            string doclibfolderUrl = destList.RootFolder.Url + "/" + strref[0];

                                            //Get absolute url of destination file
                                            destWeb.Folders.Add(destList.RootFolder.Url + tmpHldr[0]);

                                            //Open destination list item collection
                                            SPListItem destListItem = destWeb.GetListItem(destWeb.Url + "/" + doclibfolderUrl);

                                            // This try covers the approval reset and the column
                                            // copy. The SystemUpdate, the permission copy and
                                            // SystemFieldsUpdate after it run even when this part
                                            // failed.
                                            try
                                            {
                                                //Destination doument library list item's submit form
                                                SPModerationInformation modInfo = destListItem.ModerationInformation;

                                                if (modInfo != null)
                                                {
                                                    SPModerationStatusType status = modInfo.Status;

                                                    if (status == SPModerationStatusType.Approved)
                                                    {
                                                        modInfo.Status = SPModerationStatusType.Pending;
                                                        // As with files, an approved folder item is set back
                                                        // to Pending over the same version.
                                                        destListItem.UpdateOverwriteVersion();
                                                    }
                                                }

                                                //Update destination list item properties according to source list item
                                                foreach (SPField field in srcList.Fields)
                                                {

                                                    try
                                                    {
                                                        // Folder values are read below by column title,
                                                        // whereas the file branch reads them by internal
                                                        // name.
                                                        FieldDisplayName = field.Title;

                                                        //Copy data from source list item of a particular field
                                                        string copyData = field.GetFieldValueAsText(item[field.Title]);

                                                        if (!field.Hidden && !field.EnforceUniqueValues && field.InternalName != "ID" && !field.ReadOnlyField && field.InternalName.ToLower() != "attachments" && destList.Fields.ContainsField(field.InternalName))
                                                        {
                                                            FieldValue = copyData;

                                                            if (copyData != string.Empty)
                                                            {
                                                                try
                                                                {
                                                                    if (field.Type != SPFieldType.Invalid && field.Type != SPFieldType.Computed && field.Type != SPFieldType.User)
                                                                    {
                                                                        destListItem[field.InternalName] = ConvertValueToFieldType(field, copyData, destListItem);
                                                                    }
                                                                    else
                                                                    {
                                                                        // Business data, user, content type and taxonomy
                                                                        // values are handled as in the file branch above,
                                                                        // with destListItem as the target.
                                                                        if (field.TypeAsString == "BusinessData")
                                                                        {
                                                                            SPBusinessDataField busdatafld = (SPBusinessDataField)field;
                                                                            destListItem[busdatafld.RelatedField] = ConvertValueToFieldType(field, copyData, destListItem);
                                                                            destListItem[field.InternalName] = ConvertValueToFieldType(field, copyData, destListItem);

                                                                            string[] strSecondaryFields = busdatafld.GetSecondaryFieldsNames();
                                                                            if (strSecondaryFields.Length > 0)
                                                                            {
                                                                                foreach (string strSecField in strSecondaryFields)
                                                                                {
                                                                                    copyData = field.GetFieldValueAsText(item[field.Title + ": " + strSecField]);
                                                                                    destListItem[field.Title + ": " + strSecField] = ConvertValueToFieldType(field, copyData, destListItem);
                                                                                }

                                                                            }

                                                                        }
                                                                        if (field.Type == SPFieldType.User)
                                                                        {
                                                                            // User values are converted against the source item
                                                                            // here too, not against destListItem.
                                                                            destListItem[field.InternalName] = ConvertValueToFieldType(field, copyData, item);
                                                                        }
                                                                        if (field.InternalName == "ContentType")
                                                                        {
                                                                            destListItem["ContentTypeId"] = ConvertValueToFieldType(field, copyData, destListItem);
                                                                        }

                                                                        if (field.TypeAsString == "TaxonomyFieldType")
                                                                        {
                                                                            destWeb.AllowUnsafeUpdates = true;
                                                                            TaxonomyField taxonomyField = destList.Fields[field.Title] as TaxonomyField;
                                                                            TaxonomySession session = new TaxonomySession(destsite);
                                                                            TermStore termStore = session.TermStores[taxonomyField.SspId];
                                                                            TermSet termSet = termStore.GetTermSet(taxonomyField.TermSetId);
                                                                            TermCollection terms = termSet.GetTerms(copyData, true);

                                                                            taxonomyField.SetFieldValue(destListItem, terms[0]);
                                                                        }
                                                                        if (field.TypeAsString == "TaxonomyFieldTypeMulti")
                                                                        {
                                                                            destWeb.AllowUnsafeUpdates = true;
                                                                            TaxonomyField taxonomyField = destList.Fields[field.Title] as TaxonomyField;
                                                                            TaxonomySession session = new TaxonomySession(destsite);
                                                                            TermStore termStore = session.TermStores[taxonomyField.SspId];
                                                                            TermSet termSet = termStore.GetTermSet(taxonomyField.TermSetId);
                                                                            List<Term> terms1 = new List<Term>();
                                                                            foreach (string strItem in FieldValue.Split(';'))
                                                                            {
                                                                                TermCollection terms = termSet.GetTerms(strItem, true);
                                                                                terms1.Add(terms[0]);

                                                                            }

                                                                            taxonomyField.SetFieldValue(destListItem, terms1);
                                                                        }

                                                                    }
                                                                }
                                                                catch (Exception ex)
                                                                {
                                                                    DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++6");
                                                                    proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                                                    proxy.AddAuditObjectEntry(field.Title, destList.Title, "Field", item.Url);

                                                                    proxy.AddAuditDetailsEntry(field.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                                                }
                                                            }
                                                        }
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++8");
                                                        proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                                        proxy.AddAuditObjectEntry(field.Title, destList.Title, "Field", item.Url);

                                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                                    }
                                                }

                                            }

                                            catch (Exception ex)
                                            {
                                                // This handler covers failures outside the
                                                // per-column tries, such as reading
                                                // ModerationInformation. Its audit entry names the
                                                // destination web and the type List.
                                                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++9");
                                                proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                                proxy.AddAuditObjectEntry(item.DisplayName, destWeb.Title, "List", item.Url);

                                                proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");

                                            }

                                            // Passing false to SystemUpdate leaves the version
                                            // unchanged and keeps the editor and modified values.
                                            destListItem.SystemUpdate(false);

                                            try
                                            {
                                                if (item.HasUniqueRoleAssignments)
                                                {
                                                    itemroleAssignments(item, destListItem, srcWeb, destWeb);
                                                }
                                            }
                                            catch (Exception ex)
                                            {
                                                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message);
                                            }

                                            // SystemFieldsUpdate gets the source folder item and
                                            // its destination after the folder has been saved and
                                            // its permissions handled.
                                            SystemFieldsUpdate(item, destListItem);
                                        }

                                        // Success is written for files and folders alike once the
                                        // item's try reaches its end. Failures caught by the
                                        // nested column handlers do not prevent it, so one item
                                        // can have column errors and a success entry.
                                        proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                                        proxy.AddAuditObjectEntry(item.DisplayName, destWeb.Title, "SharePoint List", item.Url);

                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, "Done", "Success");

                                    }
                                    catch (Exception ex)
                                    {
                                        // Reached when an exception escapes the nested handlers,
                                        // for example when an upload fails. The success entries
                                        // above are then skipped for this item.
                                        DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++10");
                                        proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                        proxy.AddAuditObjectEntry(item.DisplayName, destWeb.Title, "List", item.Url);

                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                    }
                                    // Every item stores the page position again. The loop only
                                    // needs the last value, and it moves on after the whole page
                                    // is done.
                                    query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                                }
                            }
                        }
                        while (query.ListItemCollectionPosition != null);
                    }
                    //Else If Source and Destination list type is custom list
                    else if (srcList.BaseType == SPBaseType.GenericList && destList.BaseType == SPBaseType.GenericList && !(srcList.BaseTemplate == SPListTemplateType.DiscussionBoard) && !(srcList.BaseTemplate == SPListTemplateType.Events))
                    {
                        //Open source list
                        SPList srclist = srcWeb.Lists[srcListId];

                        //Open destination list
                        SPList destinationList = destWeb.Lists[destlistId];

                        //Get source list fields for mergining in destination list
                        foreach (SPField field in srcList.Fields)
                        {

                            // The custom list branch handles generic lists other than discussion
                            // boards and event lists, which fall through to their own branches
                            // below. Columns are tested by internal name here and skipped when
                            // hidden or unique-value, so this branch never adds either kind to the
                            // destination.
                            try
                            {
                                //Log using single line transaction
                                StringWriter writer = new StringWriter();
                                DataTable dtAnnounce = new DataTable("CopySites");
                                dtAnnounce.Columns.Add("SrcList");
                                dtAnnounce.Columns.Add("DestList");
                                dtAnnounce.Columns.Add("fldName");
                                DataRow drAnnounce = dtAnnounce.NewRow();
                                drAnnounce["SrcList"] = srcList.Title;
                                drAnnounce["DestList"] = destList.Title;
                                drAnnounce["fldName"] = field.Title;
                                dtAnnounce.Rows.Add(drAnnounce);
                                dtAnnounce.WriteXml(writer);
                                // Definition is set before the add step. A nested merge started by
                                // a lookup below replaces it with its own entries.
                                Definition = writer.ToString();

                                //Check if source field exists in destination field
                                if (!destList.Fields.ContainsField(field.InternalName) && !field.Hidden && !field.EnforceUniqueValues)
                                {
                                    try
                                    {
                                        //If source field type is lookup and source web id is not equal to destination web id
                                        if (field.Type == SPFieldType.Lookup && (srcWeb.ID != destWeb.ID))
                                        {
                                            // This lookup path repeats the document library branch
                                            // step by step. The difference lies in the filter
                                            // above, which has already let only visible,
                                            // non-unique columns through.
                                            SPFieldLookup lookup = field as SPFieldLookup;

                                            SPList targetList = srcWeb.Lists[new Guid(lookup.LookupList)];

                                            //Check if look up list exists in destination web
                                            var destLookupList = from SPList lukupList in destWeb.Lists where lukupList.Title == targetList.Title select new { ListName = lukupList.Title };
                                            if (destLookupList.ToList().Count == 0)
                                            {
                                                //If not exists then create lookup list in destination web
                                                destWeb.Lists.Add(targetList.Title, targetList.Description, targetList.BaseTemplate);
                                                destWeb.Update();
                                            }

                                            SPList list = srcWeb.Lists[targetList.Title];
                                            SPField fromField = list.Fields.GetField(lookup.LookupField);

                                            List<string> listNames = new List<string>();
                                            listNames.Add(targetList.Title);

                                            // A lookup to the list being merged is already in
                                            // listsInMerge, so no nested call runs. For example,
                                            // merge a source Tasks list into a destination Tasks
                                            // Copy list, where Tasks has a lookup to itself. No
                                            // destination list is titled Tasks, so the step above
                                            // creates an empty Tasks list and the new column
                                            // points at it.
                                            if (!listsInMerge.Contains(targetList.ID))
                                            {
                                                // The target list's title is passed as both the
                                                // source and the destination name. A lookup target
                                                // is therefore always merged into a destination list
                                                // with exactly the same title.
                                                MergingLists(srcsiteid, destsiteid, srcwebid, destwebid, currentUser, targetList.Title, targetList.Title, versioningIndex, permissionsMigrate, viewsMigrate, queryValues);
                                            }

                                            //Get uptodate lookup field list from destination web
                                            SPList destLookupListWithOutID = destWeb.Lists.TryGetList(targetList.Title);

                                            SPFieldLookup parentLookup = (SPFieldLookup)srcList.Fields[field.Title];

                                            //Create lookup field in destination list
                                            String fIDField = destList.Fields.AddLookup(field.Title, destLookupListWithOutID.ID, field.Required);

                                            //Get newly created lookup field
                                            SPFieldLookup newLookupInSite = (SPFieldLookup)destList.Fields.GetFieldByInternalName(fIDField);
                                            newLookupInSite.Title = field.Title;
                                            newLookupInSite.AllowMultipleValues = parentLookup.AllowMultipleValues;
                                            newLookupInSite.LookupWebId = destWeb.ID;
                                            // The destination column is found by fromField's title
                                            // through the name indexer, which throws when no
                                            // column matches. The column is then logged as failed,
                                            // after AddLookup has already created it.
                                            newLookupInSite.LookupField = destLookupListWithOutID.Fields[fromField.Title].InternalName;
                                            newLookupInSite.StaticName = field.StaticName;
                                            newLookupInSite.Update();

                                            //Create defualt view for destination list
                                            SPView listView = destList.DefaultView;
                                            listView.ViewFields.Add(destList.Fields.GetField(fIDField));
                                            destWeb.Update();

                                            // Dependent columns are read from the source lookup
                                            // found by title, the same object whose multi-value
                                            // flag was copied above.
                                            List<string> listDependentLookups = parentLookup.GetDependentLookupInternalNames();

                                            foreach (string dependenFiled in listDependentLookups)
                                            {
                                                SPField childField = srcList.Fields.GetFieldByInternalName(dependenFiled);

                                                SPFieldLookup childLookup = (SPFieldLookup)childField;

                                                String fIDDependField = destList.Fields.AddDependentLookup(childLookup.Title, newLookupInSite.Id);

                                                SPFieldLookup newChildLookupInSite = destList.Fields.GetFieldByInternalName(fIDDependField) as SPFieldLookup;

                                                newChildLookupInSite.LookupWebId = destWeb.ID;
                                                newChildLookupInSite.LookupField = destLookupListWithOutID.Fields.GetField(childLookup.LookupField).InternalName;
                                                newChildLookupInSite.Update();

                                                listView.ViewFields.Add(destList.Fields.GetField(fIDDependField));
                                                destWeb.Update();
                                            }

                                            listView.Update();
                                        }
                                        else
                                        {
                                            //If Field is managed metadata field
                                            if (field.TypeAsString == "TaxonomyFieldType" || field.TypeAsString == "TaxonomyFieldTypeMulti")
                                            {
                                                // A managed metadata column is rebuilt only across
                                                // site collections. Within the same site, the schema
                                                // is copied as is.
                                                if (srcsite.ID != destsite.ID)
                                                {
                                                    // Both term stores are looked up with the source
                                                    // column's SspId, once through a session on each
                                                    // site. The destination store is therefore the store
                                                    // with that same ID as seen from the destination
                                                    // site.
                                                    TaxonomyField taxfield = field as TaxonomyField;

                                                    //Open source site
                                                    TaxonomySession sessionSrc = new TaxonomySession(srcsite);

                                                    //Open destibation site

                                                    TaxonomySession sessionDest = new TaxonomySession(destsite);

                                                    //Reference of the source Termstore
                                                    TermStore termstoreSrc = sessionSrc.TermStores[taxfield.SspId];

                                                    //Reference of the destination Termstore
                                                    TermStore termstoreDest = sessionDest.TermStores[taxfield.SspId];

                                                    // The current user is made a term store
                                                    // administrator so that groups and term sets can be
                                                    // created. If this fails, it is logged and the work
                                                    // is still attempted.
                                                    try
                                                    {
                                                        // The login made administrator is
                                                        // destWeb.CurrentUser, the identity the destination
                                                        // web was opened under, not the currentUser argument
                                                        // passed to this method.
                                                        termstoreDest.AddTermStoreAdministrator(destWeb.CurrentUser.LoginName);
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        // This failure goes only to the logging service. The
                                                        // merge goes on, and a later term store step that
                                                        // needs the missing right fails and is logged for
                                                        // this column.
                                                        DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", "Cannot add permission for " + destWeb.CurrentUser.LoginName + " in the term store due to " + ex.Message);
                                                    }

                                                    //Identify weather a group with source group name exists in destination or not
                                                    var destGroup = from Group taxgrup in termstoreDest.Groups where taxgrup.Name == taxfield.Group select taxgrup.Name;

                                                    // A fresh ID is used for any new term set, so it
                                                    // cannot clash with the source term set's ID.
                                                    Guid termSetId = Guid.NewGuid();

                                                    // Groups are matched by name. The first branch
                                                    // creates the group and term set, copies the terms,
                                                    // and binds a new column to them.
                                                    if (destGroup.ToList().Count == 0)
                                                    {
                                                        //Create new group with source group name
                                                        Group group = termstoreDest.CreateGroup(field.Group);

                                                        //Get source termset
                                                        TermSet termset = termstoreSrc.GetTermSet(taxfield.TermSetId);

                                                        // The new group takes its name from the column's
                                                        // Group property, the same value the match above
                                                        // compared. CreateTermSet then gives the new term
                                                        // set the source term set's name.
                                                        group.CreateTermSet(termset.Name, termSetId);

                                                        // The TermSet returned by CreateTermSet is not kept.
                                                        // The set is read back from the store by its new ID
                                                        // so terms can be created on it.
                                                        TermSet termSetDest = termstoreDest.GetTermSet(termSetId);

                                                        // New terms are created in the destination store's
                                                        // default language, an LCID such as 1033, whatever
                                                        // languages the source labels used.
                                                        int languageCode = termstoreDest.DefaultLanguage;

                                                        List<string> terms = new List<string>();

                                                        //Using for each loop get all terms of source field
                                                        foreach (Term srcterm in termset.GetAllTerms())
                                                        {
                                                            //Fill list of those sourece terms
                                                            termSetDest.CreateTerm(srcterm.Name, languageCode);
                                                        }

                                                        // The created terms become visible only after
                                                        // CommitAll, and the column that is bound next needs
                                                        // them.
                                                        termstoreDest.CommitAll();
                                                        // The terms come from GetAllTerms, which includes
                                                        // nested terms, and each one was created directly
                                                        // under the new term set by name only. The column is
                                                        // built with CreateNewField from the source type
                                                        // name, so a TaxonomyFieldTypeMulti source gives a
                                                        // multi-value column.
                                                        TaxonomyField newManagedColumn = destList.Fields.CreateNewField(field.TypeAsString, field.Title) as TaxonomyField;
                                                        // SspId is taken from the destination store object,
                                                        // while the column's Group is set to the new group's
                                                        // name.
                                                        newManagedColumn.SspId = termstoreDest.Id;
                                                        newManagedColumn.Group = group.Name;
                                                        newManagedColumn.TermSetId = termSetDest.Id;
                                                        newManagedColumn.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                        newManagedColumn.Title = field.Title;
                                                        // Fields.Add stores the column on the list, and the
                                                        // list Update afterwards saves the list itself.
                                                        destList.Fields.Add(newManagedColumn);
                                                        destList.Update();
                                                    }
                                                    else
                                                    {
                                                        //Reference of destination group
                                                        var destGroups = from Group taxgrup in termstoreDest.Groups where taxgrup.Name == taxfield.Group select taxgrup;
                                                        // The group is known to exist here. The term set is
                                                        // matched inside it by name, and it is created and
                                                        // filled only when that name is missing.
                                                        Group g = destGroups.ToList()[0];

                                                        //Reference of source termset
                                                        TermSet t = termstoreSrc.GetTermSet(taxfield.TermSetId);

                                                        //Get all termset of destination group
                                                        var destgrupTermSet = from TermSet grupTSet in g.TermSets where grupTSet.Name == t.Name select grupTSet;

                                                        TermSet termset = null;

                                                        if (destgrupTermSet.ToList().Count == 0)
                                                        {
                                                            // A second fresh ID replaces the one made before the
                                                            // group check, which this branch does not otherwise
                                                            // use.
                                                            termSetId = Guid.NewGuid();

                                                            //Create termset if not exists in destination group
                                                            g.CreateTermSet(t.Name, termSetId);

                                                            //Reference of destination termset
                                                            termset = termstoreDest.GetTermSet(termSetId);

                                                            //Language code of destination termstore
                                                            int languageCode = termstoreDest.DefaultLanguage;

                                                            List<string> terms = new List<string>();

                                                            //Using for each loop get all terms of source's termset term's
                                                            foreach (Term srcterm in t.GetAllTerms())
                                                            {
                                                                //Fill list
                                                                termset.CreateTerm(srcterm.Name, languageCode);
                                                            }

                                                            // CommitAll runs only when terms were created. A
                                                            // term set found by name is used as it is, with
                                                            // whatever terms it already holds, and no source
                                                            // terms are added to it.
                                                            termstoreDest.CommitAll();
                                                        }
                                                        else
                                                        {
                                                            //Termset assign for newly created field
                                                            termset = destgrupTermSet.ToList()[0] as TermSet;
                                                        }

                                                        // In this branch the column's Group comes from the
                                                        // source column. Its term set is either the one just
                                                        // created or the one found by name.
                                                        TaxonomyField newManagedColumn = destList.Fields.CreateNewField(field.TypeAsString, field.Title) as TaxonomyField;
                                                        newManagedColumn.SspId = termstoreDest.Id;
                                                        newManagedColumn.Group = taxfield.Group;
                                                        newManagedColumn.TermSetId = termset.Id;
                                                        newManagedColumn.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                        newManagedColumn.Title = field.Title;
                                                        destList.Fields.Add(newManagedColumn);
                                                        destList.Update();
                                                    }

                                                    //Must always Add new field name in the default view of destination list.
                                                    SPView listView = destList.DefaultView;
                                                    // The new column is added to the default view by its
                                                    // title.
                                                    listView.ViewFields.Add(field.Title);
                                                    listView.Update();

                                                    destList.Update();
                                                }
                                                else
                                                {
                                                    destList.Fields.AddFieldAsXml(field.SchemaXml, true, SPAddFieldOptions.Default);
                                                }
                                            }
                                            else
                                            {
                                                //Create new field in destination list with source list fields
                                                destList.Fields.AddFieldAsXml(field.SchemaXml, true, SPAddFieldOptions.Default);
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++11");
                                        proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                        proxy.AddAuditObjectEntry(field.Title, destList.Title, "Field", destList.DefaultViewUrl);

                                        proxy.AddAuditDetailsEntry(field.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // Reached when building the log entry or the column test fails.
                                // Definition may then still describe the previous column or hold
                                // an entry from a nested merge.
                                proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                proxy.AddAuditObjectEntry(field.Title, destList.Title, "Field", destList.DefaultViewUrl);

                                proxy.AddAuditDetailsEntry(field.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++12");
                            }
                        }

                        //Get all items from source list
                        SPQuery query = new SPQuery();
                        query.ViewAttributes = "Scope=\"RecursiveAll\"";
                        if (queryGen != string.Empty || queryGen != null)
                        {
                            query.Query = queryGen;
                        }
                        // The row limit bounds each page, not the total. All matching items are
                        // read page by page until the position is null.
                        query.RowLimit = 1000;
                        do
                        {
                            // Unlike the document library branch, there is no Count test here. An
                            // empty page just runs no iterations, and on the first pass its null
                            // position ends the loop.
                            SPListItemCollection items = srcList.GetItems(query);

                            foreach (SPListItem item in items)
                            {
                                // This outer try per item covers the log entry, the paging update
                                // and the success entries. The inner try below covers the copy
                                // itself.
                                try
                                {
                                    //Log using single line transaction
                                    StringWriter writer = new StringWriter();
                                    DataTable dtAnnounce = new DataTable("CopySites");
                                    dtAnnounce.Columns.Add("SrcList");
                                    dtAnnounce.Columns.Add("DestList");
                                    dtAnnounce.Columns.Add("ItemName");
                                    DataRow drAnnounce = dtAnnounce.NewRow();
                                    drAnnounce["SrcList"] = srcList.Title;
                                    drAnnounce["DestList"] = destList.Title;
                                    drAnnounce["ItemName"] = item.DisplayName;
                                    dtAnnounce.Rows.Add(drAnnounce);
                                    dtAnnounce.WriteXml(writer);
                                    Definition = writer.ToString();

                                    try
                                    {
                                        SPQuery srcQry = new SPQuery();
                                        srcQry.ViewAttributes = "Scope=\"RecursiveAll\"";
                                        // RowLimit 100 caps the Title matches returned. For
                                        // example, if 150 destination items share the title, only
                                        // the first 100 get a version added, and the other 50 are
                                        // left alone.
                                        srcQry.RowLimit = 100;
                                        String FIELD_SCR_REF = "Title";
                                        // The destination item is matched on Title. When Title is
                                        // empty or shared, several items can match, and every
                                        // match then gets a version added.
                                        string srcQuery = string.Format("<Where><Eq><FieldRef Name='{0}'/><Value Type='Text'>{1}</Value></Eq></Where>", FIELD_SCR_REF, System.Security.SecurityElement.Escape(item.Title));
                                        srcQry.Query = srcQuery;
                                        SPListItemCollection srcListItems = destList.GetItems(srcQry);

                                        // When versioningIndex is 1 and matches exist, the source
                                        // item is added to each match as a new current version and
                                        // no new item is created. In every other case a new item
                                        // is added, even when a match exists.
                                        if (srcListItems.Count != 0 && versioningIndex == 1)
                                        {
                                            // On this path CurrentVersionAdder is the only step
                                            // for the source item. Attachments, permissions and
                                            // system columns are not handled by this method here.
                                            foreach (SPListItem srcListChild in srcListItems)
                                            {
                                                CurrentVersionAdder(item, srcListChild);
                                            }
                                        }
                                        else
                                        {

                                            //If source item is having versions
                                            //At the end it will finalise versions
                                            SPListItem destItem = destList.AddItem();

                                            // AddItem gives an unsaved item. With source
                                            // versioning on, MovingItemsWithVersions receives it
                                            // before any column, attachment or permission is set.
                                            if (srcList.EnableVersioning)
                                            {
                                                if (!destList.EnableVersioning)
                                                {
                                                    destList.EnableVersioning = true;
                                                    destList.Update();
                                                }
                                                if (srcList.EnableMinorVersions)
                                                {
                                                    if (!destList.EnableMinorVersions)
                                                    {
                                                        destList.EnableMinorVersions = true;
                                                        destList.Update();
                                                    }
                                                }

                                                // For versioned lists, the history is copied first.
                                                // The approval status is reset afterwards, so it
                                                // applies to the final version.
                                                MovingItemsWithVersions(item, destItem);
                                                SPModerationInformation modInfo = destItem.ModerationInformation;

                                                if (modInfo != null)
                                                {
                                                    SPModerationStatusType status = modInfo.Status;

                                                    if (status == SPModerationStatusType.Approved)
                                                    {
                                                        modInfo.Status = SPModerationStatusType.Pending;
                                                        destItem.UpdateOverwriteVersion();
                                                    }
                                                }

                                            }

                                            //Mergine attachment of source with destination
                                            SPAttachmentCollection attachcol = item.Attachments;

                                            // Attachments are added to destItem before its column
                                            // values, and they are written when the item is next
                                            // saved.
                                            if (attachcol.Count != 0)
                                            {
                                                foreach (string attach in attachcol)
                                                {
                                                    // Attachments are read from the source web through
                                                    // their URL prefix and added to the destination item
                                                    // under the same file name.
                                                    SPFile attachfile = item.ParentList.ParentWeb.GetFile(item.Attachments.UrlPrefix + attach);
                                                    // OpenBinary reads the whole attachment into memory,
                                                    // so each attachment is held as one byte array while
                                                    // it is copied.
                                                    Byte[] newAttachContent = attachfile.OpenBinary();
                                                    destItem.Attachments.Add(attach, newAttachContent);
                                                }
                                            }


                                            // This try wraps the column loop, the permission step
                                            // and SystemFieldsUpdate. A failure that escapes them
                                            // is logged with empty object and detail names.
                                            try
                                            {
                                                //For all other custom list fields update
                                                //Check if source field exists in destination field

                                                foreach (SPField field in srcList.Fields)
                                                {
                                                    //Log using single line transaction log
                                                    StringWriter writer2 = new StringWriter();
                                                    // A new entry is built for every column of every
                                                    // item. With 40 columns and 1000 items, Definition
                                                    // is rewritten 40,000 times on this path.
                                                    DataTable dtAnnounce2 = new DataTable("CopySites");
                                                    dtAnnounce2.Columns.Add("SrcList");
                                                    dtAnnounce2.Columns.Add("DestList");
                                                    dtAnnounce2.Columns.Add("fldName");
                                                    DataRow drAnnounce2 = dtAnnounce2.NewRow();
                                                    drAnnounce2["SrcList"] = srcList.Title;
                                                    drAnnounce2["DestList"] = destList.Title;
                                                    drAnnounce2["fldName"] = field.Title;
                                                    dtAnnounce2.Rows.Add(drAnnounce2);
                                                    dtAnnounce2.WriteXml(writer2);
                                                    // From here on Definition describes the column, not
                                                    // the item. The item's success entry further down
                                                    // therefore carries the last column's entry.
                                                    Definition = writer2.ToString();

                                                    try
                                                    {
                                                        // The value is read before the filter test, so a
                                                        // column the filter would skip can still raise an
                                                        // error here and be logged.
                                                        string copyData = field.GetFieldValueAsText(item[field.InternalName]);

                                                        FieldDisplayName = field.Title;

                                                        if (!field.Hidden && !field.EnforceUniqueValues && field.InternalName != "ID" && field.InternalName.ToLower() != "attachments" && !field.ReadOnlyField && destList.Fields.ContainsField(field.InternalName))
                                                        {
                                                            FieldValue = copyData;

                                                            if (copyData != string.Empty)
                                                            {
                                                                if (field.Type != SPFieldType.Invalid && field.Type != SPFieldType.Computed && field.Type != SPFieldType.User)
                                                                {
                                                                    destItem[field.InternalName] = ConvertValueToFieldType(field, copyData, destItem);
                                                                }
                                                                else
                                                                {
                                                                    // The special cases follow the document library
                                                                    // branch: business data, user, content type, then
                                                                    // single-value and multi-value taxonomy, each tested
                                                                    // on its own.
                                                                    if (field.TypeAsString == "BusinessData")
                                                                    {

                                                                        SPBusinessDataField busdatafld = (SPBusinessDataField)field;
                                                                        destItem[busdatafld.RelatedField] = ConvertValueToFieldType(field, copyData, destItem);
                                                                        destItem[field.InternalName] = ConvertValueToFieldType(field, copyData, destItem);
                                                                        string[] strSecondaryFields = busdatafld.GetSecondaryFieldsNames();
                                                                        if (strSecondaryFields.Length > 0)
                                                                        {
                                                                            foreach (string strSecField in strSecondaryFields)
                                                                            {
                                                                                copyData = field.GetFieldValueAsText(item[field.Title + ": " + strSecField]);
                                                                                destItem[field.Title + ": " + strSecField] = ConvertValueToFieldType(field, copyData, destItem);
                                                                            }

                                                                        }

                                                                    }

                                                                    if (field.Type == SPFieldType.User)
                                                                    {
                                                                        destItem[field.InternalName] = ConvertValueToFieldType(field, copyData, item);
                                                                    }

                                                                    if (field.InternalName == "ContentType")
                                                                    {
                                                                        destItem["ContentTypeId"] = ConvertValueToFieldType(field, copyData, destItem);
                                                                    }
                                                                    //Update managed metadata field if required
                                                                    if (field.TypeAsString == "TaxonomyFieldType")
                                                                    {
                                                                        destWeb.AllowUnsafeUpdates = true;
                                                                        // Taxonomy columns are resolved on destinationList,
                                                                        // which was opened by ID. The rest of this branch
                                                                        // uses destList.
                                                                        TaxonomyField taxonomyField = destinationList.Fields[field.Title] as TaxonomyField;

                                                                        // The session is opened on destsite, so labels are
                                                                        // resolved in the term store as seen from the
                                                                        // destination site collection.
                                                                        TaxonomySession session = new TaxonomySession(destsite);
                                                                        TermStore termStore = session.TermStores[taxonomyField.SspId];
                                                                        TermSet termSet = termStore.GetTermSet(taxonomyField.TermSetId);
                                                                        TermCollection terms = termSet.GetTerms(copyData, true);
                                                                        taxonomyField.SetFieldValue(destItem, terms[0]);
                                                                    }
                                                                    if (field.TypeAsString == "TaxonomyFieldTypeMulti")
                                                                    {
                                                                        destWeb.AllowUnsafeUpdates = true;
                                                                        TaxonomyField taxonomyField = destinationList.Fields[field.Title] as TaxonomyField;
                                                                        TaxonomySession session = new TaxonomySession(destsite);
                                                                        TermStore termStore = session.TermStores[taxonomyField.SspId];
                                                                        TermSet termSet = termStore.GetTermSet(taxonomyField.TermSetId);
                                                                        List<Term> terms1 = new List<Term>();
                                                                        foreach (string strItem in FieldValue.Split(';'))
                                                                        {
                                                                            TermCollection terms = termSet.GetTerms(strItem, true);
                                                                            // A multi-value text such as "A;B" with no term for
                                                                            // "B" throws at terms[0]. SetFieldValue is never
                                                                            // reached, and this column stays unset on the new
                                                                            // item.
                                                                            terms1.Add(terms[0]);

                                                                        }

                                                                        taxonomyField.SetFieldValue(destItem, terms1);

                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        // Column failures on this path name the column in
                                                        // the object entry and the item in the details
                                                        // entry.
                                                        proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                                        proxy.AddAuditObjectEntry(field.Title, destList.Title, "Field", destList.DefaultViewUrl);

                                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                                        DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++14");
                                                    }
                                                }

                                                //Create/Update role assignments in destination item with source item role assignments
                                                try
                                                {
                                                    if (item.HasUniqueRoleAssignments)
                                                    {
                                                        itemroleAssignments(item, destItem, srcWeb, destWeb);
                                                    }
                                                }
                                                catch (Exception ex)
                                                {
                                                    DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message);
                                                }

                                                // The new item's columns and system values are saved
                                                // through SystemFieldsUpdate. This branch has no
                                                // separate Update call on destItem.
                                                SystemFieldsUpdate(item, destItem);


                                            }
                                            catch (Exception ex)
                                            {
                                                // Logged with empty object and detail names. This
                                                // handler covers the column loop, the permission
                                                // step and SystemFieldsUpdate together.
                                                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++15");
                                                proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                                proxy.AddAuditObjectEntry("", destList.Title, "Field", destList.DefaultViewUrl);

                                                proxy.AddAuditDetailsEntry("", "", "", DateTime.UtcNow, ex.Message, "Error");
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        // Reached when the Title query, CurrentVersionAdder,
                                        // AddItem, the version copy, the approval reset or an
                                        // attachment fails. None of the later steps for this item
                                        // run.
                                        DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++16");
                                        proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                        proxy.AddAuditObjectEntry(item.DisplayName, destinationList.Title, "ListItem", item.Url);

                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                    }
                                    // A success entry is written after the inner try as well, so
                                    // an item whose inner step failed is logged as both an error
                                    // and a success.
                                    query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                                    proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                                    proxy.AddAuditObjectEntry(item.DisplayName, destinationList.Title, "ListItem", item.Url);

                                    proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, "Done", "Success");
                                }
                                catch (Exception ex)
                                {
                                    // The inner try covers the copy, so only failures in the log
                                    // entry, the paging update or the success entries reach this
                                    // handler.
                                    DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++17");
                                    proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                    proxy.AddAuditObjectEntry(item.DisplayName, destinationList.Title, "ListItem", item.Url);

                                    proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                }
                                // The position is stored both inside the try and after it, so the
                                // next page is found even when the try failed before setting it.
                                query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                            }
                        }
                        while (query.ListItemCollectionPosition != null);
                    }

                    //If source list is events list then event items are merged with their recurrence data
                    else if (srcList.BaseTemplate == SPListTemplateType.Events && destList.BaseTemplate == SPListTemplateType.Events)
                    {
                        //Get fields from source events list and merge with destination list
                        try
                        {
                            // The event list branch wraps its whole column loop in one try. An
                            // exception outside the per-column handler, such as while building the
                            // log entry, ends column merging for this list, and the item copy then
                            // starts. Read-only columns are skipped here, as well as hidden and
                            // unique-value ones.
                            foreach (SPField field in srcList.Fields)
                            {
                                //Log using single line transaction
                                StringWriter writer = new StringWriter();
                                DataTable dtAnnounce = new DataTable("CopySites");
                                dtAnnounce.Columns.Add("SrcList");
                                dtAnnounce.Columns.Add("DestList");
                                dtAnnounce.Columns.Add("fldName");
                                DataRow drAnnounce = dtAnnounce.NewRow();
                                drAnnounce["SrcList"] = srcList.Title;
                                drAnnounce["DestList"] = destList.Title;
                                drAnnounce["fldName"] = field.Title;
                                dtAnnounce.Rows.Add(drAnnounce);
                                dtAnnounce.WriteXml(writer);
                                Definition = writer.ToString();

                                //Check if source field exists in destination field
                                if (!destList.Fields.ContainsField(field.InternalName) && !field.Hidden && !field.EnforceUniqueValues && !field.ReadOnlyField)
                                {
                                    try
                                    {
                                        //If source field type is lookup and source web id is not equal to destination web id
                                        if (field.Type == SPFieldType.Lookup && (srcWeb.ID != destWeb.ID))
                                        {
                                            SPFieldLookup lookup = field as SPFieldLookup;

                                            // An event list's lookup into another web follows the
                                            // same steps as in the document library branch,
                                            // including the nested merge of its target list.
                                            SPList targetList = srcWeb.Lists[new Guid(lookup.LookupList)];

                                            //Check if look up list exists in destination web
                                            var destLookupList = from SPList lukupList in destWeb.Lists where lukupList.Title == targetList.Title select new { ListName = lukupList.Title };
                                            if (destLookupList.ToList().Count == 0)
                                            {
                                                //If not exists then create lookup list in destination web
                                                destWeb.Lists.Add(targetList.Title, targetList.Description, targetList.BaseTemplate);
                                                destWeb.Update();
                                            }

                                            SPList list = srcWeb.Lists[targetList.Title];
                                            SPField fromField = list.Fields.GetField(lookup.LookupField);

                                            List<string> listNames = new List<string>();
                                            listNames.Add(targetList.Title);

                                            if (!listsInMerge.Contains(targetList.ID))
                                            {
                                                MergingLists(srcsiteid, destsiteid, srcwebid, destwebid, currentUser, targetList.Title, targetList.Title, versioningIndex, permissionsMigrate, viewsMigrate, queryValues);
                                            }


                                            //Get uptodate lookup field list from destination web
                                            SPList destLookupListWithOutID = destWeb.Lists.TryGetList(targetList.Title);

                                            SPFieldLookup parentLookup = (SPFieldLookup)srcList.Fields[field.Title];

                                            //Create lookup field in destination list
                                            String fIDField = destList.Fields.AddLookup(field.Title, destLookupListWithOutID.ID, field.Required);

                                            //Get newly created lookup field
                                            SPFieldLookup newLookupInSite = (SPFieldLookup)destList.Fields.GetFieldByInternalName(fIDField);
                                            newLookupInSite.Title = field.Title;
                                            newLookupInSite.AllowMultipleValues = parentLookup.AllowMultipleValues;
                                            newLookupInSite.LookupWebId = destWeb.ID;
                                            newLookupInSite.LookupField = destLookupListWithOutID.Fields[fromField.Title].InternalName;
                                            newLookupInSite.StaticName = field.StaticName;
                                            newLookupInSite.Update();

                                            //Create defualt view for destination list
                                            SPView listView = destList.DefaultView;
                                            listView.ViewFields.Add(destList.Fields.GetField(fIDField));
                                            destWeb.Update();

                                            List<string> listDependentLookups = parentLookup.GetDependentLookupInternalNames();

                                            foreach (string dependenFiled in listDependentLookups)
                                            {
                                                SPField childField = srcList.Fields.GetFieldByInternalName(dependenFiled);

                                                SPFieldLookup childLookup = (SPFieldLookup)childField;

                                                String fIDDependField = destList.Fields.AddDependentLookup(childLookup.Title, newLookupInSite.Id);

                                                SPFieldLookup newChildLookupInSite = destList.Fields.GetFieldByInternalName(fIDDependField) as SPFieldLookup;

                                                newChildLookupInSite.LookupWebId = destWeb.ID;
                                                newChildLookupInSite.LookupField = destLookupListWithOutID.Fields.GetField(childLookup.LookupField).InternalName;
                                                newChildLookupInSite.Update();

                                                listView.ViewFields.Add(destList.Fields.GetField(fIDDependField));
                                                destWeb.Update();
                                            }

                                            listView.Update();
                                        }
                                        else
                                        {
                                            //If Field is managed metadata field
                                            if (field.TypeAsString == "TaxonomyFieldType" || field.TypeAsString == "TaxonomyFieldTypeMulti")
                                            {
                                                // The managed metadata steps here match the custom
                                                // list branch: the column is rebuilt across site
                                                // collections and added from its schema within one.
                                                if (srcsite.ID != destsite.ID)
                                                {
                                                    TaxonomyField taxfield = field as TaxonomyField;

                                                    TaxonomySession sessionSrc = new TaxonomySession(srcsite);
                                                    TaxonomySession sessionDest = new TaxonomySession(destsite);
                                                    TermStore termstoreSrc = sessionSrc.TermStores[taxfield.SspId];
                                                    TermStore termstoreDest = sessionDest.TermStores[taxfield.SspId];


                                                    try
                                                    {
                                                        termstoreDest.AddTermStoreAdministrator(destWeb.CurrentUser.LoginName);
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", "Cannot add permission for " + destWeb.CurrentUser.LoginName + " in the term store due to " + ex.Message);
                                                    }

                                                    // Group names are compared with ==, so a group that
                                                    // differs only in case counts as missing.
                                                    // CreateGroup is then asked to create one with the
                                                    // column's spelling.
                                                    var destGroup = from Group taxgrup in termstoreDest.Groups where taxgrup.Name == taxfield.Group select taxgrup.Name;
                                                    Guid termSetId = Guid.NewGuid();
                                                    if (destGroup.ToList().Count == 0)
                                                    {
                                                        Group group = termstoreDest.CreateGroup(field.Group);

                                                        TermSet termset = termstoreSrc.GetTermSet(taxfield.TermSetId);

                                                        group.CreateTermSet(termset.Name, termSetId);

                                                        TermSet termSetDest = termstoreDest.GetTermSet(termSetId);

                                                        int languageCode = termstoreDest.DefaultLanguage;

                                                        List<string> terms = new List<string>();

                                                        foreach (Term srcterm in termset.GetAllTerms())
                                                        {
                                                            termSetDest.CreateTerm(srcterm.Name, languageCode);
                                                        }

                                                        termstoreDest.CommitAll();
                                                        TaxonomyField newManagedColumn = destList.Fields.CreateNewField(field.TypeAsString, field.Title) as TaxonomyField;
                                                        newManagedColumn.SspId = termstoreDest.Id;
                                                        newManagedColumn.Group = group.Name;
                                                        newManagedColumn.TermSetId = termSetDest.Id;
                                                        newManagedColumn.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                        newManagedColumn.Title = field.Title;
                                                        destList.Fields.Add(newManagedColumn);
                                                        destList.Update();
                                                    }
                                                    else
                                                    {
                                                        var destGroups = from Group taxgrup in termstoreDest.Groups where taxgrup.Name == taxfield.Group select taxgrup;
                                                        // ToList()[0] takes the first group with that name.
                                                        // This branch is only entered when the first query
                                                        // found at least one.
                                                        Group g = destGroups.ToList()[0];

                                                        TermSet t = termstoreSrc.GetTermSet(taxfield.TermSetId);

                                                        var destgrupTermSet = from TermSet grupTSet in g.TermSets where grupTSet.Name == t.Name select grupTSet;

                                                        TermSet termset1 = null;

                                                        if (destgrupTermSet.ToList().Count == 0)
                                                        {
                                                            termSetId = Guid.NewGuid();

                                                            g.CreateTermSet(t.Name, termSetId);

                                                            termset1 = termstoreDest.GetTermSet(termSetId);

                                                            int languageCode = termstoreDest.DefaultLanguage;

                                                            List<string> terms = new List<string>();

                                                            foreach (Term srcterm in t.GetAllTerms())
                                                            {
                                                                termset1.CreateTerm(srcterm.Name, languageCode);
                                                            }

                                                            termstoreDest.CommitAll();
                                                        }
                                                        else
                                                        {
                                                            // When several term sets in the group share the
                                                            // source name, the first one returned is used.
                                                            termset1 = destgrupTermSet.ToList()[0] as TermSet;
                                                        }

                                                        TaxonomyField newManagedColumn = destList.Fields.CreateNewField(field.TypeAsString, field.Title) as TaxonomyField;
                                                        newManagedColumn.SspId = termstoreDest.Id;
                                                        newManagedColumn.Group = taxfield.Group;
                                                        newManagedColumn.TermSetId = termset1.Id;
                                                        newManagedColumn.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                        newManagedColumn.Title = field.Title;
                                                        destList.Fields.Add(newManagedColumn);
                                                        destList.Update();
                                                    }
                                                    SPView listView = destList.DefaultView;
                                                    listView.ViewFields.Add(field.Title);
                                                    listView.Update();
                                                    destList.Update();
                                                }
                                                else
                                                {
                                                    destList.Fields.AddFieldAsXml(field.SchemaXml, true, SPAddFieldOptions.Default);
                                                }
                                            }
                                            else
                                            {
                                                destList.Fields.AddFieldAsXml(field.SchemaXml, true, SPAddFieldOptions.Default);
                                            }
                                        }

                                    }
                                    catch (Exception ex)
                                    {
                                        DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++33");
                                        proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                        proxy.AddAuditObjectEntry(field.Title, destList.Title, "Field", destList.DefaultViewUrl);

                                        proxy.AddAuditDetailsEntry(field.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // The failing column is not known in this handler, so the entries
                            // carry empty names and only Definition points at it.
                            DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++34");
                            proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                            proxy.AddAuditObjectEntry("", destList.Title, "Field", destList.DefaultViewUrl);

                            proxy.AddAuditDetailsEntry("", "", "", DateTime.UtcNow, ex.Message, "Error");
                        }

                        //Source list
                        SPList srclist = srcWeb.Lists[srcList.ID];

                        //Destination list
                        SPList destinationList = destWeb.Lists[destList.ID];

                        //Get all items of source list
                        SPQuery query = new SPQuery();
                        query.ViewAttributes = "Scope=\"RecursiveAll\"";
                        if (queryGen != string.Empty || queryGen != null)
                        {
                            query.Query = queryGen;
                        }
                        query.RowLimit = 1000;
                        do
                        {
                            // Here the whole page sits in one try, so an exception outside the
                            // per-item handler ends the rest of this page. The loop then goes on
                            // from the position stored last.
                            SPListItemCollection items = srcList.GetItems(query);

                            try
                            {
                                foreach (SPListItem item in items)
                                {
                                    try
                                    {
                                        //Log using single line transaction
                                        StringWriter writer = new StringWriter();
                                        DataTable dtAnnounce = new DataTable("CopySites");
                                        dtAnnounce.Columns.Add("SrcList");
                                        dtAnnounce.Columns.Add("DestList");
                                        dtAnnounce.Columns.Add("ItemName");
                                        DataRow drAnnounce = dtAnnounce.NewRow();
                                        drAnnounce["SrcList"] = srcList.Title;
                                        drAnnounce["DestList"] = destList.Title;
                                        drAnnounce["ItemName"] = item.DisplayName;
                                        dtAnnounce.Rows.Add(drAnnounce);
                                        dtAnnounce.WriteXml(writer);
                                        Definition = writer.ToString();


                                        SPQuery srcQry = new SPQuery();
                                        srcQry.ViewAttributes = "Scope=\"RecursiveAll\"";
                                        // Events are matched by Title only. Two recurring meetings
                                        // with the same title in the destination both match a
                                        // source event of that title, and with versioningIndex 1
                                        // both get a version added.
                                        srcQry.RowLimit = 100;
                                        String FIELD_SCR_REF = "Title";
                                        string srcQuery = string.Format("<Where><Eq><FieldRef Name='{0}'/><Value Type='Text'>{1}</Value></Eq></Where>", FIELD_SCR_REF, System.Security.SecurityElement.Escape(item.Title));
                                        srcQry.Query = srcQuery;
                                        SPListItemCollection srcListItems = destList.GetItems(srcQry);

                                        // With versioningIndex 1 and a match, recurrence data,
                                        // attachments and event columns are not copied by this
                                        // method. Only CurrentVersionAdder runs.
                                        if (srcListItems.Count != 0 && versioningIndex == 1)
                                        {
                                            foreach (SPListItem srcListChild in srcListItems)
                                            {
                                                CurrentVersionAdder(item, srcListChild);
                                            }
                                        }
                                        else
                                        {

                                            //If source item is having versions
                                            //At the end it will finalise versions
                                            SPListItem destItem = destList.AddItem();

                                            // In this branch, approval is reset before the history
                                            // is copied.
                                            SPModerationInformation modInfo = destItem.ModerationInformation;

                                            if (modInfo != null)
                                            {
                                                SPModerationStatusType status = modInfo.Status;

                                                if (status == SPModerationStatusType.Approved)
                                                {
                                                    modInfo.Status = SPModerationStatusType.Pending;
                                                    destItem.UpdateOverwriteVersion();
                                                }
                                            }

                                            if (srcList.EnableVersioning)
                                            {
                                                if (!destList.EnableVersioning)
                                                {
                                                    destList.EnableVersioning = true;
                                                    destList.Update();
                                                }
                                                if (srcList.EnableMinorVersions)
                                                {
                                                    if (!destList.EnableMinorVersions)
                                                    {
                                                        destList.EnableMinorVersions = true;
                                                        destList.Update();
                                                    }
                                                }

                                                MovingItemsWithVersions(item, destItem);
                                            }

                                            //Mergine attachment of source with destination
                                            SPAttachmentCollection attachcol = item.Attachments;

                                            if (attachcol.Count != 0)
                                            {
                                                foreach (string attach in attachcol)
                                                {
                                                    SPFile attachfile = item.ParentList.ParentWeb.GetFile(item.Attachments.UrlPrefix + attach);
                                                    Byte[] newAttachContent = attachfile.OpenBinary();
                                                    destItem.Attachments.Add(attach, newAttachContent);
                                                }
                                            }

                                            //Copy event specific fields
                                            destItem["Location"] = item["Location"];
                                            // These columns are copied as raw values, not through
                                            // ConvertValueToFieldType. Dates keep their DateTime
                                            // values, and the all-day flag keeps its stored form.
                                            destItem["Start Time"] = item["Start Time"];
                                            destItem["End Time"] = item["End Time"];
                                            destItem["Description"] = item["Description"];
                                            destItem["Title"] = item["Title"];
                                            destItem["fAllDayEvent"] = item["fAllDayEvent"];
                                            // Each copy gets a new UID, so the destination
                                            // calendar does not hold two events with the same
                                            // identifier.
                                            destItem["UID"] = Guid.NewGuid();

                                            // Recurrence is read as text. When it equals "true",
                                            // the event type, time zone, recurrence pattern XML
                                            // and time zone XML are copied, so the destination
                                            // keeps the series.
                                            string recurrenceString = item["Recurrence"].ToString();
                                            // The text is lowercased, so "True" and "true" both
                                            // count. Any other text, such as "False", leaves the
                                            // copy as a single event without recurrence columns.
                                            if (recurrenceString.ToLower() == "true")
                                            {
                                                // EventType is parsed as an integer. A null value
                                                // throws here, and the event is then logged as
                                                // failed.
                                                destItem["EventType"] = int.Parse(item["EventType"].ToString());
                                                // TimeZone is copied as text, and Recurrence is set
                                                // to 1 to mark the destination item as recurring.
                                                destItem["TimeZone"] = item["TimeZone"].ToString();
                                                destItem["Recurrence"] = 1;

                                                // srcList.Fields["RecurrenceData"] throws when the
                                                // source list has no such column, and the event is
                                                // then logged as failed.
                                                SPField recurdata = srcList.Fields["RecurrenceData"];

                                                String RECURRENCEDataValue = recurdata.GetFieldValueAsText(item["RecurrenceData"]);

                                                SPField recurdata1 = srcList.Fields["XMLTZone"];

                                                destItem["RecurrenceData"] = RECURRENCEDataValue;

                                                String RECURRENCEDataValue2 = recurdata1.GetFieldValueAsText(item["XMLTZone"]);

                                                destItem["XMLTZone"] = RECURRENCEDataValue2;
                                            }


                                            // The generic copy runs after the event columns above.
                                            // Its filter leaves out End Time, fAllDayEvent,
                                            // WorkspaceLink and Recurrence-type columns, but not
                                            // Start Time, Location, Description or Title. Those
                                            // are written a second time from their converted text
                                            // when non-empty.
                                            foreach (SPField field in srclist.Fields)
                                            {
                                                String copyData = "";
                                                try
                                                {
                                                    // A value that cannot be read stays empty, and that
                                                    // column is skipped.
                                                    copyData = field.GetFieldValueAsText(item[field.InternalName]);
                                                }
                                                catch
                                                {
                                                }

                                                FieldDisplayName = field.Title;

                                                // Columns already set above or tied to recurrence
                                                // are left out here, so the generic copy does not
                                                // overwrite them.
                                                if (!field.Hidden && !field.EnforceUniqueValues && field.InternalName != "ID" && field.InternalName.ToLower() != "attachments" && !field.ReadOnlyField && destList.Fields.ContainsField(field.InternalName) && field.InternalName != "WorkspaceLink" && field.Title != "End Time" && field.InternalName != "fAllDayEvent" && field.Type != SPFieldType.Recurrence)
                                                {
                                                    // The event branch has no try per column. A failing
                                                    // conversion ends this item's copy before
                                                    // SystemUpdate, and the whole item is logged as
                                                    // failed.
                                                    FieldValue = copyData;

                                                    if (copyData != string.Empty)
                                                    {
                                                        if (field.Type != SPFieldType.Invalid && field.Type != SPFieldType.Computed && field.Type != SPFieldType.User)
                                                        {
                                                            destItem[field.InternalName] = ConvertValueToFieldType(field, copyData, destItem);
                                                        }
                                                        else
                                                        {
                                                            if (field.TypeAsString == "BusinessData")
                                                            {
                                                                SPBusinessDataField busdatafld = (SPBusinessDataField)field;
                                                                destItem[busdatafld.RelatedField] = ConvertValueToFieldType(field, copyData, destItem);
                                                                destItem[field.InternalName] = ConvertValueToFieldType(field, copyData, destItem);

                                                                string[] strSecondaryFields = busdatafld.GetSecondaryFieldsNames();
                                                                if (strSecondaryFields.Length > 0)
                                                                {
                                                                    foreach (string strSecField in strSecondaryFields)
                                                                    {
                                                                        copyData = field.GetFieldValueAsText(item[field.Title + ": " + strSecField]);
                                                                        destItem[field.Title + ": " + strSecField] = ConvertValueToFieldType(field, copyData, destItem);
                                                                    }

                                                                }

                                                            }

                                                            if (field.Type == SPFieldType.User)
                                                            {
                                                                destItem[field.InternalName] = ConvertValueToFieldType(field, copyData, item);
                                                            }

                                                            if (field.InternalName == "ContentType")
                                                            {
                                                                destItem["ContentTypeId"] = ConvertValueToFieldType(field, copyData, destItem);
                                                            }

                                                            if (field.TypeAsString == "TaxonomyFieldType")
                                                            {
                                                                destWeb.AllowUnsafeUpdates = true;
                                                                TaxonomyField taxonomyField = destinationList.Fields[field.Title] as TaxonomyField;
                                                                TaxonomySession session = new TaxonomySession(destsite);
                                                                TermStore termStore = session.TermStores[taxonomyField.SspId];
                                                                TermSet termSet = termStore.GetTermSet(taxonomyField.TermSetId);
                                                                TermCollection terms = termSet.GetTerms(copyData, true);

                                                                taxonomyField.SetFieldValue(destItem, terms[0]);
                                                            }
                                                            if (field.TypeAsString == "TaxonomyFieldTypeMulti")
                                                            {
                                                                destWeb.AllowUnsafeUpdates = true;
                                                                TaxonomyField taxonomyField = destinationList.Fields[field.Title] as TaxonomyField;
                                                                TaxonomySession session = new TaxonomySession(destsite);
                                                                TermStore termStore = session.TermStores[taxonomyField.SspId];
                                                                TermSet termSet = termStore.GetTermSet(taxonomyField.TermSetId);
                                                                List<Term> terms1 = new List<Term>();
                                                                foreach (string strItem in FieldValue.Split(';'))
                                                                {
                                                                    TermCollection terms = termSet.GetTerms(strItem, true);
                                                                    terms1.Add(terms[0]);

                                                                }

                                                                taxonomyField.SetFieldValue(destItem, terms1);

                                                            }
                                                        }
                                                    }


                                                }
                                            }

                                            // Everything is saved once, without a new version,
                                            // before permissions and system columns are applied.
                                            destItem.SystemUpdate(false);

                                            //Update item permissions in destination item with source item permission if required or enabled
                                            try
                                            {
                                                if (item.HasUniqueRoleAssignments)
                                                {
                                                    itemroleAssignments(item, destItem, srcWeb, destWeb);
                                                }
                                            }
                                            catch (Exception ex)
                                            {
                                                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message);
                                            }

                                            SystemFieldsUpdate(item, destItem);
                                        }

                                        query.ListItemCollectionPosition = items.ListItemCollectionPosition;

                                        // Success entries on this path point at the destination
                                        // list's default view URL, where the custom list and issue
                                        // branches use the source item's URL.
                                        proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                                        proxy.AddAuditObjectEntry(item.DisplayName, destinationList.Title, "ListItem", destinationList.DefaultViewUrl);

                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, "Done", "Success");
                                    }
                                    catch (Exception ex)
                                    {
                                        DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++35");
                                        proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                        proxy.AddAuditObjectEntry(item.DisplayName, destinationList.Title, "ListItem", destinationList.DefaultViewUrl);

                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                    }
                                    query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                                }
                            }
                            catch (Exception ex)
                            {
                                // Reached when enumerating the page fails. The entries carry no
                                // item name, and the rest of the page's items are not copied.
                                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++36");
                                proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                proxy.AddAuditObjectEntry("", destinationList.Title, "ListItem", destinationList.DefaultViewUrl);

                                proxy.AddAuditDetailsEntry("", "", "", DateTime.UtcNow, ex.Message, "Error");
                            }
                        }
                        while (query.ListItemCollectionPosition != null);
                    }

                    //If source and destination lists are issue tracking lists
                    else if (srcList.BaseType == SPBaseType.Issue && destList.BaseType == SPBaseType.Issue && !(srcList.BaseTemplate == SPListTemplateType.DiscussionBoard) && !(srcList.BaseTemplate == SPListTemplateType.Events))
                    {

                        //Get source list
                        SPList srclist = srcWeb.Lists[srcListId];

                        //Get destination list
                        SPList destinationList = destWeb.Lists[destlistId];

                        //Merge all list fields
                        foreach (SPField field in srcList.Fields)
                        {
                            // The issue list branch repeats the custom list steps for lists whose
                            // base type is Issue: the same column filter, the same Title matching
                            // and the same new-item path.
                            try
                            {
                                //Log using single line transaction
                                StringWriter writer = new StringWriter();
                                DataTable dtAnnounce = new DataTable("CopySites");
                                dtAnnounce.Columns.Add("SrcList");
                                dtAnnounce.Columns.Add("DestList");
                                dtAnnounce.Columns.Add("fldName");
                                DataRow drAnnounce = dtAnnounce.NewRow();
                                drAnnounce["SrcList"] = srcList.Title;
                                drAnnounce["DestList"] = destList.Title;
                                drAnnounce["fldName"] = field.Title;
                                dtAnnounce.Rows.Add(drAnnounce);
                                dtAnnounce.WriteXml(writer);
                                Definition = writer.ToString();

                                //Check if source field exists in destination field
                                if (!destList.Fields.ContainsField(field.InternalName) && !field.Hidden && !field.EnforceUniqueValues)
                                {
                                    try
                                    {
                                        //If source field type is lookup and source web id is not equal to destination web id
                                        if (field.Type == SPFieldType.Lookup && (srcWeb.ID != destWeb.ID))
                                        {
                                            SPFieldLookup lookup = field as SPFieldLookup;

                                            SPList targetList = srcWeb.Lists[new Guid(lookup.LookupList)];

                                            //Check if look up list exists in destination web
                                            var destLookupList = from SPList lukupList in destWeb.Lists where lukupList.Title == targetList.Title select new { ListName = lukupList.Title };
                                            if (destLookupList.ToList().Count == 0)
                                            {
                                                //If not exists then create lookup list in destination web
                                                destWeb.Lists.Add(targetList.Title, targetList.Description, targetList.BaseTemplate);
                                                destWeb.Update();
                                            }

                                            SPList list = srcWeb.Lists[targetList.Title];
                                            SPField fromField = list.Fields.GetField(lookup.LookupField);

                                            List<string> listNames = new List<string>();
                                            listNames.Add(targetList.Title);

                                            if (!listsInMerge.Contains(targetList.ID))
                                            {
                                                MergingLists(srcsiteid, destsiteid, srcwebid, destwebid, currentUser, targetList.Title, targetList.Title, versioningIndex, permissionsMigrate, viewsMigrate, queryValues);
                                            }


                                            //Get uptodate lookup list from destination web
                                            SPList destLookupListWithOutID = destWeb.Lists.TryGetList(targetList.Title);

                                            SPFieldLookup parentLookup = (SPFieldLookup)srcList.Fields[field.Title];

                                            //Create lookup field in destination list
                                            String fIDField = destList.Fields.AddLookup(field.Title, destLookupListWithOutID.ID, field.Required);

                                            //Get newly created lookup field
                                            SPFieldLookup newLookupInSite = (SPFieldLookup)destList.Fields.GetFieldByInternalName(fIDField);
                                            newLookupInSite.Title = field.Title;
                                            newLookupInSite.AllowMultipleValues = parentLookup.AllowMultipleValues;
                                            newLookupInSite.LookupWebId = destWeb.ID;
                                            newLookupInSite.LookupField = destLookupListWithOutID.Fields[fromField.Title].InternalName;
                                            newLookupInSite.StaticName = field.StaticName;
                                            newLookupInSite.Update();

                                            //Creat default view for destination list
                                            SPView listView = destList.DefaultView;
                                            listView.ViewFields.Add(destList.Fields.GetField(fIDField));
                                            destWeb.Update();

                                            List<string> listDependentLookups = parentLookup.GetDependentLookupInternalNames();

                                            foreach (string dependenFiled in listDependentLookups)
                                            {
                                                SPField childField = srcList.Fields.GetFieldByInternalName(dependenFiled);

                                                SPFieldLookup childLookup = (SPFieldLookup)childField;

                                                String fIDDependField = destList.Fields.AddDependentLookup(childLookup.Title, newLookupInSite.Id);

                                                SPFieldLookup newChildLookupInSite = destList.Fields.GetFieldByInternalName(fIDDependField) as SPFieldLookup;

                                                newChildLookupInSite.LookupWebId = destWeb.ID;
                                                newChildLookupInSite.LookupField = destLookupListWithOutID.Fields.GetField(childLookup.LookupField).InternalName;
                                                newChildLookupInSite.Update();

                                                listView.ViewFields.Add(destList.Fields.GetField(fIDDependField));
                                                destWeb.Update();
                                            }

                                            listView.Update();
                                        }
                                        else
                                        {
                                            //If source field is managed field and source site and destination site are not same.
                                            if (field.TypeAsString == "TaxonomyFieldType" || field.TypeAsString == "TaxonomyFieldTypeMulti")
                                            {
                                                if (srcsite.ID != destsite.ID)
                                                {
                                                    TaxonomyField taxfield = field as TaxonomyField;

                                                    TaxonomySession sessionSrc = new TaxonomySession(srcsite);
                                                    TaxonomySession sessionDest = new TaxonomySession(destsite);


                                                    TermStore termstoreSrc = sessionSrc.TermStores[taxfield.SspId];
                                                    TermStore termstoreDest = sessionDest.TermStores[taxfield.SspId];


                                                    try
                                                    {
                                                        termstoreDest.AddTermStoreAdministrator(destWeb.CurrentUser.LoginName);
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", "Cannot add permission for " + destWeb.CurrentUser.LoginName + " in the term store due to " + ex.Message);
                                                    }

                                                    var destGroup = from Group taxgrup in termstoreDest.Groups where taxgrup.Name == taxfield.Group select taxgrup.Name;
                                                    Guid termSetId = Guid.NewGuid();
                                                    if (destGroup.ToList().Count == 0)
                                                    {
                                                        Group group = termstoreDest.CreateGroup(field.Group);

                                                        TermSet termset = termstoreSrc.GetTermSet(taxfield.TermSetId);

                                                        group.CreateTermSet(termset.Name, termSetId);

                                                        TermSet termSetDest = termstoreDest.GetTermSet(termSetId);

                                                        int languageCode = termstoreDest.DefaultLanguage;

                                                        List<string> terms = new List<string>();

                                                        foreach (Term srcterm in termset.GetAllTerms())
                                                        {
                                                            termSetDest.CreateTerm(srcterm.Name, languageCode);
                                                        }

                                                        termstoreDest.CommitAll();
                                                        TaxonomyField newManagedColumn = destList.Fields.CreateNewField(field.TypeAsString, field.Title) as TaxonomyField;
                                                        newManagedColumn.SspId = termstoreDest.Id;
                                                        newManagedColumn.Group = group.Name;
                                                        newManagedColumn.TermSetId = termSetDest.Id;
                                                        newManagedColumn.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                        newManagedColumn.Title = field.Title;
                                                        destList.Fields.Add(newManagedColumn);
                                                        destList.Update();
                                                    }
                                                    else
                                                    {
                                                        var destGroups = from Group taxgrup in termstoreDest.Groups where taxgrup.Name == taxfield.Group select taxgrup;
                                                        Group g = destGroups.ToList()[0];

                                                        TermSet t = termstoreSrc.GetTermSet(taxfield.TermSetId);

                                                        var destgrupTermSet = from TermSet grupTSet in g.TermSets where grupTSet.Name == t.Name select grupTSet;

                                                        TermSet termset1 = null;

                                                        if (destgrupTermSet.ToList().Count == 0)
                                                        {
                                                            termSetId = Guid.NewGuid();

                                                            g.CreateTermSet(t.Name, termSetId);

                                                            termset1 = termstoreDest.GetTermSet(termSetId);

                                                            int languageCode = termstoreDest.DefaultLanguage;

                                                            List<string> terms = new List<string>();

                                                            foreach (Term srcterm in t.GetAllTerms())
                                                            {
                                                                termset1.CreateTerm(srcterm.Name, languageCode);
                                                            }

                                                            termstoreDest.CommitAll();
                                                        }
                                                        else
                                                        {
                                                            termset1 = destgrupTermSet.ToList()[0] as TermSet;
                                                        }

                                                        TaxonomyField newManagedColumn = destList.Fields.CreateNewField(field.TypeAsString, field.Title) as TaxonomyField;
                                                        newManagedColumn.SspId = termstoreDest.Id;
                                                        newManagedColumn.Group = taxfield.Group;
                                                        newManagedColumn.TermSetId = termset1.Id;
                                                        newManagedColumn.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                        newManagedColumn.Title = field.Title;
                                                        destList.Fields.Add(newManagedColumn);
                                                        destList.Update();
                                                    }

                                                    //Must always Add new field name in the default view of destination list.
                                                    SPView listView = destList.DefaultView;
                                                    listView.ViewFields.Add(field.Title);
                                                    listView.Update();
                                                    destList.Update();
                                                }
                                                else
                                                {
                                                    destList.Fields.AddFieldAsXml(field.SchemaXml, true, SPAddFieldOptions.Default);
                                                }
                                            }
                                            else
                                            {
                                                //Create new field in destination list with source list fields
                                                destList.Fields.AddFieldAsXml(field.SchemaXml, true, SPAddFieldOptions.Default);
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++18");
                                        proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                        proxy.AddAuditObjectEntry(field.Title, destList.Title, "Field", destList.DefaultViewUrl);

                                        proxy.AddAuditDetailsEntry(field.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                proxy.AddAuditObjectEntry(field.Title, destList.Title, "Field", destList.DefaultViewUrl);

                                proxy.AddAuditDetailsEntry(field.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++19");
                            }
                        }

                        //Get all items from src list
                        SPQuery query = new SPQuery();
                        query.ViewAttributes = "Scope=\"RecursiveAll\"";
                        if (queryGen != string.Empty || queryGen != null)
                        {
                            query.Query = queryGen;
                        }
                        query.RowLimit = 1000;
                        do
                        {
                            SPListItemCollection items = srcList.GetItems(query);

                            foreach (SPListItem item in items)
                            {
                                try
                                {
                                    //Log using single line transaction log
                                    StringWriter writer = new StringWriter();
                                    DataTable dtAnnounce = new DataTable("CopySites");
                                    dtAnnounce.Columns.Add("SrcList");
                                    dtAnnounce.Columns.Add("DestList");
                                    dtAnnounce.Columns.Add("ItemName");
                                    DataRow drAnnounce = dtAnnounce.NewRow();
                                    drAnnounce["SrcList"] = srcList.Title;
                                    drAnnounce["DestList"] = destList.Title;
                                    drAnnounce["ItemName"] = item.DisplayName;
                                    dtAnnounce.Rows.Add(drAnnounce);
                                    dtAnnounce.WriteXml(writer);
                                    Definition = writer.ToString();

                                    try
                                    {
                                        // Issues are matched on Title, as in the custom list
                                        // branch.
                                        SPQuery eventSubquery = new SPQuery();
                                        eventSubquery.ViewAttributes = "Scope=\"RecursiveAll\"";
                                        // The variable names differ from the custom list branch,
                                        // but the query is the same Title match, limited to 100
                                        // destination items.
                                        eventSubquery.RowLimit = 100;
                                        String FIELD_SUBJ = "Title";
                                        string eventSubqueryValue = string.Format("<Where><Eq><FieldRef Name='{0}'/><Value Type='Text'>{1}</Value></Eq></Where>", FIELD_SUBJ, System.Security.SecurityElement.Escape(item.Title));
                                        eventSubquery.Query = eventSubqueryValue;
                                        SPListItemCollection matchedItems = destList.GetItems(eventSubquery);

                                        if (matchedItems.Count != 0 && versioningIndex == 1)
                                        {
                                            foreach (SPListItem matchItem in matchedItems)
                                            {
                                                CurrentVersionAdder(item, matchItem);
                                            }
                                        }
                                        else
                                        {

                                            //Mergind item in destination list
                                            SPListItem destItem = destList.AddItem();

                                            // As in the custom list branch, the version copy comes
                                            // before the approval reset. The event and discussion
                                            // branches do these in the other order.
                                            if (srcList.EnableVersioning)
                                            {
                                                if (!destList.EnableVersioning)
                                                {
                                                    destList.EnableVersioning = true;
                                                    destList.Update();
                                                }
                                                if (srcList.EnableMinorVersions)
                                                {
                                                    if (!destList.EnableMinorVersions)
                                                    {
                                                        destList.EnableMinorVersions = true;
                                                        destList.Update();
                                                    }
                                                }

                                                MovingItemsWithVersions(item, destItem);
                                                SPModerationInformation modInfo = destItem.ModerationInformation;

                                                if (modInfo != null)
                                                {
                                                    SPModerationStatusType status = modInfo.Status;

                                                    if (status == SPModerationStatusType.Approved)
                                                    {
                                                        modInfo.Status = SPModerationStatusType.Pending;
                                                        destItem.UpdateOverwriteVersion();
                                                    }
                                                }
                                            }

                                            //Merging attachments of an item
                                            SPAttachmentCollection attachcol = item.Attachments;

                                            if (attachcol.Count != 0)
                                            {
                                                foreach (string attach in attachcol)
                                                {
                                                    SPFile attachfile = item.ParentList.ParentWeb.GetFile(item.Attachments.UrlPrefix + attach);
                                                    Byte[] newAttachContent = attachfile.OpenBinary();
                                                    destItem.Attachments.Add(attach, newAttachContent);
                                                }
                                            }

                                            //For all list fields update destination with source
                                            //Check if source field exists in destination field
                                            try
                                            {
                                                foreach (SPField field in srcList.Fields)
                                                {
                                                    //Log using single line trannsaction log
                                                    StringWriter writer2 = new StringWriter();
                                                    DataTable dtAnnounce2 = new DataTable("CopySites");
                                                    dtAnnounce2.Columns.Add("SrcList");
                                                    dtAnnounce2.Columns.Add("DestList");
                                                    dtAnnounce2.Columns.Add("fldName");
                                                    DataRow drAnnounce2 = dtAnnounce2.NewRow();
                                                    drAnnounce2["SrcList"] = srcList.Title;
                                                    drAnnounce2["DestList"] = destList.Title;
                                                    drAnnounce2["fldName"] = field.Title;
                                                    dtAnnounce2.Rows.Add(drAnnounce2);
                                                    dtAnnounce2.WriteXml(writer2);
                                                    // Definition is replaced per column here as well, so
                                                    // the item's success entry below carries the last
                                                    // column's entry.
                                                    Definition = writer2.ToString();
                                                    try
                                                    {
                                                        string copyData = field.GetFieldValueAsText(item[field.InternalName]);

                                                        FieldDisplayName = field.Title;

                                                        if (!field.Hidden && !field.EnforceUniqueValues && field.InternalName != "ID" && field.InternalName.ToLower() != "attachments" && !field.ReadOnlyField && destList.Fields.ContainsField(field.InternalName))
                                                        {
                                                            FieldValue = copyData;

                                                            if (copyData != string.Empty)
                                                            {
                                                                if (field.Type != SPFieldType.Invalid && field.Type != SPFieldType.Computed && field.Type != SPFieldType.User)
                                                                {
                                                                    destItem[field.InternalName] = ConvertValueToFieldType(field, copyData, destItem);
                                                                }
                                                                else
                                                                {
                                                                    if (field.TypeAsString == "BusinessData")
                                                                    {
                                                                        SPBusinessDataField busdatafld = (SPBusinessDataField)field;
                                                                        destItem[busdatafld.RelatedField] = ConvertValueToFieldType(field, copyData, destItem);
                                                                        destItem[field.InternalName] = ConvertValueToFieldType(field, copyData, destItem);

                                                                        string[] strSecondaryFields = busdatafld.GetSecondaryFieldsNames();
                                                                        if (strSecondaryFields.Length > 0)
                                                                        {
                                                                            foreach (string strSecField in strSecondaryFields)
                                                                            {
                                                                                copyData = field.GetFieldValueAsText(item[field.Title + ": " + strSecField]);
                                                                                destItem[field.Title + ": " + strSecField] = ConvertValueToFieldType(field, copyData, destItem);
                                                                            }

                                                                        }

                                                                    }

                                                                    if (field.Type == SPFieldType.User)
                                                                    {
                                                                        destItem[field.InternalName] = ConvertValueToFieldType(field, copyData, item);
                                                                    }

                                                                    if (field.InternalName == "ContentType")
                                                                    {
                                                                        destItem["ContentTypeId"] = ConvertValueToFieldType(field, copyData, destItem);
                                                                    }

                                                                    //Update managed field if required
                                                                    if (field.TypeAsString == "TaxonomyFieldType")
                                                                    {
                                                                        destWeb.AllowUnsafeUpdates = true;
                                                                        TaxonomyField taxonomyField = destinationList.Fields[field.Title] as TaxonomyField;
                                                                        TaxonomySession session = new TaxonomySession(destsite);
                                                                        TermStore termStore = session.TermStores[taxonomyField.SspId];
                                                                        TermSet termSet = termStore.GetTermSet(taxonomyField.TermSetId);
                                                                        TermCollection terms = termSet.GetTerms(copyData, true);

                                                                        taxonomyField.SetFieldValue(destItem, terms[0]);
                                                                    }
                                                                    if (field.TypeAsString == "TaxonomyFieldTypeMulti")
                                                                    {
                                                                        destWeb.AllowUnsafeUpdates = true;
                                                                        TaxonomyField taxonomyField = destinationList.Fields[field.Title] as TaxonomyField;
                                                                        TaxonomySession session = new TaxonomySession(destsite);
                                                                        TermStore termStore = session.TermStores[taxonomyField.SspId];
                                                                        TermSet termSet = termStore.GetTermSet(taxonomyField.TermSetId);
                                                                        List<Term> terms1 = new List<Term>();
                                                                        foreach (string strItem in FieldValue.Split(';'))
                                                                        {
                                                                            TermCollection terms = termSet.GetTerms(strItem, true);
                                                                            terms1.Add(terms[0]);

                                                                        }

                                                                        taxonomyField.SetFieldValue(destItem, terms1);

                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                                        proxy.AddAuditObjectEntry(field.Title, destList.Title, "Field", destList.DefaultViewUrl);

                                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                                        DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++21");
                                                    }

                                                }

                                                //Create/Update role assignments in destination item with source item role assignments
                                                try
                                                {
                                                    if (item.HasUniqueRoleAssignments)
                                                    {
                                                        itemroleAssignments(item, destItem, srcWeb, destWeb);
                                                    }
                                                }
                                                catch (Exception ex)
                                                {
                                                    DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message);
                                                }

                                                SystemFieldsUpdate(item, destItem);

                                            }
                                            catch (Exception ex)
                                            {
                                                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++22");
                                                proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                                proxy.AddAuditObjectEntry("", destList.Title, "Field", destList.DefaultViewUrl);

                                                proxy.AddAuditDetailsEntry("", "", "", DateTime.UtcNow, ex.Message, "Error");
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++23");
                                        proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                        proxy.AddAuditObjectEntry(item.DisplayName, destinationList.Title, "ListItem", item.Url);

                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                    }
                                    // The position is stored before the success entries, so a
                                    // failure while writing them still leaves the next page
                                    // reachable.
                                    query.ListItemCollectionPosition = items.ListItemCollectionPosition;

                                    proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                                    proxy.AddAuditObjectEntry(item.DisplayName, destinationList.Title, "ListItem", item.Url);

                                    proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, "Done", "Success");
                                }
                                catch (Exception ex)
                                {
                                    DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++24");
                                    proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                    proxy.AddAuditObjectEntry(item.DisplayName, destinationList.Title, "ListItem", item.Url);

                                    proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                }
                                query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                            }
                        }
                        while (query.ListItemCollectionPosition != null);
                    }
                    //If source list is discussion list than merge accordingly
                    else if (srcList.BaseTemplate == SPListTemplateType.DiscussionBoard && destList.BaseTemplate == SPListTemplateType.DiscussionBoard)
                    {
                        //Open source list
                        SPList srclist = srcWeb.Lists[srcListId];

                        //Open destination list
                        SPList destinationList = destWeb.Lists[destlistId];

                        //Get source list fields for mergining in destination list
                        foreach (SPField field in srcList.Fields)
                        {

                            //Log using single line transaction log
                            StringWriter writer = new StringWriter();
                            // The discussion board branch builds each column's entry outside any
                            // try, so an error there ends the whole merge through the outer
                            // handler. Only the add step is guarded per column.
                            DataTable dtAnnounce = new DataTable("CopySites");
                            dtAnnounce.Columns.Add("SrcList");
                            dtAnnounce.Columns.Add("DestList");
                            dtAnnounce.Columns.Add("fldName");
                            DataRow drAnnounce = dtAnnounce.NewRow();
                            drAnnounce["SrcList"] = srcList.Title;
                            drAnnounce["DestList"] = destList.Title;
                            drAnnounce["fldName"] = field.Title;
                            dtAnnounce.Rows.Add(drAnnounce);
                            dtAnnounce.WriteXml(writer);
                            Definition = writer.ToString();

                            //Check if source field exists in destination field
                            if (!destList.Fields.ContainsField(field.InternalName) && !field.Hidden && !field.EnforceUniqueValues)
                            {
                                try
                                {
                                    //If source field type is lookup and source web id is not equal to destination web id
                                    if (field.Type == SPFieldType.Lookup && (srcWeb.ID != destWeb.ID))
                                    {
                                        SPFieldLookup lookup = field as SPFieldLookup;

                                        SPList targetList = srcWeb.Lists[new Guid(lookup.LookupList)];

                                        //Check if look up list exists in destination web
                                        var destLookupList = from SPList lukupList in destWeb.Lists where lukupList.Title == targetList.Title select new { ListName = lukupList.Title };
                                        if (destLookupList.ToList().Count == 0)
                                        {
                                            //If not exists then create lookup list in destination web
                                            destWeb.Lists.Add(targetList.Title, targetList.Description, targetList.BaseTemplate);
                                            destWeb.Update();
                                        }

                                        SPList list = srcWeb.Lists[targetList.Title];
                                        SPField fromField = list.Fields.GetField(lookup.LookupField);

                                        List<string> listNames = new List<string>();
                                        listNames.Add(targetList.Title);

                                        if (!listsInMerge.Contains(targetList.ID))
                                        {
                                            MergingLists(srcsiteid, destsiteid, srcwebid, destwebid, currentUser, targetList.Title, targetList.Title, versioningIndex, permissionsMigrate, viewsMigrate, queryValues);
                                        }


                                        //Get uptodate lookup field list from destination web
                                        SPList destLookupListWithOutID = destWeb.Lists.TryGetList(targetList.Title);

                                        SPFieldLookup parentLookup = (SPFieldLookup)srcList.Fields[field.Title];

                                        //Create lookup field in destination list
                                        String fIDField = destList.Fields.AddLookup(field.Title, destLookupListWithOutID.ID, field.Required);

                                        //Get newly created lookup field
                                        SPFieldLookup newLookupInSite = (SPFieldLookup)destList.Fields.GetFieldByInternalName(fIDField);
                                        newLookupInSite.Title = field.Title;
                                        newLookupInSite.AllowMultipleValues = parentLookup.AllowMultipleValues;
                                        newLookupInSite.LookupWebId = destWeb.ID;
                                        newLookupInSite.LookupField = destLookupListWithOutID.Fields[fromField.Title].InternalName;
                                        newLookupInSite.StaticName = field.StaticName;
                                        newLookupInSite.Update();

                                        //Create defualt view for destination list
                                        SPView listView = destList.DefaultView;
                                        listView.ViewFields.Add(destList.Fields.GetField(fIDField));
                                        destWeb.Update();

                                        List<string> listDependentLookups = parentLookup.GetDependentLookupInternalNames();

                                        foreach (string dependenFiled in listDependentLookups)
                                        {
                                            SPField childField = srcList.Fields.GetFieldByInternalName(dependenFiled);

                                            SPFieldLookup childLookup = (SPFieldLookup)childField;

                                            String fIDDependField = destList.Fields.AddDependentLookup(childLookup.Title, newLookupInSite.Id);

                                            SPFieldLookup newChildLookupInSite = destList.Fields.GetFieldByInternalName(fIDDependField) as SPFieldLookup;

                                            newChildLookupInSite.LookupWebId = destWeb.ID;
                                            newChildLookupInSite.LookupField = destLookupListWithOutID.Fields.GetField(childLookup.LookupField).InternalName;
                                            newChildLookupInSite.Update();

                                            listView.ViewFields.Add(destList.Fields.GetField(fIDDependField));
                                            destWeb.Update();
                                        }

                                        listView.Update();
                                    }
                                    else
                                    {
                                        //If Field is managed metadata field
                                        if (field.TypeAsString == "TaxonomyFieldType" || field.TypeAsString == "TaxonomyFieldTypeMulti")
                                        {
                                            if (srcsite.ID != destsite.ID)
                                            {
                                                TaxonomyField taxfield = field as TaxonomyField;

                                                TaxonomySession sessionSrc = new TaxonomySession(srcsite);
                                                TaxonomySession sessionDest = new TaxonomySession(destsite);
                                                TermStore termstoreSrc = sessionSrc.TermStores[taxfield.SspId];
                                                TermStore termstoreDest = sessionDest.TermStores[taxfield.SspId];

                                                try
                                                {
                                                    termstoreDest.AddTermStoreAdministrator(destWeb.CurrentUser.LoginName);
                                                }
                                                catch (Exception ex)
                                                {
                                                    DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", "Cannot add permission for " + destWeb.CurrentUser.LoginName + " in the term store due to " + ex.Message);
                                                }

                                                var destGroup = from Group taxgrup in termstoreDest.Groups where taxgrup.Name == taxfield.Group select taxgrup.Name;
                                                Guid termSetId = Guid.NewGuid();
                                                if (destGroup.ToList().Count == 0)
                                                {
                                                    Group group = termstoreDest.CreateGroup(field.Group);

                                                    TermSet termset = termstoreSrc.GetTermSet(taxfield.TermSetId);

                                                    group.CreateTermSet(termset.Name, termSetId);

                                                    TermSet termSetDest = termstoreDest.GetTermSet(termSetId);

                                                    int languageCode = termstoreDest.DefaultLanguage;

                                                    List<string> terms = new List<string>();

                                                    foreach (Term srcterm in termset.GetAllTerms())
                                                    {
                                                        termSetDest.CreateTerm(srcterm.Name, languageCode);
                                                    }

                                                    termstoreDest.CommitAll();
                                                    TaxonomyField newManagedColumn = destList.Fields.CreateNewField(field.TypeAsString, field.Title) as TaxonomyField;
                                                    newManagedColumn.SspId = termstoreDest.Id;
                                                    newManagedColumn.Group = group.Name;
                                                    newManagedColumn.TermSetId = termSetDest.Id;
                                                    newManagedColumn.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                    newManagedColumn.Title = field.Title;
                                                    destList.Fields.Add(newManagedColumn);
                                                    destList.Update();
                                                }
                                                else
                                                {
                                                    var destGroups = from Group taxgrup in termstoreDest.Groups where taxgrup.Name == taxfield.Group select taxgrup;
                                                    Group g = destGroups.ToList()[0];

                                                    TermSet t = termstoreSrc.GetTermSet(taxfield.TermSetId);

                                                    var destgrupTermSet = from TermSet grupTSet in g.TermSets where grupTSet.Name == t.Name select grupTSet;

                                                    TermSet termset1 = null;

                                                    if (destgrupTermSet.ToList().Count == 0)
                                                    {
                                                        termSetId = Guid.NewGuid();

                                                        g.CreateTermSet(t.Name, termSetId);

                                                        termset1 = termstoreDest.GetTermSet(termSetId);

                                                        int languageCode = termstoreDest.DefaultLanguage;

                                                        List<string> terms = new List<string>();

                                                        foreach (Term srcterm in t.GetAllTerms())
                                                        {
                                                            termset1.CreateTerm(srcterm.Name, languageCode);
                                                        }

                                                        termstoreDest.CommitAll();
                                                    }
                                                    else
                                                    {
                                                        termset1 = destgrupTermSet.ToList()[0] as TermSet;
                                                    }

                                                    TaxonomyField newManagedColumn = destList.Fields.CreateNewField(field.TypeAsString, field.Title) as TaxonomyField;
                                                    newManagedColumn.SspId = termstoreDest.Id;
                                                    newManagedColumn.Group = taxfield.Group;
                                                    newManagedColumn.TermSetId = termset1.Id;
                                                    newManagedColumn.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                    newManagedColumn.Title = field.Title;
                                                    destList.Fields.Add(newManagedColumn);
                                                    destList.Update();
                                                }

                                                //Must always Add new field name in the default view of destination list.
                                                SPView listView = destList.DefaultView;
                                                listView.ViewFields.Add(field.Title);
                                                listView.Update();
                                                destList.Update();
                                            }
                                            else
                                            {
                                                destList.Fields.AddFieldAsXml(field.SchemaXml, true, SPAddFieldOptions.Default);
                                            }
                                        }
                                        else
                                        {
                                            destList.Fields.AddFieldAsXml(field.SchemaXml, true, SPAddFieldOptions.Default);
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // Failures on this path name destinationList, the second
                                    // reference opened by ID, in their audit entry.
                                    DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++26");
                                    proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                    proxy.AddAuditObjectEntry(field.Title, destinationList.Title, "Field", destinationList.DefaultViewUrl);

                                    proxy.AddAuditDetailsEntry(field.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                }
                            }
                        }

                        //Get all items from source lists
                        SPQuery query = new SPQuery();
                        query.ViewAttributes = "Scope=\"RecursiveAll\"";
                        if (queryGen != string.Empty || queryGen != null)
                        {
                            query.Query = queryGen;
                        }
                        query.RowLimit = 1000;
                        do
                        {
                            SPListItemCollection items = srcList.GetItems(query);

                            // Each item's entry is also built outside any try, so an error in it
                            // ends the merge through the outer handler.
                            foreach (SPListItem item in items)
                            {
                                //Log using single line transaction
                                StringWriter writer = new StringWriter();
                                DataTable dtAnnounce = new DataTable("CopySites");
                                dtAnnounce.Columns.Add("SrcList");
                                dtAnnounce.Columns.Add("DestList");
                                dtAnnounce.Columns.Add("ItemName");
                                DataRow drAnnounce = dtAnnounce.NewRow();
                                drAnnounce["SrcList"] = srcList.Title;
                                drAnnounce["DestList"] = destList.Title;
                                drAnnounce["ItemName"] = item.DisplayName;
                                dtAnnounce.Rows.Add(drAnnounce);
                                dtAnnounce.WriteXml(writer);
                                Definition = writer.ToString();

                                try
                                {
                                    // Only top-level discussions are copied from this loop, since
                                    // they are folders. Replies are copied under their discussion.
                                    if (item.Folder != null)
                                    {
                                        // Discussions are matched by Title. With versioningIndex
                                        // 1, every match gets CurrentVersionAdder and the source
                                        // replies are not copied.
                                        try
                                        {
                                            SPQuery destQry = new SPQuery();
                                            destQry.ViewAttributes = "Scope=\"RecursiveAll\"";
                                            destQry.RowLimit = 100;
                                            string FIELD_DEST_REF = "Title";
                                            string destQuery = string.Format("<Where><Eq><FieldRef Name='{0}'/><Value Type='Text'>{1}</Value></Eq></Where>", FIELD_DEST_REF, System.Security.SecurityElement.Escape(item.Title));
                                            destQry.Query = destQuery;
                                            SPListItemCollection destListItems = destList.GetItems(destQry);

                                            if (destListItems.Count != 0 && versioningIndex == 1)
                                            {
                                                foreach (SPListItem destListChild in destListItems)
                                                {
                                                    CurrentVersionAdder(item, destListChild);
                                                }
                                            }
                                            else
                                            {
                                                // The discussion is created with the source Subject,
                                                // so the folder and thread structure are set up
                                                // correctly.
                                                SPListItem destItem = SPUtility.CreateNewDiscussion(destList, item["Subject"].ToString());

                                                // The approval reset runs before the version copy,
                                                // the attachments and the columns, as in the event
                                                // branch.
                                                SPModerationInformation modInfo = destItem.ModerationInformation;

                                                if (modInfo != null)
                                                {
                                                    SPModerationStatusType status = modInfo.Status;

                                                    if (status == SPModerationStatusType.Approved)
                                                    {
                                                        modInfo.Status = SPModerationStatusType.Pending;
                                                        destItem.UpdateOverwriteVersion();
                                                    }
                                                }

                                                if (srcList.EnableVersioning)
                                                {
                                                    if (!destList.EnableVersioning)
                                                    {
                                                        destList.EnableVersioning = true;
                                                        destList.Update();
                                                    }
                                                    if (srcList.EnableMinorVersions)
                                                    {
                                                        if (!destList.EnableMinorVersions)
                                                        {
                                                            destList.EnableMinorVersions = true;
                                                            destList.Update();
                                                        }
                                                    }

                                                    MovingItemsWithVersions(item, destItem);
                                                }

                                                //Mergine attachment of source with destination
                                                SPAttachmentCollection attachcol = item.Attachments;

                                                if (attachcol.Count != 0)
                                                {
                                                    foreach (string attach in attachcol)
                                                    {
                                                        SPFile attachfile = item.ParentList.ParentWeb.GetFile(item.Attachments.UrlPrefix + attach);
                                                        Byte[] newAttachContent = attachfile.OpenBinary();
                                                        destItem.Attachments.Add(attach, newAttachContent);
                                                    }
                                                }

                                                // FieldsUpdate copies the remaining columns of the
                                                // discussion.
                                                FieldsUpdate(item, destItem);

                                                //Copy item reply
                                                SPQuery replyquery = new SPQuery();
                                                // Replies are read 100 per page from inside the
                                                // source discussion folder, through srclist, the
                                                // second reference to the source list.
                                                replyquery.ViewAttributes = "Scope=\"RecursiveAll\"";
                                                replyquery.RowLimit = 100;
                                                // Replies are read from inside the source
                                                // discussion's folder, and each one is recreated
                                                // under the new discussion.
                                                replyquery.Folder = item.Folder;
                                                // For a discussion with 250 replies, the pages hold
                                                // 100, 100 and 50, and the position is null after
                                                // the last one.
                                                do
                                                {
                                                SPListItemCollection itemreplys = srclist.GetItems(replyquery);

                                                foreach (SPListItem itemreply in itemreplys)
                                                {
                                                    // Each reply is created with
                                                    // CreateNewDiscussionReply under destItem, the
                                                    // discussion made above, so every copied reply lands
                                                    // in the new thread.
                                                    SPListItem destItemReply = SPUtility.CreateNewDiscussionReply(destItem);
                                                    // The body, author, editor and dates are copied, and
                                                    // the reply is saved with SystemUpdate(false), so
                                                    // these values are kept.
                                                    destItemReply[SPBuiltInFieldId.Body] = itemreply[SPBuiltInFieldId.Body];
                                                    // Only these six built-in columns are copied for
                                                    // each reply. Other reply columns, attachments and
                                                    // permissions are not.
                                                    destItemReply[SPBuiltInFieldId.Author] = itemreply[SPBuiltInFieldId.Author];
                                                    destItemReply[SPBuiltInFieldId.Editor] = itemreply[SPBuiltInFieldId.Editor];
                                                    destItemReply[SPBuiltInFieldId.Created] = itemreply[SPBuiltInFieldId.Created];
                                                    destItemReply[SPBuiltInFieldId.DiscussionLastUpdated] = itemreply[SPBuiltInFieldId.DiscussionLastUpdated];
                                                    destItemReply[SPBuiltInFieldId.Modified] = itemreply[SPBuiltInFieldId.Modified];

                                                    //Merginf of an item with same field
                                                    destItemReply.SystemUpdate(false);
                                                }
                                                // The position is stored once per page, after all
                                                // its replies are done.
                                                replyquery.ListItemCollectionPosition = itemreplys.ListItemCollectionPosition;
                                                }
                                                while (replyquery.ListItemCollectionPosition != null);

                                                // The thread's last-updated date is set after the
                                                // replies are added, because adding a reply would
                                                // otherwise move it forward.
                                                destItem[SPBuiltInFieldId.DiscussionLastUpdated] = item[SPBuiltInFieldId.DiscussionLastUpdated];
                                                destItem.SystemUpdate(false);

                                                try
                                                {
                                                    if (item.HasUniqueRoleAssignments)
                                                    {
                                                        itemroleAssignments(item, destItem, srcWeb, destWeb);
                                                    }
                                                }
                                                catch (Exception ex)
                                                {
                                                    DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message);
                                                }

                                                SystemFieldsUpdate(item, destItem);

                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // A failure anywhere in one discussion, its replies
                                            // included, is logged against the discussion. The
                                            // success entries below are still written for it.
                                            DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++27");
                                            proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                            proxy.AddAuditObjectEntry(item.DisplayName, destinationList.Title, "Listitem", item.Url);

                                            proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                        }
                                    }

                                    // Items whose Folder is null, such as replies returned by the
                                    // recursive query, skip the copy but still get success
                                    // entries.
                                    proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                                    proxy.AddAuditObjectEntry(item.DisplayName, destinationList.Title, "Listitem", item.Url);

                                    proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, "Done", "Success");
                                }
                                catch (Exception ex)
                                {
                                    DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++28");
                                    proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                    proxy.AddAuditObjectEntry(item.DisplayName, destinationList.Title, "Listitem", item.Url);

                                    proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                }

                                query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                            }
                        }
                        while (query.ListItemCollectionPosition != null);
                    }
                    //If source list is survey
                    else if (srcList.BaseType == SPBaseType.Survey && destList.BaseType == SPBaseType.Survey)
                    {
                        //Merge all fields of source into destination fields
                        foreach (SPField field in srcList.Fields)
                        {
                            //Log using single lie transaction
                            StringWriter writer = new StringWriter();
                            // The survey branch builds each column's entry outside any try, as the
                            // discussion branch does. It skips read-only columns along with hidden
                            // and unique-value ones.
                            DataTable dtAnnounce = new DataTable("CopySites");
                            dtAnnounce.Columns.Add("SrcList");
                            dtAnnounce.Columns.Add("DestList");
                            dtAnnounce.Columns.Add("fldName");
                            DataRow drAnnounce = dtAnnounce.NewRow();
                            drAnnounce["SrcList"] = srcList.Title;
                            drAnnounce["DestList"] = destList.Title;
                            drAnnounce["fldName"] = field.Title;
                            dtAnnounce.Rows.Add(drAnnounce);
                            dtAnnounce.WriteXml(writer);
                            Definition = writer.ToString();

                            //Check if source field exists in destination field
                            if (!destList.Fields.ContainsField(field.InternalName) && !field.Hidden && !field.EnforceUniqueValues && !field.ReadOnlyField)
                            {
                                try
                                {
                                    //If source field type is lookup and source web id is not equal to destination web id
                                    if (field.Type == SPFieldType.Lookup && (srcWeb.ID != destWeb.ID))
                                    {
                                        SPFieldLookup lookup = field as SPFieldLookup;

                                        SPList targetList = srcWeb.Lists[new Guid(lookup.LookupList)];

                                        //Check if look up list exists in destination web
                                        var destLookupList = from SPList lukupList in destWeb.Lists where lukupList.Title == targetList.Title select new { ListName = lukupList.Title };
                                        if (destLookupList.ToList().Count == 0)
                                        {
                                            //If not exists then create lookup list in destination web
                                            destWeb.Lists.Add(targetList.Title, targetList.Description, targetList.BaseTemplate);
                                            destWeb.Update();
                                        }

                                        SPList list = srcWeb.Lists[targetList.Title];

                                        SPField fromField = list.Fields.GetField(lookup.LookupField);

                                        List<string> listNames = new List<string>();
                                        listNames.Add(targetList.Title);

                                        if (!listsInMerge.Contains(targetList.ID))
                                        {
                                            MergingLists(srcsiteid, destsiteid, srcwebid, destwebid, currentUser, targetList.Title, targetList.Title, versioningIndex, permissionsMigrate, viewsMigrate, queryValues);
                                        }


                                        //Get uptodate lookup field list from destination web
                                        SPList destLookupListWithOutID = destWeb.Lists.TryGetList(targetList.Title);

                                        SPFieldLookup parentLookup = (SPFieldLookup)srcList.Fields[field.Title];

                                        //Create lookup field in destination list
                                        String fIDField = destList.Fields.AddLookup(field.Title, destLookupListWithOutID.ID, field.Required);

                                        //Get newly created lookup field
                                        SPFieldLookup newLookupInSite = (SPFieldLookup)destList.Fields.GetFieldByInternalName(fIDField);
                                        newLookupInSite.Title = field.Title;
                                        newLookupInSite.AllowMultipleValues = parentLookup.AllowMultipleValues;
                                        newLookupInSite.LookupWebId = destWeb.ID;
                                        newLookupInSite.LookupField = destLookupListWithOutID.Fields[fromField.Title].InternalName;
                                        newLookupInSite.StaticName = field.StaticName;
                                        newLookupInSite.Update();

                                        //Create defualt view for destination list
                                        SPView listView = destList.DefaultView;
                                        listView.ViewFields.Add(destList.Fields.GetField(fIDField));
                                        destWeb.Update();

                                        List<string> listDependentLookups = parentLookup.GetDependentLookupInternalNames();

                                        foreach (string dependenFiled in listDependentLookups)
                                        {
                                            SPField childField = srcList.Fields.GetFieldByInternalName(dependenFiled);

                                            SPFieldLookup childLookup = (SPFieldLookup)childField;

                                            String fIDDependField = destList.Fields.AddDependentLookup(childLookup.Title, newLookupInSite.Id);

                                            SPFieldLookup newChildLookupInSite = destList.Fields.GetFieldByInternalName(fIDDependField) as SPFieldLookup;

                                            newChildLookupInSite.LookupWebId = destWeb.ID;
                                            newChildLookupInSite.LookupField = destLookupListWithOutID.Fields.GetField(childLookup.LookupField).InternalName;
                                            newChildLookupInSite.Update();

                                            listView.ViewFields.Add(destList.Fields.GetField(fIDDependField));
                                            destWeb.Update();
                                        }

                                        listView.Update();
                                    }
                                    else
                                    {
                                        //If Field is managed metadata field
                                        if (field.TypeAsString == "TaxonomyFieldType" || field.TypeAsString == "TaxonomyFieldTypeMulti")
                                        {
                                            if (srcsite.ID != destsite.ID)
                                            {
                                                TaxonomyField taxfield = field as TaxonomyField;

                                                TaxonomySession sessionSrc = new TaxonomySession(srcsite);
                                                TaxonomySession sessionDest = new TaxonomySession(destsite);
                                                TermStore termstoreSrc = sessionSrc.TermStores[taxfield.SspId];
                                                TermStore termstoreDest = sessionDest.TermStores[taxfield.SspId];

                                                try
                                                {
                                                    termstoreDest.AddTermStoreAdministrator(destWeb.CurrentUser.LoginName);
                                                }
                                                catch (Exception ex)
                                                {
                                                    DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", "Cannot add permission for " + destWeb.CurrentUser.LoginName + " in the term store due to " + ex.Message);
                                                }

                                                var destGroup = from Group taxgrup in termstoreDest.Groups where taxgrup.Name == taxfield.Group select taxgrup.Name;
                                                Guid termSetId = Guid.NewGuid();
                                                if (destGroup.ToList().Count == 0)
                                                {
                                                    Group group = termstoreDest.CreateGroup(field.Group);

                                                    TermSet termset = termstoreSrc.GetTermSet(taxfield.TermSetId);

                                                    group.CreateTermSet(termset.Name, termSetId);

                                                    TermSet termSetDest = termstoreDest.GetTermSet(termSetId);

                                                    int languageCode = termstoreDest.DefaultLanguage;

                                                    List<string> terms = new List<string>();

                                                    foreach (Term srcterm in termset.GetAllTerms())
                                                    {
                                                        termSetDest.CreateTerm(srcterm.Name, languageCode);
                                                    }

                                                    termstoreDest.CommitAll();
                                                    TaxonomyField newManagedColumn = destList.Fields.CreateNewField(field.TypeAsString, field.Title) as TaxonomyField;
                                                    newManagedColumn.SspId = termstoreDest.Id;
                                                    newManagedColumn.Group = group.Name;
                                                    newManagedColumn.TermSetId = termSetDest.Id;
                                                    newManagedColumn.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                    newManagedColumn.Title = field.Title;
                                                    destList.Fields.Add(newManagedColumn);
                                                    destList.Update();
                                                }
                                                else
                                                {
                                                    var destGroups = from Group taxgrup in termstoreDest.Groups where taxgrup.Name == taxfield.Group select taxgrup;
                                                    Group g = destGroups.ToList()[0];

                                                    TermSet t = termstoreSrc.GetTermSet(taxfield.TermSetId);

                                                    var destgrupTermSet = from TermSet grupTSet in g.TermSets where grupTSet.Name == t.Name select grupTSet;

                                                    TermSet termset1 = null;

                                                    if (destgrupTermSet.ToList().Count == 0)
                                                    {
                                                        termSetId = Guid.NewGuid();

                                                        g.CreateTermSet(t.Name, termSetId);

                                                        termset1 = termstoreDest.GetTermSet(termSetId);

                                                        int languageCode = termstoreDest.DefaultLanguage;

                                                        List<string> terms = new List<string>();

                                                        foreach (Term srcterm in t.GetAllTerms())
                                                        {
                                                            termset1.CreateTerm(srcterm.Name, languageCode);
                                                        }

                                                        termstoreDest.CommitAll();
                                                    }
                                                    else
                                                    {
                                                        termset1 = destgrupTermSet.ToList()[0] as TermSet;
                                                    }

                                                    TaxonomyField newManagedColumn = destList.Fields.CreateNewField(field.TypeAsString, field.Title) as TaxonomyField;
                                                    newManagedColumn.SspId = termstoreDest.Id;
                                                    newManagedColumn.Group = taxfield.Group;
                                                    newManagedColumn.TermSetId = termset1.Id;
                                                    newManagedColumn.AllowMultipleValues = taxfield.AllowMultipleValues;
                                                    newManagedColumn.Title = field.Title;
                                                    destList.Fields.Add(newManagedColumn);
                                                    destList.Update();
                                                }

                                                //Must always Add new field name in the default view of destination list.
                                                SPView listView = destList.DefaultView;
                                                listView.ViewFields.Add(field.Title);
                                                listView.Update();
                                                destList.Update();
                                            }
                                            else
                                            {
                                                destList.Fields.AddFieldAsXml(field.SchemaXml, true, SPAddFieldOptions.Default);
                                            }
                                        }
                                        else
                                        {
                                            destList.Fields.AddFieldAsXml(field.SchemaXml, true, SPAddFieldOptions.Default);
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++30");
                                    proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                    proxy.AddAuditObjectEntry(field.Title, destList.Title, "Field", destList.DefaultViewUrl);

                                    proxy.AddAuditDetailsEntry(field.Title, "", "", DateTime.UtcNow, ex.Message, "Error");
                                }
                            }
                        }

                        // Multiple responses are allowed on the destination, so copied answers
                        // from the same respondent are accepted.
                        destList.AllowMultiResponses = true;
                        destList.Update();

                        //Get all source list items and merge into destination survey list items
                        bool surveyTargetCleared = false;
                        // surveyTargetCleared starts false on each call and is shared by all
                        // pages, so the recycle step runs at most once per call.
                        SPQuery query = new SPQuery();
                        query.ViewAttributes = "Scope=\"RecursiveAll\"";
                        if (queryGen != string.Empty || queryGen != null)
                        {
                            query.Query = queryGen;
                        }
                        query.RowLimit = 1000;
                        do
                        {
                            SPListItemCollection items = srcList.GetItems(query);

                            try
                            {
                                foreach (SPListItem item in items)
                                {
                                    //Log using single line transaction
                                    StringWriter writer = new StringWriter();
                                    DataTable dtAnnounce = new DataTable("CopySites");
                                    dtAnnounce.Columns.Add("SrcList");
                                    dtAnnounce.Columns.Add("DestList");
                                    dtAnnounce.Columns.Add("ItemName");
                                    DataRow drAnnounce = dtAnnounce.NewRow();
                                    drAnnounce["SrcList"] = srcList.Title;
                                    drAnnounce["DestList"] = destList.Title;
                                    drAnnounce["ItemName"] = item.DisplayName;
                                    dtAnnounce.Rows.Add(drAnnounce);
                                    dtAnnounce.WriteXml(writer);
                                    Definition = writer.ToString();

                                    try
                                    {
                                        SPQuery targetQuery = new SPQuery();
                                        targetQuery.ViewAttributes = "Scope=\"RecursiveAll\"";
                                        // The query has no filter and a row limit of 100, and it
                                        // is not paged, so one pass collects at most 100
                                        // destination responses. For example, with 250 existing
                                        // responses, 150 remain after the recycle.
                                        targetQuery.RowLimit = 100;
                                        // When versioningIndex is 0, every destination response is
                                        // recycled before the copy. This runs only before the first
                                        // source response, so responses copied by earlier passes
                                        // are kept.
                                        SPListItemCollection targetListItems = destList.GetItems(targetQuery);

                                        List<int> itemIds = new List<int>();

                                        if (targetListItems.Count != 0 && versioningIndex == 0 && !surveyTargetCleared)
                                        {
                                            foreach (SPListItem target in targetListItems)
                                            {
                                                itemIds.Add(target.ID);
                                            }

                                            // The IDs are collected first, and the items are
                                            // deleted after that, so the collection being iterated
                                            // is not changed.
                                            foreach (int itemid in itemIds)
                                            {
                                                SPListItem destListItem = destList.GetItemById(itemid);

                                                // Each response is recycled on its own, and
                                                // destList.Update runs after every one.
                                                destListItem.Recycle();

                                                destList.Update();

                                            }
                                        }

                                        // The flag is set on the first response that gets this
                                        // far, even when the destination was empty or
                                        // versioningIndex was not 0, so later responses skip the
                                        // test.
                                        surveyTargetCleared = true;

                                        // A survey response is always added as a new item. No
                                        // Title match is used.
                                        SPListItem destItem = destList.Items.Add();

                                        SPModerationInformation modInfo = destItem.ModerationInformation;

                                        if (modInfo != null)
                                        {
                                            SPModerationStatusType status = modInfo.Status;

                                            if (status == SPModerationStatusType.Approved)
                                            {
                                                modInfo.Status = SPModerationStatusType.Pending;
                                                destItem.UpdateOverwriteVersion();
                                            }
                                        }



                                        //For all survey list fields update
                                        //Check if source field exists in destination field
                                        foreach (SPField field in srcList.Fields)
                                        {
                                            // The survey copy has no try per column. One failing
                                            // answer skips the rest of this response, including
                                            // its SystemUpdate, and the response is logged as
                                            // failed. This path has no ContentType case.
                                            if (!field.Hidden && !field.EnforceUniqueValues && field.InternalName != "ID" && field.InternalName.ToLower() != "attachments" && !field.ReadOnlyField && destList.Fields.ContainsField(field.InternalName))
                                            {
                                                string copyData = string.Empty;

                                                FieldDisplayName = field.Title;

                                                copyData = field.GetFieldValueAsText(item[field.InternalName]);

                                                FieldValue = copyData;

                                                if (copyData != string.Empty)
                                                {
                                                    if (field.Type != SPFieldType.Invalid && field.Type != SPFieldType.Computed && field.Type != SPFieldType.User)
                                                    {
                                                        destItem[field.InternalName] = ConvertValueToFieldType(field, copyData, destItem);
                                                    }
                                                    else
                                                    {
                                                        if (field.TypeAsString == "BusinessData")
                                                        {
                                                            SPBusinessDataField busdatafld = (SPBusinessDataField)field;
                                                            destItem[busdatafld.RelatedField] = ConvertValueToFieldType(field, copyData, destItem);
                                                            destItem[field.InternalName] = ConvertValueToFieldType(field, copyData, destItem);

                                                            string[] strSecondaryFields = busdatafld.GetSecondaryFieldsNames();
                                                            if (strSecondaryFields.Length > 0)
                                                            {
                                                                foreach (string strSecField in strSecondaryFields)
                                                                {
                                                                    copyData = field.GetFieldValueAsText(item[field.Title + ": " + strSecField]);
                                                                    destItem[field.Title + ": " + strSecField] = ConvertValueToFieldType(field, copyData, destItem);
                                                                }

                                                            }

                                                        }

                                                        if (field.Type == SPFieldType.User)
                                                        {
                                                            destItem[field.InternalName] = ConvertValueToFieldType(field, copyData, item);
                                                        }

                                                        //Update managed field if required
                                                        if (field.TypeAsString == "TaxonomyFieldType")
                                                        {
                                                            destWeb.AllowUnsafeUpdates = true;
                                                            TaxonomyField taxonomyField = destList.Fields[field.Title] as TaxonomyField;
                                                            TaxonomySession session = new TaxonomySession(destsite);
                                                            TermStore termStore = session.TermStores[taxonomyField.SspId];
                                                            TermSet termSet = termStore.GetTermSet(taxonomyField.TermSetId);
                                                            TermCollection terms = termSet.GetTerms(copyData, true);

                                                            taxonomyField.SetFieldValue(destItem, terms[0]);
                                                        }
                                                        if (field.TypeAsString == "TaxonomyFieldTypeMulti")
                                                        {
                                                            destWeb.AllowUnsafeUpdates = true;
                                                            TaxonomyField taxonomyField = destList.Fields[field.Title] as TaxonomyField;
                                                            TaxonomySession session = new TaxonomySession(destsite);
                                                            TermStore termStore = session.TermStores[taxonomyField.SspId];
                                                            TermSet termSet = termStore.GetTermSet(taxonomyField.TermSetId);
                                                            List<Term> terms1 = new List<Term>();
                                                            foreach (string strItem in FieldValue.Split(';'))
                                                            {
                                                                TermCollection terms = termSet.GetTerms(strItem, true);
                                                                terms1.Add(terms[0]);

                                                            }

                                                            taxonomyField.SetFieldValue(destItem, terms1);

                                                        }
                                                    }
                                                }
                                            }
                                        }

                                        destItem.SystemUpdate(false);

                                        //Create/Update role assignments in destination item with source item role assignments
                                        try
                                        {
                                            if (item.HasUniqueRoleAssignments)
                                            {
                                                itemroleAssignments(item, destItem, srcWeb, destWeb);
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message);
                                        }

                                        SystemFieldsUpdate(item, destItem);

                                        // The paging position is carried forward, as in the other
                                        // branches.
                                        query.ListItemCollectionPosition = items.ListItemCollectionPosition;

                                        proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, "Done", "Success");
                                        proxy.AddAuditObjectEntry(item.DisplayName, destList.Title, "ListItem", item.Url);

                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, "Done", "Success");
                                    }
                                    catch (Exception ex)
                                    {
                                        DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++31");
                                        proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                        proxy.AddAuditObjectEntry(item.DisplayName, destList.Title, "ListItem", item.Url);

                                        proxy.AddAuditDetailsEntry(item.DisplayName, "", "", DateTime.UtcNow, ex.Message, "Error");
                                    }
                                    query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                                }
                            }
                            catch (Exception ex)
                            {
                                // Reached when enumerating the page fails. The rest of that page
                                // is skipped, and the loop continues from the position stored
                                // last.
                                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++32");
                                proxy.AddActionEntry("CopySites", Definition, currentUser, DateTime.UtcNow, ex.Message, "Error");
                                proxy.AddAuditObjectEntry("", destList.Title, "Field", destList.DefaultViewUrl);

                                proxy.AddAuditDetailsEntry("", "", "", DateTime.UtcNow, ex.Message, "Error");
                            }
                        }
                        while (query.ListItemCollectionPosition != null);
                    }

                    //Migrating source list views to destination list views.
                    SPViewCollection views = srcList.Views;

                    // Views are processed after all list types, so the destination has every
                    // merged column by then. An exception for one view is swallowed, so the
                    // remaining views are still attempted.
                    foreach (SPView view in views)
                    {
                        try
                        {
                            // Views are matched only by title. A view that already exists on the
                            // destination is not recreated. It is only given any source columns it
                            // lacks, and its query, row limit and other settings stay as they are.
                            bool isExists = viewexists(destList, view.Title);

                            if (!isExists)
                            {
                                //To get fresh object
                                destList = destWeb.Lists[destList.Title];

                                // mView collects destination internal names in the order the
                                // source view lists them, so the new view keeps that order, less
                                // any skipped columns. The new view also takes the source's query,
                                // row limit, paging, personal flag and default flag, so a source
                                // default view becomes the destination's default view.
                                StringCollection mView = new StringCollection();

                                //Verify source view fields in destination list
                                foreach (string field in view.ViewFields)
                                {
                                    try
                                    {
                                        // Source view fields are stored by internal name. They are
                                        // turned into the field's display title, and that title is
                                        // then looked up on the destination. This works because
                                        // columns were created on the destination under the source
                                        // titles, even where their internal names differ.
                                        SPField srcField = srcList.Fields.GetField(field);

                                        //Get index of source view
                                        SPField destField = destList.Fields.GetField(srcField.Title);

                                        //Add into view field
                                        mView.Add(destField.InternalName);
                                    }
                                    catch (Exception ex)
                                    {
                                        DORNEMEX.Service.Logging.LoggingService.LogError("SPIOServiceError", ex.Message);
                                    }
                                }

                                // The new view is created from the column names collected in
                                // mView, which are the destination list's internal names. It is
                                // not created from the source view's own field list, so columns
                                // that were renamed on the destination during the merge still
                                // resolve. Columns that could not be found were skipped earlier,
                                // so the view can end up narrower than the source view.
                                SPView newView = destList.Views.Add(view.Title, mView, view.Query, view.RowLimit, view.Paged, view.DefaultView, customlistView(view.Type), view.PersonalView);

                                // ViewData is copied only when it is non-empty and only onto a
                                // newly created view. A second Update call is needed because
                                // Views.Add takes no ViewData argument.
                                if (view.ViewData != string.Empty)
                                {
                                    newView.ViewData = view.ViewData;
                                    newView.Update();
                                }

                                destList.Update();
                            }
                            else
                            {
                                //Get and destination views
                                SPView viewList = srcList.Views[view.Title];
                                // The view is fetched again from srcList by title. When two source
                                // views share a title, both passes use the one the title indexer
                                // returns.
                                SPView destviewList = destList.Views[view.Title];

                                //Verify source view fields in destination list

                                foreach (string field in viewList.ViewFields)
                                {
                                    try
                                    {
                                        SPField srcField = srcList.Fields.GetField(field);

                                        //Get index of source view
                                        SPField destField = destList.Fields.GetField(srcField.Title);

                                        // This check keeps reruns from adding the same column to
                                        // an existing view twice. Each added column is saved at
                                        // once, so one failing column does not undo the ones added
                                        // before it.
                                        if (!destviewList.ViewFields.Exists(destField.InternalName))
                                        {
                                            // ViewFields.Add appends at the end, so columns new to
                                            // an existing view appear after its current ones.
                                            destviewList.ViewFields.Add(destField);
                                            destviewList.Update();

                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        // Errors here go to the logging service under the category
                                        // SPIOService, not SPIOServiceError as on the creation
                                        // path above.
                                        DORNEMEX.Service.Logging.LoggingService.LogError("SPIOService", ex.Message);
                                    }
                                }
                            }

                        }
                        catch
                        {
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any error outside the inner handlers ends the merge and is only logged.
                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOService", ex.Message + "+++++++37");
            }
        }
    }
}
