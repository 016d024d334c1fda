/*
 * Maps two database tables, an item clean-up log and an error log, to LINQ to SQL entity classes,
 * one object per row. Each public property stores its value in a private field named by the Column
 * Storage attribute. Every setter follows the same pattern: it ignores assignments of an equal
 * value, raises PropertyChanging, stores the value, then raises PropertyChanged with the property
 * name. A DataContext relies on this sequence to track which entities changed and need an UPDATE.
 * In both classes the Id key is generated by the database and copied back into the object after
 * insert.
 */
using System;
using System.Data.Linq;
using System.Data.Linq.Mapping;
using System.ComponentModel;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Taxonomy;

namespace DORNEMEX.Service.Entities
{
    using System.Data.Linq;
    using System.Data.Linq.Mapping;
    using System.Data;
    using System.Linq.Expressions;
    using System.ComponentModel;
    using System;

    /// <summary>
    /// One row of dbo.ItemCleanUps. Columns declared NOT NULL use non-nullable value types, so a
    /// row built in code that never sets them saves their default values; the nullable date and
    /// Guid columns may be left as null.
    /// </summary>
    [Table(Name = "dbo.ItemCleanUps")]
    public class ItemCleanUp : INotifyPropertyChanging, INotifyPropertyChanged
    {

        /// <summary>
        /// Created once and shared by every instance and every property. Its name is empty, so a
        /// PropertyChanging listener learns only that this object is about to change, not which
        /// property.
        /// </summary>
        private static PropertyChangingEventArgs emptyChangingEventArgs = new PropertyChangingEventArgs(String.Empty);

        /// <summary>
        /// Backing field for Id, named in its Column attribute's Storage so LINQ to SQL can read
        /// and write the field directly without running the setter.
        /// </summary>
        private int _Id;

        private System.Guid _SitecollectionId;

        private System.Guid _WebId;

        private System.Guid _ParentwebId;

        private System.Guid _ListId;

        private int _Listitemid;

        private string _ListName;

        private string _ItemTitle;

        private string _Name;

        private string _Deletedby;

        private System.Nullable<System.DateTime> _Deleteddate;

        private System.Nullable<System.Guid> _RecycleId;

        private string _IconUrl;

        private long _FileSize;

        private bool _IsDelete;

        private string _Remarks;

        private string _Status;

        public ItemCleanUp()
        {
        }

        /// <summary>
        /// Identity primary key. Because IsDbGenerated is set, the value is supplied by the
        /// database, and AutoSync.OnInsert reads it back into this object once SubmitChanges
        /// inserts the row.
        /// </summary>
        [Column(Storage = "_Id", AutoSync = AutoSync.OnInsert, DbType = "Int NOT NULL IDENTITY", IsPrimaryKey = true, IsDbGenerated = true)]
        public int Id
        {
            get
            {
                return this._Id;
            }
            set
            {
                // Equality guard: assigning the value already held raises neither event, so change
                // tracking does not see an edit. For example, setting Id to 7 when it is already 7
                // does nothing.
                if ((this._Id != value))
                {
                    // Changing is raised before the field is written so a listener can still read
                    // the old value, and Changed is raised after so it sees the new one; swapping
                    // the order would break that contract.
                    this.SendPropertyChanging();
                    this._Id = value;
                    this.SendPropertyChanged("Id");
                }
            }
        }

        [Column(Storage = "_SitecollectionId", DbType = "UniqueIdentifier NOT NULL")]
        public System.Guid SitecollectionId
        {
            get
            {
                return this._SitecollectionId;
            }
            set
            {
                if ((this._SitecollectionId != value))
                {
                    this.SendPropertyChanging();
                    this._SitecollectionId = value;
                    this.SendPropertyChanged("SitecollectionId");
                }
            }
        }

        [Column(Storage = "_WebId", DbType = "UniqueIdentifier NOT NULL")]
        public System.Guid WebId
        {
            get
            {
                return this._WebId;
            }
            set
            {
                if ((this._WebId != value))
                {
                    this.SendPropertyChanging();
                    this._WebId = value;
                    this.SendPropertyChanged("WebId");
                }
            }
        }

        [Column(Storage = "_ParentwebId", DbType = "UniqueIdentifier NOT NULL")]
        public System.Guid ParentwebId
        {
            get
            {
                return this._ParentwebId;
            }
            set
            {
                if ((this._ParentwebId != value))
                {
                    this.SendPropertyChanging();
                    this._ParentwebId = value;
                    this.SendPropertyChanged("ParentwebId");
                }
            }
        }

        /// <summary>
        /// Guid columns are compared by value, so assigning an equal Guid from another source
        /// raises no events.
        /// </summary>
        [Column(Storage = "_ListId", DbType = "UniqueIdentifier NOT NULL")]
        public System.Guid ListId
        {
            get
            {
                return this._ListId;
            }
            set
            {
                if ((this._ListId != value))
                {
                    this.SendPropertyChanging();
                    this._ListId = value;
                    this.SendPropertyChanged("ListId");
                }
            }
        }

