/*
 * Describes one SharePoint column and creates it either on a list of the current web (CreateField)
 * or as a site column of the current web (CreateSiteColumn), using the shared properties as its
 * settings. Both methods branch on TypeAsString: lookup columns (with optional dependent lookups),
 * BCS columns (list only), taxonomy columns, and any other type built from a template field and
 * added through its schema XML. Each branch passes the new field through the overridable
 * AssignValuesToField before setting required, uniqueness and description. ListUrl resolves a
 * list's absolute default-view address and caches it in LstUrl.
 */
using Microsoft.SharePoint;
using Microsoft.SharePoint.Taxonomy;
using Microsoft.SharePoint.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;

namespace SPOrganizer.Common.Model
{
    /// <summary>
    /// Abstract base: the properties are filled by the caller or a subclass before a create method
    /// runs, and subclasses may replace the create methods or AssignValuesToField.
    /// </summary>
    public abstract class IFieldCreation
    {
        public string LstUrl
        {
            get;
            set;
        }
        public string DisplayName
        {
            get;
            set;
        }
        public string TypeAsString
        {
            get;
            set;
        }
        public bool IsRequired
        {
            get;
            set;
        }
        /// <summary>
        /// Virtual so a subclass can shape the default; the base AssignValuesToField inserts it
        /// into the StringConstants.DefaultValueString format.
        /// </summary>
        public virtual object DefaultValue
        {
            get;
            set;
        }
        public bool IsAddtoDefaultView
        {
            get;
            set;
        }
        public string Description
        {
            get;
            set;
        }
        public bool IsEnforceUnique
        {
            get;
            set;
        }
        /// <summary>
        /// When true, CreateField skips its check for an existing field with DisplayName and
        /// creates the column anyway.
        /// </summary>
        public bool HasCreateFieldAlreadyExists
        {
            get;
            set;
        }
        /// <summary>
        /// Id of the source list in the current web; read only by the lookup branches.
        /// </summary>
        public Guid lookupListId { get; set; }
        /// <summary>
        /// Source-list fields that become dependent lookups; the lookup branches read Count, so it
        /// must not be null when TypeAsString is the lookup type.
        /// </summary>
        public List<string> lookupAdditionalFields { get; set; }
        public string BcsEntityName { get; set; }
        public string BcsEntityField { get; set; }
        public bool BcsHasActions { get; set; }
        /// <summary>
        /// Names appended as "-name" to the BCS field title to find secondary fields for the
        /// default view; must not be null in the BCS branch.
        /// </summary>
        public string[] bcsSecFields { get; set; }
        public string selectedtaxTermset { get; set; }
        public int taxTreeDepth { get; set; }
        public string taxTreeValuePath { get; set; }
        /// <summary>
        /// Chooses between the multi-value and single-value taxonomy type names when a taxonomy
        /// column is created.
        /// </summary>
        public bool taxAllowMultipleValues { get; set; }
        public string taxtreeparenttext { get; set; }
        /// <summary>
        /// Finds the list by scanning the current web's lists for ListGuid; with no match, or a
        /// name clash while HasCreateFieldAlreadyExists is false, nothing is created and no error
        /// is raised.
        /// </summary>
        public virtual void CreateField(Guid ListGuid)
        {
            SPSite site = SPContext.Current.Site;
            SPList lst = SPContext.Current.Web.Lists.OfType<SPList>()
                                     .FirstOrDefault(l => object.Equals(l.ID, ListGuid));
            if (lst != null)
            {
                // ContainsField checks by name, so an existing field with the same DisplayName
                // stops creation unless the flag forces it.
                if (HasCreateFieldAlreadyExists == true || (!lst.Fields.ContainsField(DisplayName)))
                {
                    SPWeb web = SPContext.Current.Web;
                    if (TypeAsString == StringConstants.Lookup)
                    {
                        SPList sourceLst = web.Lists[lookupListId];
                        // AddLookup returns the internal name, which can differ from DisplayName,
                        // so the field is fetched back by that name.
                        string fieldName = lst.Fields.AddLookup(DisplayName, lookupListId, this.IsRequired);
                        SPField lookup = lst.Fields.GetFieldByInternalName(fieldName);
                        // Runs before the four explicit settings, so any Required, Indexed,
                        // EnforceUniqueValues or Description set in an override is replaced by the
                        // lines that follow.
                        lookup = AssignValuesToField(lookup);
                        lookup.Required = this.IsRequired;
                        // Indexed follows IsEnforceUnique because SharePoint requires an indexed
                        // column to enforce unique values.
                        lookup.Indexed = this.IsEnforceUnique;
                        lookup.EnforceUniqueValues = this.IsEnforceUnique;
                        lookup.Description = this.Description;
                        // The lookup, BCS and taxonomy branches add the column to the default view
                        // whatever IsAddtoDefaultView holds; only the last branch reads that flag.
                        SPView view = lst.DefaultView;
                        view.ViewFields.Add(lst.Fields.GetField(fieldName));
                        // The lookup is saved before the dependent loop, which refers to it by
                        // lookup.Id.
                        lookup.Update();
                        lst.Update();
                        web.Update();
                        // Each entry becomes a list column titled lookup title +
                        // StringConstants.LookupAppend + entry, e.g. two entries give two extra
                        // columns, each added to the default view.
                        if (lookupAdditionalFields.Count != 0)
                        {
                            foreach (string af in this.lookupAdditionalFields)
                            {
                                SPField addField = sourceLst.Fields.GetField(af);
                                string colIntName = lst.Fields.AddDependentLookup(lookup.Title + StringConstants.LookupAppend + af, lookup.Id);
                                SPFieldLookup colLookup = lst.Fields.GetFieldByInternalName(colIntName) as SPFieldLookup;
                                // Points the dependent column at the current web and at the source
                                // field's internal name, so entries are given as names GetField
                                // resolves.
                                colLookup.LookupWebId = web.ID;
                                colLookup.LookupField = sourceLst.Fields.GetField(af).InternalName;
                                colLookup.Update();
                                view.ViewFields.Add(lst.Fields.GetField(colIntName));
                            }
                            lst.Update();
                            web.Update();
                        }
                        // The view's field changes from this branch, including the dependent
                        // columns, are only saved here.
                        view.Update();
                    }
                    else if (TypeAsString == StringConstants.BCSFieldType)
                    {
                        // CreateNewField builds an unattached field; it exists on the list only
                        // after Fields.Add below.
                        SPField newField = lst.Fields.CreateNewField(StringConstants.BCSFieldType, DisplayName);
                        newField = AssignValuesToField(newField);
                        newField.Required = this.IsRequired;
                        newField.Indexed = this.IsEnforceUnique;
                        newField.EnforceUniqueValues = this.IsEnforceUnique;
                        newField.Description = this.Description;
                        // After adding, the field is read back by Title to put it in the default
                        // view.
                        lst.Fields.Add(newField);
                        SPView view = lst.DefaultView;
                        view.ViewFields.Add(lst.Fields.GetField(newField.Title));
                        // Secondary columns are looked up by the title + "-" + name pattern; a
                        // name that has no matching field makes GetField throw.
                        if (bcsSecFields.Length != 0)
                        {
                            for (int i = 0; i <= bcsSecFields.Length - 1; i++)
                            {
                                view.ViewFields.Add(lst.Fields.GetField(newField.Title + "-" + bcsSecFields[i]));
                            }
                        }
                        lst.Update();
                        view.Update();
                    }
                    else if (TypeAsString == StringConstants.TaxonomyType)
                    {
                        SPField newField = null;
                        // Both taxonomy type names go through the same settings and view steps;
                        // only the type string differs.
                        if (this.taxAllowMultipleValues == true)
                        {
                            newField = lst.Fields.CreateNewField(StringConstants.MultiTaxonomyType, DisplayName);
                        }
                        else
                        {
                            newField = lst.Fields.CreateNewField(StringConstants.SingleTaxonomyType, DisplayName);
                        }
                        newField = AssignValuesToField(newField);
                        newField.Required = this.IsRequired;
                        newField.Indexed = this.IsEnforceUnique;
                        newField.EnforceUniqueValues = this.IsEnforceUnique;
                        newField.Description = this.Description;
                        lst.Fields.Add(newField);
                        SPView view = lst.DefaultView;
                        view.ViewFields.Add(lst.Fields.GetField(newField.Title));
                        lst.Update();
                        view.Update();
                    }
                    else
                    {
                        // Any other type name is treated as a template; a null result skips
                        // creation without error.
                        SPField field = lst.Fields.CreateNewField(this.TypeAsString, DisplayName);
                        if (field != null)
                        {
                            field = AssignValuesToField(field);
                            field.Required = this.IsRequired;
                            field.Indexed = this.IsEnforceUnique;
                            field.EnforceUniqueValues = this.IsEnforceUnique;
                            field.Description = this.Description;
                            // The template's SchemaXml carries every property set above;
                            // IsAddtoDefaultView decides whether the default view gets the column.
                            lst.Fields.AddFieldAsXml(field.SchemaXml, this.IsAddtoDefaultView, SPAddFieldOptions.Default);
                            lst.Update();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Mirrors CreateField on web.Fields with no name check and no view changes; any exception
        /// is logged under StringConstants.ListCreation and not rethrown, so a half-finished column
        /// can remain.
        /// </summary>
        public virtual void CreateSiteColumn(string GroupName, bool IsValueValid)
        {
            SPWeb web = SPContext.Current.Web;
            try
            {
                if (TypeAsString == StringConstants.Lookup)
                {
                    SPList sourceLst = web.Lists[lookupListId];
                    // The source list must be in the current web, since it is read from web.Lists
                    // by lookupListId.
                    string fieldName = web.Fields.AddLookup(DisplayName, lookupListId, this.IsRequired);
                    SPField lookup = web.Fields.GetFieldByInternalName(fieldName);
                    lookup = AssignValuesToField(lookup);
                    lookup.Required = this.IsRequired;
                    lookup.Indexed = this.IsEnforceUnique;
                    lookup.EnforceUniqueValues = this.IsEnforceUnique;
                    lookup.Description = this.Description;
                    lookup.Update();
                    web.Update();
                    // Dependent lookups here are site columns named the same way as in CreateField
                    // and bound to the same web.
                    if (lookupAdditionalFields.Count != 0)
                    {
                        foreach (string af in this.lookupAdditionalFields)
                        {
                            SPField addField = sourceLst.Fields.GetField(af);
                            string colIntName = web.Fields.AddDependentLookup(lookup.Title + StringConstants.LookupAppend + af, lookup.Id);
                            SPFieldLookup colLookup = web.Fields.GetFieldByInternalName(colIntName) as SPFieldLookup;
                            colLookup.LookupWebId = web.ID;
                            colLookup.LookupField = sourceLst.Fields.GetField(af).InternalName;
                            colLookup.Update();
                        }
                        web.Update();
                    }
                }
                else if (TypeAsString == StringConstants.TaxonomyType)
                {
                    SPField newField = null;
                    if (this.taxAllowMultipleValues == true)
                    {
                        newField = web.Fields.CreateNewField(StringConstants.MultiTaxonomyType, DisplayName);
                    }
                    else
                    {
                        newField = web.Fields.CreateNewField(StringConstants.SingleTaxonomyType, DisplayName);
                    }
                    newField = AssignValuesToField(newField);
                    newField.Required = this.IsRequired;
                    newField.Indexed = this.IsEnforceUnique;
                    newField.EnforceUniqueValues = this.IsEnforceUnique;
                    newField.Description = this.Description;
                    // Taxonomy site columns receive no GroupName; only the last branch sets Group.
                    web.Fields.Add(newField);
                    web.Update();
                }
                else
                {
                    SPField newField = web.Fields.CreateNewField(TypeAsString, DisplayName);
                    // IsValueValid gates only this generic branch; lookup and taxonomy site
                    // columns are created regardless.
                    if ((newField != null) && (IsValueValid == true))
                    {
                        newField = AssignValuesToField(newField);
                        newField.Required = this.IsRequired;
                        newField.Indexed = this.IsEnforceUnique;
                        newField.EnforceUniqueValues = this.IsEnforceUnique;
                        newField.Description = this.Description;
                        // Group sorts the column in the site column gallery; its value reaches the
                        // web through SchemaXml below.
                        newField.Group = GroupName;
                        web.Fields.AddFieldAsXml(newField.SchemaXml, false, SPAddFieldOptions.Default);
                    }
                }
            }
            catch (Exception ex)
            {
                LoggingService.LogError(StringConstants.ListCreation, ex.Message);
            }
        }

        /// <summary>
        /// Returns the absolute default-view address, storing it in LstUrl so a later failure can
        /// still return the earlier value.
        /// </summary>
        public string ListUrl(Guid ListGuid)
        {
            try
            {
                SPList lst = SPContext.Current.Web.Lists.OfType<SPList>()
                                     .FirstOrDefault(l => object.Equals(l.ID, ListGuid));

                // The address is the list's DefaultViewUrl made absolute on the site's host.
                LstUrl = Microsoft.SharePoint.SPContext.Current.Site.MakeFullUrl(lst.DefaultViewUrl);
            }
            catch (Exception ex)
            {
                // An error page is shown only when no address was ever stored; otherwise the stale
                // LstUrl is returned after logging.
                if (LstUrl == null)
                {
                    SPUtility.TransferToErrorPage("");
                }
                LoggingService.LogError(StringConstants.ListCreation, ex.Message);
            }
            // Returns null only if the error-page transfer does not end the request.
            return LstUrl;
        }
        /// <summary>
        /// Extension point for type-specific settings; an override must return the field it was
        /// given or a replacement the caller will keep using.
        /// </summary>
        protected virtual SPField AssignValuesToField(SPField field)
        {
            // The format string wraps DefaultValue; a null DefaultValue is formatted as an empty
            // string by string.Format.
            field.DefaultValue = string.Format(StringConstants.DefaultValueString, this.DefaultValue);
            return field;
        }
    }

}
