using System;

// The old data layer's mapping attributes (namespace DrataVia.Data.DAOAttributes). They stand here,
// not in DrataVia.Data, because DrataVia.Data calls DrataVia.Library.Object (this part), which
// reads them: this is the lowest part that uses them.
namespace DrataVia.Data.DAOAttributes
{
    /// <summary>
    /// Kinds of link between two persistent classes. The lower-case names are the ones this library
    /// uses; the others are the names the value objects use for the same kinds.
    /// </summary>
    public enum DAORelationships
    {
        no_relationship = 0,
        one_to_one = 1,
        one_to_many = 2,
        many_to_one = 3,
        many_to_many = 4,
        OneToOne = one_to_one,
        OneToMany = one_to_many,
        ManyToOne = many_to_one,
        ManyToMany = many_to_many
    }

    /// <summary>
    /// What NHibernate does to the related objects when this one is saved or deleted.
    /// </summary>
    public enum DAOCascade
    {
        None = 0,
        All = 1,
        SaveUpdate = 2,
        Delete = 3
    }

    /// <summary>
    /// Marks a class as stored in TableName of the database named by ConnectionStringAlias.
    /// SequenceName, when set, names the id sequence (otherwise sq_ and the table name).
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = true)]
    public class DAOClass : Attribute
    {
        public DAOClass(string tableName, string connectionStringAlias)
        {
            TableName = tableName;
            ConnectionStringAlias = connectionStringAlias;
            SequenceName = "";
        }

        public string TableName { get; private set; }
        public string ConnectionStringAlias { get; private set; }
        public string SequenceName { get; set; }
    }

    /// <summary>
    /// Maps a property to Column. Size is the length of a text column (0: none); IdField marks the
    /// key, whose value the application assigns itself when AssignedId is set.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = false, Inherited = true)]
    public class DAOProperty : Attribute
    {
        public DAOProperty(string column, short size = 0, bool idField = false, bool assignedId = false)
        {
            Column = column;
            Size = size;
            IdField = idField;
            AssignedId = assignedId;
        }

        public string Column { get; private set; }
        public short Size { get; private set; }
        public bool IdField { get; private set; }
        public bool AssignedId { get; private set; }
    }

    /// <summary>
    /// Links a property to RelatedType. RelatedTable is the other table (the join table of a
    /// many-to-many link) and RelatedColumn the key column on the other side; when it is left empty
    /// the mapping uses the property's own column.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = false, Inherited = true)]
    public class DAORelationship : Attribute
    {
        private readonly DAOCascade _cascade;

        public DAORelationship(DAORelationships relationship, Type relatedType, string relatedTable, string relatedColumn, DAOCascade cascade, bool lazyLoad, bool inverse)
        {
            Relationship = relationship;
            RelatedType = relatedType;
            RelatedTable = relatedTable;
            RelatedColumn = relatedColumn;
            _cascade = cascade;
            LazyLoad = lazyLoad;
            Inverse = inverse;
        }

        public DAORelationships Relationship { get; private set; }
        public Type RelatedType { get; private set; }
        public string RelatedTable { get; private set; }
        public string RelatedColumn { get; set; }
        public bool LazyLoad { get; private set; }
        public bool Inverse { get; private set; }

        /// <summary>
        /// The cascade as NHibernate names it; empty for None.
        /// </summary>
        public string CascadeType
        {
            get
            {
                switch (_cascade)
                {
                    case DAOCascade.All: return "all";
                    case DAOCascade.SaveUpdate: return "save-update";
                    case DAOCascade.Delete: return "delete";
                    default: return "";
                }
            }
        }
    }

    /// <summary>
    /// A related object marked so is shared by reference when an object is cloned, not rebuilt.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = false, Inherited = true)]
    public class DAOShallowRead : Attribute
    {
    }
}