        /// <summary>
        /// Plain int mapped to a NOT NULL column; a row that never sets it is saved with 0.
        /// </summary>
        [Column(Storage = "_Listitemid", DbType = "Int NOT NULL")]
        public int Listitemid
        {
            get
            {
                return this._Listitemid;
            }
            set
            {
                if ((this._Listitemid != value))
                {
                    this.SendPropertyChanging();
                    this._Listitemid = value;
                    this.SendPropertyChanged("Listitemid");
                }
            }
        }

        [Column(Storage = "_ListName", DbType = "NVarChar(MAX)")]
        public string ListName
        {
            get
            {
                return this._ListName;
            }
            set
            {
                // String != compares the text, not the reference, so assigning an equal string
                // held in another instance raises no events. Null and a non-null string count as
                // different.
                if ((this._ListName != value))
                {
                    this.SendPropertyChanging();
                    this._ListName = value;
                    this.SendPropertyChanged("ListName");
                }
            }
        }

        [Column(Storage = "_ItemTitle", DbType = "NVarChar(MAX)")]
        public string ItemTitle
        {
            get
            {
                return this._ItemTitle;
            }
            set
            {
                if ((this._ItemTitle != value))
                {
                    this.SendPropertyChanging();
                    this._ItemTitle = value;
                    this.SendPropertyChanged("ItemTitle");
                }
            }
        }

        [Column(Storage = "_Name", DbType = "NVarChar(MAX)")]
        public string Name
        {
            get
            {
                return this._Name;
            }
            set
            {
                if ((this._Name != value))
                {
                    this.SendPropertyChanging();
                    this._Name = value;
                    this.SendPropertyChanged("Name");
                }
            }
        }

        [Column(Storage = "_Deletedby", DbType = "NVarChar(MAX)")]
        public string Deletedby
        {
            get
            {
                return this._Deletedby;
            }
            set
            {
                if ((this._Deletedby != value))
                {
                    this.SendPropertyChanging();
                    this._Deletedby = value;
                    this.SendPropertyChanged("Deletedby");
                }
            }
        }

        /// <summary>
        /// Nullable column. The != here is lifted: null against null counts as equal and raises
        /// nothing, while null against any date counts as a change.
        /// </summary>
        [Column(Storage = "_Deleteddate", DbType = "DateTime")]
        public System.Nullable<System.DateTime> Deleteddate
        {
            get
            {
                return this._Deleteddate;
            }
            set
            {
                if ((this._Deleteddate != value))
                {
                    this.SendPropertyChanging();
                    this._Deleteddate = value;
                    this.SendPropertyChanged("Deleteddate");
                }
            }
        }

        /// <summary>
        /// Nullable Guid with the same lifted comparison as Deleteddate, so clearing it to null
        /// from a value is tracked as a change.
        /// </summary>
        [Column(Storage = "_RecycleId", DbType = "UniqueIdentifier")]
        public System.Nullable<System.Guid> RecycleId
        {
            get
            {
                return this._RecycleId;
            }
            set
            {
                if ((this._RecycleId != value))
                {
                    this.SendPropertyChanging();
                    this._RecycleId = value;
                    this.SendPropertyChanged("RecycleId");
                }
            }
        }

        [Column(Storage = "_IconUrl", DbType = "NVarChar(MAX)")]
        public string IconUrl
        {
            get
            {
                return this._IconUrl;
            }
            set
            {
                if ((this._IconUrl != value))
                {
                    this.SendPropertyChanging();
                    this._IconUrl = value;
                    this.SendPropertyChanged("IconUrl");
                }
            }
        }

        /// <summary>
        /// BigInt NOT NULL column held in a long; a row that never sets it is saved with 0.
        /// </summary>
        [Column(Storage = "_FileSize", DbType = "BigInt NOT NULL")]
        public long FileSize
        {
            get
            {
                return this._FileSize;
            }
            set
            {
                if ((this._FileSize != value))
                {
                    this.SendPropertyChanging();
                    this._FileSize = value;
                    this.SendPropertyChanged("FileSize");
                }
            }
        }

        /// <summary>
        /// Bit NOT NULL column; a row that never sets it is saved with false.
        /// </summary>
        [Column(Storage = "_IsDelete", DbType = "Bit NOT NULL")]
        public bool IsDelete
        {
            get
            {
                return this._IsDelete;
            }
            set
            {
                if ((this._IsDelete != value))
                {
                    this.SendPropertyChanging();
                    this._IsDelete = value;
                    this.SendPropertyChanged("IsDelete");
                }
            }
        }

        [Column(Storage = "_Remarks", DbType = "NVarChar(MAX)")]
        public string Remarks
        {
            get
            {
                return this._Remarks;
            }
            set
            {
                if ((this._Remarks != value))
                {
                    this.SendPropertyChanging();
                    this._Remarks = value;
                    this.SendPropertyChanged("Remarks");
                }
            }
        }

        [Column(Storage = "_Status", DbType = "NVarChar(MAX)")]
        public string Status
        {
            get
            {
                return this._Status;
            }
            set
            {
                if ((this._Status != value))
                {
                    this.SendPropertyChanging();
                    this._Status = value;
                    this.SendPropertyChanged("Status");
                }
            }
        }

