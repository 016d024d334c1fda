/*
 * Copies column values from one list item to another across two site collections, and recreates
 * content types and folder paths on a target web. FieldsUpdate opens both sites from the ids held
 * in class members and walks the source list's columns. It writes each qualifying value into the
 * target item, either through a mapped column pair or by matching title, and saves once at the
 * end. ContentTypeCreate recurses up the source parent chain while filling the shared parentCtypes
 * list, then creates fields, types and field links on the target from that list.
 * EnsureParentFolder derives a folder path from a file URL and adds its segments under the web's
 * root folder.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.Taxonomy;


namespace DORNEMEX.Service.Metadata
{
    public partial class MergeLists
    {

        /// <summary>
        /// Writes values into updateItem and returns nothing. The target columns come from the list
        /// given by destlistId, not from updateItem's own list. A failure on one column is logged
        /// and the loop moves on, so one bad value never stops the other columns from being copied.
        /// </summary>
        public void FieldsUpdate(SPListItem srcItem, SPListItem updateItem)
        {

            // Both site collections stay open for the whole loop because the taxonomy branches
            // build a TaxonomySession from destsite.
            using (SPSite destsite = new SPSite(currentSiteId))
            {
                using (SPSite srcsite = new SPSite(srcsiteId))
                {
                    SPWeb srcweb = srcsite.OpenWeb(srcWebId);
                    SPWeb destWeb = destsite.OpenWeb(destWebId);
                    SPList srclist = srcweb.Lists[srcListId];
                    SPList destList = destWeb.Lists[destlistId];

                    // A column can pass this filter by title or by mapping. If it qualifies both
                    // ways, it runs through both blocks below, and the title-matched write happens
                    // second.
                    foreach (SPField fld in srclist.Fields)
                    {
                        // Only visible, writable, non-unique columns that also exist by title in
                        // the target list, or are mapped, are copied; ID and Attachments are skipped
                        // because the target item owns them.
                        if (!fld.Hidden && !fld.EnforceUniqueValues && fld.InternalName != "ID" && fld.InternalName.ToLower() != "attachments" && !fld.ReadOnlyField && (destList.Fields.ContainsField(fld.Title) || (mappingFieldEnable && srcmappedColumns.Contains(fld.Title))))
                        {
                            try
                            {

                                // The shared members FieldDisplayName, FieldValue and MappingValue
                                // are overwritten for each column, so after the loop they hold the
                                // last processed column's data.
                                FieldDisplayName = fld.Title;

                                // The text form of the source value feeds the title-matched block;
                                // the mapped block recomputes it from sfld.
                                string val = fld.GetFieldValueAsText(srcItem[fld.InternalName]);

                                if (mappingFieldEnable && srcmappedColumns.Contains(fld.Title))
                                {
                                    // srcmappedColumns and destmappedColumns must be parallel
                                    // lists of equal length. For example, with ["Owner","Due"] and
                                    // ["Manager","Deadline"], the source column "Due" gives indx 1
                                    // and is written into the target column "Deadline".
                                    var indx = srcmappedColumns.IndexOf(fld.Title);

                                    // The column is looked up again by its title, so sfld is the
                                    // source column whose title equals fld.Title.
                                    var sfld = srclist.Fields[srcmappedColumns[indx]];
                                    var dfld = destList.Fields[destmappedColumns[indx]];
                                    val = (String)(sfld.GetFieldValueAsText(srcItem[sfld.InternalName]));

                                    FieldValue = val;
                                    MappingValue = FieldValue;
                                    // An empty text value skips the write, so the target item
                                    // keeps whatever value it already had.
                                    if (val != "")
                                    {
                                        try
                                        {

                                            // Plain column types are converted against the target
                                            // column's type. The other branches are separate ifs,
                                            // not else-ifs, so more than one may apply, and a
                                            // lookup column that matches none of them is left
                                            // untouched.
                                            if (dfld.Type != SPFieldType.Invalid && dfld.Type != SPFieldType.Lookup && sfld.Type != SPFieldType.Geolocation && dfld.Type != SPFieldType.Geolocation)
                                            {
                                                updateItem[dfld.InternalName] = ConvertValueToFieldType(dfld, val, updateItem);
                                            }
                                            else
                                            {
                                                if (dfld.TypeAsString == "BusinessData")
                                                {
                                                    // A business data column needs its related field,
                                                    // itself and each secondary field set. Secondary
                                                    // fields are addressed as the source title, then ":
                                                    // ", then the secondary name, in both items.
                                                    SPBusinessDataField blf = (SPBusinessDataField)dfld;
                                                    updateItem[blf.RelatedField] = ConvertValueToFieldType(dfld, val, updateItem);
                                                    updateItem[dfld.InternalName] = ConvertValueToFieldType(dfld, val, updateItem);
                                                    foreach (string sfname in blf.GetSecondaryFieldsNames())
                                                    {
                                                        val = fld.GetFieldValueAsText(srcItem[fld.Title + ": " + sfname]);
                                                        updateItem[fld.Title + ": " + sfname] = ConvertValueToFieldType(fld, val, updateItem);
                                                    }
                                                }
                                                // Related-item values are copied only when source
                                                // and target are the same site collection.
                                                if (fld.TypeAsString == "RelatedItems" && srcsiteId == destsite.ID)
                                                {
                                                    RelatedItemsField relfld = (RelatedItemsField)fld;
                                                    updateItem[fld.InternalName] = relfld.GetFieldValue(srcItem[relfld.Title].ToString());
                                                }
                                                if (dfld.Type == SPFieldType.Geolocation || sfld.Type == SPFieldType.Geolocation)
                                                {
                                                    // Geolocation is converted using the source column
                                                    // and source item rather than the target's.
                                                    updateItem[dfld.InternalName] = ConvertValueToFieldType(sfld, val, srcItem);
                                                }
                                                if (dfld.InternalName == "ContentType")
                                                {
                                                    // A column named ContentType is written into
                                                    // ContentTypeId on the target item.
                                                    updateItem["ContentTypeId"] = ConvertValueToFieldType(dfld, val, updateItem);
                                                }
                                                if (dfld.TypeAsString == "TaxonomyFieldType")
                                                {
                                                    destWeb.AllowUnsafeUpdates = true;
                                                    TaxonomyField taxfield = (TaxonomyField)dfld;
                                                    TaxonomySession taxonomySession = new TaxonomySession(destsite);
                                                    // The term store and term set come from the target
                                                    // column, so labels are resolved against the
                                                    // target's taxonomy. The first term whose label
                                                    // matches is used. If none matches, tColl[0] throws,
                                                    // the catch below logs it, and the column is
                                                    // skipped.
                                                    TermStore termStore = taxonomySession.TermStores[taxfield.SspId];
                                                    TermSet termset = termStore.GetTermSet(taxfield.TermSetId);
                                                    TermCollection tColl = termset.GetTerms(val, true);
                                                    taxfield.SetFieldValue(updateItem, tColl[0]);
                                                }
                                                if (dfld.TypeAsString == "TaxonomyFieldTypeMulti")
                                                {
                                                    destWeb.AllowUnsafeUpdates = true;
                                                    TaxonomyField taxfield = (TaxonomyField)dfld;
                                                    TaxonomySession taxonomySession = new TaxonomySession(destsite);
                                                    TermStore termStore = taxonomySession.TermStores[taxfield.SspId];
                                                    TermSet termset = termStore.GetTermSet(taxfield.TermSetId);
                                                    List<Term> termList = new List<Term>();
                                                    // The multi-value text is split on ';' without
                                                    // trimming, and each piece is looked up separately.
                                                    // "Red;Blue" gives two lookups. If any piece finds
                                                    // no term, the whole column is skipped through the
                                                    // catch.
                                                    string[] allTerms = FieldValue.Split(';');
                                                    foreach (string t in allTerms)
                                                    {
                                                        string term = t;
                                                        TermCollection tColl = termset.GetTerms(term, true);
                                                        termList.Add(tColl[0]);
                                                    }
                                                    taxfield.SetFieldValue(updateItem, termList);
                                                }

                                            }

                                        }
                                        catch (Exception ex)
                                        {
                                            // The numeric suffix tells the three catch sites apart
                                            // in the log.
                                            Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++57");
                                        }
                                    }

                                }
                                // Titles listed in destmappedColumns are excluded, so a
                                // same-titled source column never overwrites a column that a
                                // mapping targets.
                                if (!fld.Hidden && !fld.EnforceUniqueValues && fld.InternalName != "ID" && fld.InternalName.ToLower() != "attachments" && !fld.ReadOnlyField && destList.Fields.ContainsField(fld.Title) && !destmappedColumns.Contains(fld.Title))
                                {
                                    List<String> lsit = new List<String>();

                                    FieldValue = val;

                                    if (val != "")
                                    {
                                        try
                                        {

                                            if (fld.Type != SPFieldType.Invalid && fld.Type != SPFieldType.Lookup && (!destmappedColumns.Contains(fld.Title)) && fld.Type != SPFieldType.Geolocation)
                                            {
                                                // The value is written under the source column's
                                                // internal name, so this relies on the target column
                                                // matched by title sharing that internal name.
                                                updateItem[fld.InternalName] = ConvertValueToFieldType(fld, val, updateItem);
                                            }
                                            else
                                            {
                                                if (fld.TypeAsString == "BusinessData")
                                                {
                                                    SPBusinessDataField blf = (SPBusinessDataField)fld;
                                                    updateItem[blf.RelatedField] = ConvertValueToFieldType(fld, val, updateItem);
                                                    updateItem[fld.InternalName] = ConvertValueToFieldType(fld, val, updateItem);
                                                    foreach (String sfname in blf.GetSecondaryFieldsNames())
                                                    {
                                                        val = fld.GetFieldValueAsText(srcItem[fld.Title + ": " + sfname]);
                                                        updateItem[fld.Title + ": " + sfname] = ConvertValueToFieldType(fld, val, updateItem);
                                                    }
                                                }
                                                if (fld.TypeAsString == "RelatedItems" && srcsiteId == destsite.ID)
                                                {
                                                    RelatedItemsField relfld = (RelatedItemsField)fld;
                                                    updateItem[fld.InternalName] = relfld.GetFieldValue(srcItem[relfld.Title].ToString());
                                                }
                                                if (fld.Type == SPFieldType.Geolocation)
                                                {
                                                    updateItem[fld.InternalName] = ConvertValueToFieldType(fld, val, updateItem);
                                                }
                                                if (fld.InternalName == "ContentType")
                                                {
                                                    updateItem["ContentTypeId"] = ConvertValueToFieldType(fld, val, updateItem);
                                                }
                                                if (fld.TypeAsString == "TaxonomyFieldType")
                                                {
                                                    destWeb.AllowUnsafeUpdates = true;
                                                    // The target column is fetched by title because the
                                                    // term store and term set ids must come from the
                                                    // target list's column.
                                                    TaxonomyField taxfield = (TaxonomyField)destList.Fields[fld.Title];
                                                    TaxonomySession taxonomySession = new TaxonomySession(destsite);
                                                    TermStore termStore = taxonomySession.TermStores[taxfield.SspId];
                                                    TermSet termset = termStore.GetTermSet(taxfield.TermSetId);
                                                    TermCollection tColl = termset.GetTerms(val, true);
                                                    taxfield.SetFieldValue(updateItem, tColl[0]);
                                                }
                                                if (fld.TypeAsString == "TaxonomyFieldTypeMulti")
                                                {
                                                    destWeb.AllowUnsafeUpdates = true;
                                                    TaxonomyField taxfield = (TaxonomyField)destList.Fields[fld.Title];
                                                    TaxonomySession taxonomySession = new TaxonomySession(destsite);
                                                    TermStore termStore = taxonomySession.TermStores[taxfield.SspId];
                                                    TermSet termset = termStore.GetTermSet(taxfield.TermSetId);
                                                    List<Term> termList = new List<Term>();
                                                    // Splits the value exactly as the mapped branch
                                                    // does; unmatched labels throw and are logged.
                                                    string[] allTerms = FieldValue.Split(';');
                                                    foreach (string t in allTerms)
                                                    {
                                                        string term = t;
                                                        TermCollection tColl = termset.GetTerms(term, true);
                                                        termList.Add(tColl[0]);
                                                    }
                                                    taxfield.SetFieldValue(updateItem, termList);
                                                }
                                            }


                                        }
                                        catch (Exception ex)
                                        {
                                            Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++58");
                                        }


                                    }

                                }




                            }

                            catch (Exception ex)
                            {
                                // Catches failures outside the inner tries, such as reading the
                                // source value or looking up a mapped column name, and skips only
                                // that column.
                                Logging.LoggingService.LogError("SPIOServiceError", ex.Message + "+++++++59");
                            }



                        }
                    }
                    // All columns are saved in one call, which saves without adding a new version.
                    // An exception here is not caught inside this method.
                    updateItem.UpdateOverwriteVersion();
                }
            }
        }
        /// <summary>
        /// Shared across the recursive calls of ContentTypeCreate, which appends type names here
        /// and then reads them back in reverse.
        /// </summary>
        public List<string> parentCtypes = new List<string>();
        public int iterCount = 0;



        /// <summary>
        /// Recreates srcCtype on destweb, first recursing up the parent chain until a parent that
        /// already exists on the target is found. Names are collected from srcCtype up to the top
        /// missing ancestor, and the loop below creates them in reverse list order.
        /// </summary>
        void ContentTypeCreate(SPWeb srcweb, SPWeb destweb, SPContentType srcCtype, SPContentType destctype, SPFieldCollection fldColl)
        {

            // A null result means the parent type, looked up by name, is not yet available on the
            // target web.
            SPContentType destparentCtype = destweb.AvailableContentTypes[srcCtype.Parent.Name];

            if (destparentCtype == null)
            {
                parentCtypes.Add(srcCtype.Name);
                ContentTypeCreate(srcweb, destweb, srcCtype.Parent, destctype, srcCtype.Parent.Fields);
            }
            else
            {
                // The deepest call adds its own type, the top missing ancestor, last; with one
                // missing parent the list becomes [Child, Parent].
                parentCtypes.Add(srcCtype.Name);
            }

            // This loop runs at every recursion level after the deeper call returns. With [Child,
            // Parent], the deepest call creates Parent then Child, and the outer call walks both
            // again. The repeats do no harm only because existing types and links are checked
            // before adding.
            for (int i = parentCtypes.Count - 1; i >= 0; i--)
            {
                // The type is resolved by name from the source web's available types, so names in
                // the list must stay resolvable there.
                SPContentType actype = srcweb.AvailableContentTypes[parentCtypes[i]];
                //  Ensure the Fields in the destination Web
                foreach (SPFieldLink fldlink in actype.FieldLinks)
                {
                    try
                    {

                        Guid fldLnkId = fldlink.Id;
                        string schemaXml = fldlink.SchemaXml;


                        // The check is by display name, but the link loop below finds target
                        // fields by id. A field that exists under the same display name with a
                        // different id will not be found there.
                        if(!destweb.AvailableFields.ContainsField(fldlink.DisplayName))
                        {
                            SPField fld = srcweb.AvailableFields[fldlink.DisplayName];

                            // The source field's schema is added to the target web's own fields so
                            // the link loop below can resolve it.
                            destweb.Fields.AddFieldAsXml(fld.SchemaXml);
                        }
                    }
                    catch (Exception ex)
                    {
                        Logging.LoggingService.LogError("SPIOServiceError", ex.Message);
                    }
                }

                // The new type reuses the source type's id. A content type id extends its parent's
                // id, which is why the parents must be created first.
                SPContentTypeId ctId = new SPContentTypeId(actype.Id.ToString());
                SPContentType destCType = destweb.ContentTypes[actype.Name];

                if (destCType == null)
                {
                    // A type is created only when no type with that name is in the target web's
                    // own collection.
                    destCType = new SPContentType(ctId, destweb.ContentTypes, actype.Name);
                    destweb.ContentTypes.Add(destCType);
                }

                //  Add FieldLinks.
                foreach (SPFieldLink fldlink in actype.FieldLinks)
                {
                    try
                    {

                        // If the field is absent on the target, the failure is logged and only
                        // this link is skipped.
                        SPField termFld = destweb.AvailableFields[fldlink.Id];



                        SPFieldLink termFldLink = new SPFieldLink(termFld);


                        // An existing link with the same id is left as it is.
                        if (destCType.FieldLinks[termFldLink.Id] == null)
                        {
                            destCType.FieldLinks.Add(termFldLink);
                        }
                        // The type is saved after each link so a later failing link does not lose
                        // earlier ones.
                        destCType.Update();

                    }
                    catch (Exception ex)
                    {

                        Logging.LoggingService.LogError("SPIOServiceError", ex.Message);

                    }

                }

                // Both webs are saved once per processed type.
                destweb.Update();
                srcweb.Update();
            }

        }

        /// <summary>
        /// The file URL is first normalised through GetFile, and the folder path is everything
        /// before its last '/'. For example, "Shared Documents/A/B/f.docx" gives "Shared
        /// Documents/A/B". A URL with no '/' returns an empty string and nothing is created.
        /// </summary>
        public string EnsureParentFolder(SPWeb parentSite, string destinUrl)
        {

            destinUrl = parentSite.GetFile(destinUrl).Url;
            int index = destinUrl.LastIndexOf("/");
            string folderPath = string.Empty;
            if (index > -1)
            {
                folderPath = destinUrl.Substring(0, index);
                SPFolder folder = parentSite.GetFolder(folderPath);
                if (!folder.Exists)
                {
                    SPFolder parentFolder = parentSite.RootFolder;

                    // Every path segment is added in turn under the previous folder, starting at
                    // the root folder, with each new folder becoming the parent of the next. This
                    // happens only when the full path was not found.
                    foreach (string folderName in folderPath.Split('/'))
                    {
                        //Creating new Sub Folder
                        parentFolder = parentFolder.SubFolders.Add(folderName);
                    }
                }
            }
            // The derived path is returned whether or not any folder was created.
            return folderPath;
        }
    }
}
