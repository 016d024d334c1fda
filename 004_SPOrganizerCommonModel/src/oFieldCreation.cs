/*
 * Configures SharePoint columns of specific types (user, lookup, business data, taxonomy, choice,
 * number, date/time, boolean, generic) as subclasses of IFieldCreation. Most classes override
 * AssignValuesToField, which casts the incoming SPField to its concrete type, copies type-specific
 * settings onto it and returns the same field, or null when the cast fails. ChoiceFieldCreation
 * instead overrides CreateSiteColumn and CreateField and adds the column itself, either to the
 * current web's site columns or to a list found by id. Shared inputs such as DisplayName,
 * IsRequired, DefaultValue, Description and the lookup, business data and taxonomy settings are
 * inherited from IFieldCreation. Several classes read SPContext.Current, so they only work inside
 * a SharePoint request context.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.Utilities;
namespace SPOrganizer.Common.Model
{
    /// <summary>
    /// User Field Creation
    /// </summary>
    public class UserFieldCreation : IFieldCreation
    {
        private bool _AllowMultipleValues=false;
        /// <summary>
        /// True selects people only and false selects people and groups when the value is copied
        /// onto the user field's SelectionMode; no setting here gives groups only.
        /// </summary>
        private bool _UserSelectionMode = false;
        /// <summary>
        /// Copied unchanged into the user field's LookupField, so an unset value writes an empty
        /// string there.
        /// </summary>
        private string _SHowField=string.Empty;
        /// <summary>
        /// Whether Allow to Multi Select
        /// </summary>
        public bool AllowMultipleValues
        {
            get
            {
                return _AllowMultipleValues;
            }
            set
            {
                _AllowMultipleValues = value;
            }
        }
        /// <summary>
        /// User or Groups
        /// </summary>
        public bool UserSelectionMode
        {
            get
            {
                return _UserSelectionMode;
            }
            set
            {
                _UserSelectionMode = value;
            }
        }
        /// <summary>
        /// Show Field in User Resource
        /// </summary>
        public string SHowField
        {
            get
            {
                return _SHowField;
            }
            set
            {
                _SHowField = value;
            }
        }
        /// <summary>
        /// Assigns the properties to the SPFieldLookup and return the SPField that's has been created an collects
        /// the required attributes
        /// </summary>
        /// <param name="field">SpField Instance</param>
        /// <returns>returns the SPField</returns>
        protected override SPField AssignValuesToField(SPField field)
        {
            // The as cast yields null for any field that is not a user field; then nothing is set
            // and null is returned to the caller.
            SPFieldUser fieldLookup = field as SPFieldUser;
            if (fieldLookup != null)
            {
                fieldLookup.AllowMultipleValues = AllowMultipleValues;
                // Maps the boolean onto the two selection modes: true gives PeopleOnly and false
                // gives PeopleAndGroups.
                if (UserSelectionMode == true)
                {
                    fieldLookup.SelectionMode = SPFieldUserSelectionMode.PeopleOnly;
                }
                else
                {
                    fieldLookup.SelectionMode = SPFieldUserSelectionMode.PeopleAndGroups;
                }
                fieldLookup.LookupField = SHowField;
            }
            return fieldLookup;
        }
    }
    /// <summary>
    /// Lookup Field Creation
    /// </summary>
    public class LookupFieldCreation : IFieldCreation
    {
        
        /// <summary>
        /// Lookup field name
        /// </summary>
        public string lookupField
        {
            // Names the column in the target list whose value the lookup shows; it is written to
            // LookupField below.
            get;
            set;
        }

        /// <summary>
        /// Whether the lookup field allows multiple values
        /// </summary>
        public bool AllowMultipleValues { get; set; }
        /// <summary>
        ///  Assigns the properties to the SPField and return that's  crated and sets the values
        /// </summary>
        /// <param name="field">SpField Instance</param>
        /// <returns>returns the SpField</returns>
        protected override SPField AssignValuesToField(SPField field)
        {
            // SPContext.Current is null outside a SharePoint request, so this line throws there.
            SPWeb web = SPContext.Current.Web;
            // The target list is resolved by lookupListId from the current web's list collection,
            // whose Guid indexer throws when no list with that id exists.
            SPList lookupList = web.Lists[lookupListId];
            SPFieldLookup lookupfield = field as SPFieldLookup;
            // A field that is not an SPFieldLookup leaves lookupfield null, and null is returned
            // without changes.
            if (lookupfield != null)
            {
                lookupfield.Title = DisplayName;
                lookupfield.AllowMultipleValues = AllowMultipleValues;
                // The lookup web is set to the context web's ID, so the target list must live in
                // that same web.
                lookupfield.LookupWebId = web.ID;
                lookupfield.LookupField = lookupField;
            }
            return lookupfield;
        }
         
    }
    /// <summary>
    /// BCS Field Creation
    /// </summary>
    public class BcsFieldCreation : IFieldCreation
    {
        /// <summary>
        /// Assigns the properties to the SPField and return that's  crated and sets the values
        /// </summary>
        /// <param name="field">SpField Instance</param>
        /// <returns>returns the SpField</returns>
        protected override SPField AssignValuesToField(SPField field)
        {
            // No null check follows this cast, so a field that is not a business data field makes
            // the first property assignment below throw NullReferenceException.
            SPBusinessDataField BDCfield = field as SPBusinessDataField;
            // The service context comes from siteCollection, which was captured from SPContext
            // when the instance was constructed.
            SPServiceContext serviceContext = SPServiceContext.GetContext(siteCollection);
            // The Business Data Connectivity service is fetched from the local farm's services and
            // supplies the metadata catalog.
            Microsoft.SharePoint.BusinessData.SharedService.BdcService bdcService = SPFarm.Local.Services.GetValue<Microsoft.SharePoint.BusinessData.SharedService.BdcService>();
            Microsoft.BusinessData.MetadataModel.IMetadataCatalog metadataCatalog = bdcService.GetDatabaseBackedMetadataCatalog(serviceContext);
            Microsoft.BusinessData.MetadataModel.Collections.INamespacedEntityDictionaryDictionary namespacesEntities = metadataCatalog.GetEntities("*");
            Microsoft.SharePoint.BusinessData.MetadataModel.DatabaseBackedMetadataCatalog databaseMetadataCatalog = null;
            databaseMetadataCatalog = bdcService.GetDatabaseBackedMetadataCatalog(serviceContext);
            Microsoft.BusinessData.MetadataModel.Collections.INamedLobSystemDictionary LobSystems = databaseMetadataCatalog.GetLobSystems("*");
            // The entity is looked up with the site collection URL as its namespace and
            // BcsEntityName as its name; its namespace and name are then written to the field.
            Microsoft.BusinessData.MetadataModel.IEntity entity = metadataCatalog.GetEntity(siteCollection.Url, BcsEntityName);
            // The entity's LOB system supplies the name that is written to SystemInstanceName
            // below.
            Microsoft.BusinessData.MetadataModel.ILobSystem lobSystem = entity.GetLobSystem();
            Microsoft.BusinessData.MetadataModel.Collections.INamedLobSystemInstanceDictionary lobSystemInstances = lobSystem.GetLobSystemInstances();
            // Secondary fields are the extra entity fields named in bcsSecFields that the column
            // carries alongside the main one.
            BDCfield.SetSecondaryFieldsNames(bcsSecFields);
            BDCfield.SystemInstanceName = lobSystem.Name;
            BDCfield.EntityNamespace = entity.Namespace;
            BDCfield.EntityName = entity.Name;
            BDCfield.HasActions = BcsHasActions;
            // BcsEntityField names the entity field whose value the column displays.
            BDCfield.BdcFieldName = BcsEntityField;
            return BDCfield;
        }
        /// <summary>
        /// Initialised when the object is constructed, so instances must be created inside a
        /// SharePoint request; every later call uses this same site collection.
        /// </summary>
        private SPSite siteCollection = SPContext.Current.Site;
    }
    /// <summary>
    /// Taxonomy Field Creation
    /// </summary>
    public class TaxonomyFieldCreation : IFieldCreation
    {
        /// <summary>
        /// Written to the taxonomy field's Open property, which decides whether users may add new
        /// terms while filling in the column.
        /// </summary>
        private bool _AllowFillIn = false;
        /// <summary>
        /// Fill In choices allow 
        /// </summary>
        public bool AllowFillIn
        {
            get
            {
                return _AllowFillIn;
            }
            set
            {
                _AllowFillIn = value;
            }
        }
        /// <summary>
        /// Written to IsPathRendered: true shows each term with its full path, false shows only the
        /// term label.
        /// </summary>
        private bool _TaxDisplayFormat = false;

        /// <summary>
        /// Display Taxonomy Format
        /// </summary>
        public bool TaxDisplayFormat
        {
            get
            {
                return _TaxDisplayFormat;
            }
            set
            {
                _TaxDisplayFormat = value;
            }
        }
        /// <summary>
        /// AssignValues for TaxonomyField
        /// </summary>
        /// <param name="field"></param>
        /// <returns></returns>
        protected override SPField AssignValuesToField(SPField field)
        {
            // The path holds ids separated by slashes: segment 0 is the term store id, 1 the group
            // id and 2 the term set id; for example "s/g/t" splits into three parts.
            string[] treePaths = taxTreeValuePath.Split('/');
            Microsoft.SharePoint.Taxonomy.TaxonomySession taxonomySession = new Microsoft.SharePoint.Taxonomy.TaxonomySession(SPContext.Current.Site);
            // No null check follows this cast; a field of another type makes the assignments below
            // throw NullReferenceException.
            Microsoft.SharePoint.Taxonomy.TaxonomyField taxonomyField = field as Microsoft.SharePoint.Taxonomy.TaxonomyField;
            Microsoft.SharePoint.Taxonomy.TermStore termStore = null;
            Microsoft.SharePoint.Taxonomy.Group group = null;
            Microsoft.SharePoint.Taxonomy.TermSet termSet = null;
            Microsoft.SharePoint.Taxonomy.Term anchorTerm = null;
            // Configuration runs only when the separator count equals taxTreeDepth: a
            // three-segment path has Length - 1 = 2 and needs depth 2. Otherwise the field is
            // returned unchanged.
            if (treePaths.Length - 1 == taxTreeDepth)
            {
                // Each loop scans the whole collection and keeps the last match; a segment that is
                // not a GUID makes new Guid throw FormatException, and no match leaves termStore
                // null so the next loop throws.
                foreach (Microsoft.SharePoint.Taxonomy.TermStore lst in taxonomySession.TermStores)
                {
                    if (lst.Id == new Guid(treePaths[0]))
                    {
                        termStore = lst;
                    }
                }
                // The group is searched only inside the term store found above and the term set
                // only inside that group, so all three ids must belong to one chain.
                foreach (Microsoft.SharePoint.Taxonomy.Group grp in termStore.Groups)
                {
                    if (grp.Id == new Guid(treePaths[1]))
                    {
                        group = grp;
                    }
                }
                foreach (Microsoft.SharePoint.Taxonomy.TermSet trmset in group.TermSets)
                {
                    if (trmset.Id == new Guid(treePaths[2]))
                    {
                        termSet = trmset;
                    }
                }
                // A depth above 2 means the column is anchored below the term set; the anchor is
                // found by the id in selectedtaxTermset, not by a further path segment.
                if (taxTreeDepth > 2)
                {
                   foreach (Microsoft.SharePoint.Taxonomy.Term termSetItem in termSet.GetAllTerms())
                    {
                        string path = termSetItem.GetPath();
                        if (termSetItem.Id == new Guid(selectedtaxTermset))
                        {
                            anchorTerm = termSetItem;
                        }
                    }
                   // When no term in the set has the selectedtaxTermset id, anchorTerm stays null
                   // and this line throws NullReferenceException.
                   taxonomyField.AnchorId = anchorTerm.Id;
                }
                // SspId identifies the term store; together with TermSetId and the optional
                // AnchorId it fixes which terms the column offers.
                taxonomyField.SspId = termStore.Id;
                taxonomyField.TermSetId = termSet.Id;
                taxonomyField.AllowMultipleValues = taxAllowMultipleValues;
                taxonomyField.Title = taxonomyField.Title;
                taxonomyField.Open = AllowFillIn;
                taxonomyField.IsPathRendered = TaxDisplayFormat;
            }
            return taxonomyField;
        }
        
    }
    /// <summary>
    /// Choice Field Creation
    /// </summary>
    public class ChoiceFieldCreation : IFieldCreation
    {
        /// <summary>
        /// Added to the new field with AddRange, which throws ArgumentNullException when no choices
        /// were set.
        /// </summary>
        private string[] _Choices;
        /// <summary>
        /// Choices for Choice Filed Type
        /// </summary>
        public string[] Choices
        {
            get {
                return _Choices;
            }
            set
            {
                _Choices = value;
            }
        }
        /// <summary>
        /// Choice Field Default Value
        /// </summary>
        public override object DefaultValue
        {
            // Forwards to the base property unchanged; it is converted to a string only when the
            // field is created.
            get
            {
                return base.DefaultValue;
            }
            set
            {
                base.DefaultValue = value;
            }
        }
        /// <summary>
        ///  Whether the Field is Multi Choice Field
        /// </summary>
        public bool IsMultiChoiceField
        {
            get;
            set;
        }

        /// <summary>
        /// Choice field Format Type
        /// </summary>
        public object ChoiceType
        {
            get
            {
                return _ColChoiceType;
            }
            set
            {               
               // Unboxes the object: a boxed SPChoiceFormatType or a boxed int works, while any
               // other type throws InvalidCastException.
               _ColChoiceType = (SPChoiceFormatType)value;
            }
        }
        /// <summary>
        /// Starts as Dropdown and is applied only to single-choice fields, through EditFormat.
        /// </summary>
        private SPChoiceFormatType _ColChoiceType = SPChoiceFormatType.Dropdown;
        /// <summary>
        /// Create a New Choice Field in the Site
        /// </summary>
        /// <param name="GroupName">Group to Create the new Site Column</param>
        public override void CreateSiteColumn(string GroupName, bool IsValueValid)
        {
            // Site columns are added to the context web's field collection; nothing happens when
            // there is no context web or when IsValueValid is false.
            SPWeb web = SPContext.Current.Web;

            if (web != null)
            {
                if (IsValueValid)
                {
                    // ContainsField tests by name, so an existing column with the same name is
                    // left untouched instead of being updated.
                    if (!web.Fields.ContainsField(DisplayName))
                    {
                        string id = string.Empty;
                        SPField newField = null;
                        if (IsMultiChoiceField)
                        {
                            // Fields.Add returns the internal name of the new field, which is then
                            // used to fetch it back as its concrete type for further settings.
                            id = web.Fields.Add(DisplayName, SPFieldType.MultiChoice, IsRequired);
                            SPFieldMultiChoice newChoiceField = web.Fields.GetFieldByInternalName(id) as SPFieldMultiChoice;
                            if (newChoiceField != null)
                            {
                                newChoiceField.Choices.AddRange(Choices);
                                // FillInChoice set to false means users cannot enter values
                                // outside Choices.
                                newChoiceField.FillInChoice = false;
                                newField = newChoiceField;
                            }
                        }
                        else
                        {
                            id = web.Fields.Add(DisplayName, SPFieldType.Choice, IsRequired);
                            SPFieldChoice newChoiceField = web.Fields.GetFieldByInternalName(id) as SPFieldChoice;
                            if (newChoiceField != null)
                            {
                                newChoiceField.Choices.AddRange(Choices);
                                newChoiceField.EditFormat = _ColChoiceType;
                                newChoiceField.FillInChoice = false;
                                newField = newChoiceField;
                            }
                        }
                        if (newField != null)
                        {
                            // A null DefaultValue leaves the field without a default value.
                            newField.DefaultValue = DefaultValue != null ? DefaultValue.ToString() : null;
                            // Indexed is set before EnforceUniqueValues because SharePoint
                            // requires an indexed column before it will enforce unique values.
                            newField.Indexed = IsEnforceUnique;
                            newField.EnforceUniqueValues = IsEnforceUnique;
                            newField.Description = Description;
                            newField.Group = GroupName;
                            // The field is persisted first, then the web is updated so the new
                            // site column and its group are saved.
                            newField.Update();
                            web.Update();
                        }
                    }
                }
            }
        }
        public override void CreateField(Guid ListGuid)
        {
            // The list is found by id among the context web's lists; FirstOrDefault returns null
            // when none matches, and then nothing is created.
            SPList ColumnList = SPContext.Current.Web.Lists.OfType<SPList>().FirstOrDefault(lst => Object.Equals(lst.ID, ListGuid));
            if (ColumnList != null)
            {
                // HasCreateFieldAlreadyExists set to true skips the name check, so the column is
                // added even when a field with that name already exists.
                if(HasCreateFieldAlreadyExists || !ColumnList.Fields.ContainsField(DisplayName))
                {
                    string id = string.Empty;
                    SPField newField = null;
                    if (IsMultiChoiceField)
                    {
                        id = ColumnList.Fields.Add(DisplayName, SPFieldType.MultiChoice, IsRequired);
                        SPFieldMultiChoice newChoiceField = ColumnList.Fields.GetFieldByInternalName(id) as SPFieldMultiChoice;
                        if (newChoiceField != null)
                        {
                            newChoiceField.Choices.AddRange(Choices);
                            newChoiceField.FillInChoice = false;
                            newField = newChoiceField;
                        }
                    }
                    else
                    {
                        id = ColumnList.Fields.Add(DisplayName, SPFieldType.Choice, IsRequired);
                        SPFieldChoice newChoiceField = ColumnList.Fields.GetFieldByInternalName(id) as SPFieldChoice;
                        if (newChoiceField != null)
                        {
                            newChoiceField.Choices.AddRange(Choices);
                            newChoiceField.EditFormat = _ColChoiceType;
                            newChoiceField.FillInChoice = false;
                            newField = newChoiceField;
                        }
                    }
                    if (newField != null)
                    {
                        // Same settings as the site column path except that no Group is set, since
                        // groups apply only to site columns.
                        newField.DefaultValue = DefaultValue != null ? DefaultValue.ToString() : null;
                        newField.Indexed = IsEnforceUnique;
                        newField.EnforceUniqueValues = IsEnforceUnique;
                        newField.Description = Description;
                        newField.Update();
                        // When requested, the new column is appended to the list's default view,
                        // which must be updated on its own to save the change.
                        if (IsAddtoDefaultView)
                        {
                            SPView defaultView = ColumnList.DefaultView;
                            defaultView.ViewFields.Add(newField);
                            defaultView.Update();
                        }
                        ColumnList.Update();
                    }
                }
            }
        }
    }
    /// <summary>
    /// Number Field Creattion
    /// </summary>
    public class NumberFieldCreattion : IFieldCreation
    {
        /// <summary>
        /// Both bounds start at 0 and are always written, so leaving both unset limits the number
        /// column to the range 0 to 0.
        /// </summary>
        private long _MinValue =0;
        /// <summary>
        /// Min Value for Number Field
        /// </summary>
        public long MinValue
        {
            get {
                return _MinValue;
            }
            set
            {
                _MinValue = value;
            }
        }
        private long _MaxValue = 0;
        /// <summary>
        /// Max Value for Number Field
        /// </summary>
        public long MaxValue
        {
            get
            {
                return _MaxValue;
            }
            set
            {
                _MaxValue = value;
            }
        }
        /// <summary>
        /// Number Field Default Value
        /// </summary>
        public override object DefaultValue
        {
            get
            {
                return base.DefaultValue;
            }
            set
            {
                base.DefaultValue = value;
            }
        }
        /// <summary>
        /// Number Format Type
        /// </summary>
        public object NumberFormatType
        {
            get
            {
                return _NumValue;
            }
            set
            {
                // Unboxes the object: only a boxed SPNumberFormatTypes or a compatible boxed
                // integer is accepted; other types throw InvalidCastException.
                _NumValue =(SPNumberFormatTypes)value;
            }
        }
        /// <summary>
        /// Starts as Automatic, which is written to the field's DisplayFormat when no format is
        /// given.
        /// </summary>
        private SPNumberFormatTypes _NumValue=SPNumberFormatTypes.Automatic;
        /// <summary>
        /// Assigns the properties to the SPFieldNumber and return the SPField that's has been created an collects
        /// the required attributes
        /// </summary>
        /// <param name="field">SpField Instance</param>
        /// <returns>returns the SPField</returns>
        protected override SPField AssignValuesToField(SPField field)
        {
            SPFieldNumber fieldNum = field as SPFieldNumber;
            if (fieldNum != null)
            {
                fieldNum.MinimumValue = MinValue;
                fieldNum.MaximumValue = MaxValue;
                // string.Format turns a null DefaultValue into an empty string and formats numbers
                // with the current culture, so 1.5 becomes "1,5" under a culture that uses a
                // decimal comma.
                fieldNum.DefaultValue = string.Format("{0}", DefaultValue);
                fieldNum.DisplayFormat = _NumValue;
            }
            return fieldNum;
        }
    }
    /// <summary>
    /// Date Time Field Creation
    /// </summary>
    public class DateTimeFieldCreation : IFieldCreation
    {
        /// <summary>
        /// True writes DateOnly and false writes DateTime to the field's DisplayFormat.
        /// </summary>
        private bool _IsDateOnly =false;
        /// <summary>
        /// Whether Display only Date
        /// </summary>
        public bool IsDateOnly
        {
            get
            {
                return _IsDateOnly;
            }
            set
            {
                _IsDateOnly = value;
            }
        }
        /// <summary>
        /// Date Time Default Value
        /// </summary>
        public override object DefaultValue
        {
            get
            {
                return base.DefaultValue;
            }
            set
            {
                base.DefaultValue = value;
            }
        }
        /// <summary>
        /// Assigns the properties to the SPFieldDateTime and return the SPField that's has been created an collects
        /// the required attributes
        /// </summary>
        /// <param name="field">SpField Instance</param>
        /// <returns>returns the SPField</returns>
        protected override SPField AssignValuesToField(SPField field)
        {
            SPFieldDateTime fieldDate = field as SPFieldDateTime;
            if (fieldDate != null)
            {
                SPWeb web = SPContext.Current.Web;
                // The initial current time is never stored; it is replaced by the parsed default,
                // or ignored when no default exists.
                DateTime dt = DateTime.Now;
                // DateTime.Parse uses the current culture and throws on unparseable input;
                // when no default is given, no default date is set.
                if (DefaultValue != null)
                    dt = DateTime.Parse(DefaultValue.ToString());
                // Only the display format is affected; the stored default keeps the time part
                // either way.
                fieldDate.DisplayFormat = IsDateOnly ? SPDateTimeFieldFormatType.DateOnly : SPDateTimeFieldFormatType.DateTime;
                // "HH" is the 24-hour clock, so 14:30 is written as "14:30:00".
                fieldDate.DefaultValue = DefaultValue != null ? dt.ToString("yyyy-MM-dd HH:mm:ss") : null;
            }
            return fieldDate;
        }
    }
    /// <summary>
    /// Boolean Field Creation
    /// </summary>
    public class BooleanFieldCreation : IFieldCreation
    {
        /// <summary>
        /// Boolean Default Value
        /// </summary>
        public override object DefaultValue
        {
            get
            {
                return base.DefaultValue;
            }
            set
            {
                base.DefaultValue = value;
            }
        }
        /// <summary>
        /// Assigns the properties to the SPField and return that's  crated and sets the values
        /// </summary>
        /// <param name="field">SpField Instance</param>
        /// <returns>returns the SpField</returns>
        protected override SPField AssignValuesToField(SPField field)
        {
            SPFieldBoolean boolField = field as SPFieldBoolean;
            if (boolField != null)
            {
                // Compares case-sensitively against the strings bool.ToString produces: true gives
                // "True" and stores "1". Any other text such as "true" leaves the default unset,
                // and a null DefaultValue throws NullReferenceException here.
                if (this.DefaultValue.ToString() == "True")
                {
                    boolField.DefaultValue = "1";
                }
                else if (this.DefaultValue.ToString() == "False")
                {
                    boolField.DefaultValue = "0";
                }
            }
            return boolField;
        }

    }
    /// <summary>
    /// Field Creation
    /// </summary>
    public class FieldCreation : IFieldCreation
    {
        /// <summary>
        /// Common Default Value
        /// </summary>
        public override object DefaultValue
        {
            // Only forwards to the base property, so this class adds no setting of its own beyond
            // what IFieldCreation provides.
            get
            {
                return base.DefaultValue;
            }
            set
            {
                base.DefaultValue = value;
            }
        }
    }
}