        /// <summary>
        /// Raised before any mapped property changes, always with the shared empty-name arguments.
        /// </summary>
        public event PropertyChangingEventHandler PropertyChanging;

        /// <summary>
        /// Raised after a mapped property changes, carrying that property's name.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Does nothing when there are no subscribers. Virtual, so a subclass can change or extend
        /// what happens before each property write.
        /// </summary>
        protected virtual void SendPropertyChanging()
        {
            if ((this.PropertyChanging != null))
            {
                this.PropertyChanging(this, emptyChangingEventArgs);
            }
        }

        /// <summary>
        /// Unlike the changing event, each call allocates fresh arguments carrying the property
        /// name, so listeners can tell which property was updated.
        /// </summary>
        protected virtual void SendPropertyChanged(String propertyName)
        {
            if ((this.PropertyChanged != null))
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }

    /// <summary>
    /// One row of dbo.ErrorLoggings. It uses the same setter and notification pattern as
    /// ItemCleanUp, with its own static arguments and its own events.
    /// </summary>
    [Table(Name = "dbo.ErrorLoggings")]
    public class ErrorLogging : INotifyPropertyChanging, INotifyPropertyChanged
    {

        /// <summary>
        /// A separate shared instance with an empty name, used for every PropertyChanging raised by
        /// this class.
        /// </summary>
        private static PropertyChangingEventArgs emptyChangingEventArgs = new PropertyChangingEventArgs(String.Empty);

        private int _Id;

        private System.Guid _SiteId;

        private string _Modulename;

        private string _Functionname;

        private string _Errormessage;

        public ErrorLogging()
        {
        }

        /// <summary>
        /// Identity primary key generated by the database and copied back into this object after
        /// insert, as in ItemCleanUp.
        /// </summary>
        [Column(Storage = "_Id", AutoSync = AutoSync.OnInsert, DbType = "Int NOT NULL IDENTITY", IsPrimaryKey = true, IsDbGenerated = true)]
        public int Id
        {
            get
            {
                return this._Id;
            }
            set
            {
                if ((this._Id != value))
                {
                    this.SendPropertyChanging();
                    this._Id = value;
                    this.SendPropertyChanged("Id");
                }
            }
        }

        /// <summary>
        /// NOT NULL Guid column; a row that never sets it is saved with the default Guid value.
        /// </summary>
        [Column(Storage = "_SiteId", DbType = "UniqueIdentifier NOT NULL")]
        public System.Guid SiteId
        {
            get
            {
                return this._SiteId;
            }
            set
            {
                if ((this._SiteId != value))
                {
                    this.SendPropertyChanging();
                    this._SiteId = value;
                    this.SendPropertyChanged("SiteId");
                }
            }
        }

        /// <summary>
        /// Mapped as required: NOT NULL in the DbType and CanBeNull = false in the mapping. The
        /// setter itself performs no null check, so a null assigned here is not rejected when the
        /// property is set.
        /// </summary>
        [Column(Storage = "_Modulename", DbType = "NVarChar(MAX) NOT NULL", CanBeNull = false)]
        public string Modulename
        {
            get
            {
                return this._Modulename;
            }
            set
            {
                if ((this._Modulename != value))
                {
                    this.SendPropertyChanging();
                    this._Modulename = value;
                    this.SendPropertyChanged("Modulename");
                }
            }
        }

        /// <summary>
        /// Required in the same way as Modulename; the setter accepts any string, including null.
        /// </summary>
        [Column(Storage = "_Functionname", DbType = "NVarChar(MAX) NOT NULL", CanBeNull = false)]
        public string Functionname
        {
            get
            {
                return this._Functionname;
            }
            set
            {
                if ((this._Functionname != value))
                {
                    this.SendPropertyChanging();
                    this._Functionname = value;
                    this.SendPropertyChanged("Functionname");
                }
            }
        }

        /// <summary>
        /// The only optional column in this class, so it may be left null when the row is saved.
        /// </summary>
        [Column(Storage = "_Errormessage", DbType = "NVarChar(MAX)")]
        public string Errormessage
        {
            get
            {
                return this._Errormessage;
            }
            set
            {
                if ((this._Errormessage != value))
                {
                    this.SendPropertyChanging();
                    this._Errormessage = value;
                    this.SendPropertyChanged("Errormessage");
                }
            }
        }

        public event PropertyChangingEventHandler PropertyChanging;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Does nothing when no one has subscribed; otherwise passes this object and the shared
        /// empty-name arguments.
        /// </summary>
        protected virtual void SendPropertyChanging()
        {
            if ((this.PropertyChanging != null))
            {
                this.PropertyChanging(this, emptyChangingEventArgs);
            }
        }

        /// <summary>
        /// Builds new arguments for each notification so the property name reaches every
        /// PropertyChanged listener.
        /// </summary>
        protected virtual void SendPropertyChanged(String propertyName)
        {
            if ((this.PropertyChanged != null))
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
#pragma warning restore 1591
