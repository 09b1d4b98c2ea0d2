' The mapping attributes of the DataMapper (DrataVia.DataMapper). They stand here, in the lowest part whose classes
' carry them, because DrataVia.DataMapper builds on DrataVia.ConnectionString and DrataVia.Providers, which build on this part.
Namespace Global.DrataVia.DataMapper.DMPAttributes

    Public Enum DMPMappingType
        Table = 0
        Procedure = 1
    End Enum

    Public Enum DMPRelationships
        OneToOne = 0
        OneToMany = 1
        ManyToOne = 2
        ManyToMany = 3
    End Enum

    ''' <summary>
    ''' None is 0, so a cascade written as 0 means none. NoCascade and Inherit keep NHibernate's
    ''' default, which is none.
    ''' </summary>
    Public Enum DMPCascade
        None = 0
        All = 1
        AllDeleteOrphans = 2
        Delete = 3
        DeleteOrphans = 4
        SaveUpdate = 5
        NoCascade = None
        Inherit = None
        DeleteOrphan = DeleteOrphans
    End Enum

    ''' <summary>
    ''' Stands where DMPIdProperty takes its size; a normal id column has no size.
    ''' </summary>
    Public Enum IdColumnType
        IdColumnNormal = 0
    End Enum

    Public Interface IClass
        ReadOnly Property ConnectionStringAlias As String
        ReadOnly Property DataSourceName As String
        ReadOnly Property SequenceName As String
        ReadOnly Property Parameters As String
        ReadOnly Property Type As DMPMappingType
    End Interface

    Public Interface IProperty
        ReadOnly Property Column As String
        ReadOnly Property Size As Integer
        ReadOnly Property JoinAlias As String
        ReadOnly Property IdField As Boolean
        ReadOnly Property AssignedId As Boolean
        ReadOnly Property Unique As Boolean
        ReadOnly Property Required As Boolean
    End Interface

    Public Interface IRelationship
        ReadOnly Property RelationshipType As DMPRelationships
        ReadOnly Property RelatedType As Type
        ReadOnly Property IdColumn As String
        ReadOnly Property RelatedColumn As String
        ReadOnly Property RelatedTable As String
        ReadOnly Property CascadeType As DMPCascade
        ReadOnly Property LazyLoad As Boolean
        ReadOnly Property Inverse As Boolean
        ReadOnly Property Constrained As Boolean
        ReadOnly Property OrderBy As String
    End Interface

#Region " Classes "

    <Serializable, AttributeUsage(AttributeTargets.Class)>
    Public Class DMPBaseClass
        Inherits Attribute
        Implements IClass

        Public ReadOnly Property ConnectionStringAlias As String Implements IClass.ConnectionStringAlias
        Public ReadOnly Property DataSourceName As String Implements IClass.DataSourceName
        Public ReadOnly Property SequenceName As String Implements IClass.SequenceName
        Public ReadOnly Property Parameters As String Implements IClass.Parameters
        Public ReadOnly Property Type As DMPMappingType Implements IClass.Type

        Public Sub New(ConnectionStringAlias As String, DataSourceName As String, SequenceName As String, Parameters As String, Type As DMPMappingType)
            _ConnectionStringAlias = ConnectionStringAlias
            _DataSourceName = DataSourceName
            _SequenceName = SequenceName
            _Parameters = Parameters
            _Type = Type
        End Sub
    End Class

    ''' <summary>
    ''' A class stored in a table of the database named by the connection string alias. Without a
    ''' sequence name the adapter uses "sq_" and the table name.
    ''' </summary>
    <Serializable, AttributeUsage(AttributeTargets.Class)>
    Public Class DMPTableClass
        Inherits DMPBaseClass
        Public Sub New(ConnectionStringAlias As String, TableName As String, Optional SequenceName As String = Nothing)
            MyBase.New(ConnectionStringAlias, TableName, SequenceName, Nothing, DMPMappingType.Table)
        End Sub
    End Class

    <Serializable, AttributeUsage(AttributeTargets.Class)>
    Public Class DMPTableClassAttribute
        Inherits DMPTableClass
        Public Sub New(ConnectionStringAlias As String, TableName As String, Optional SequenceName As String = Nothing)
            MyBase.New(ConnectionStringAlias, TableName, SequenceName)
        End Sub
    End Class

    ''' <summary>
    ''' A class filled by a stored procedure; Parameters lists its parameters separated by ";",
    ''' e.g. "@USER;@START".
    ''' </summary>
    <Serializable, AttributeUsage(AttributeTargets.Class)>
    Public Class DMPProcedureClass
        Inherits DMPBaseClass
        Public Sub New(ConnectionStringAlias As String, ProcedureName As String, Optional Parameters As String = Nothing)
            MyBase.New(ConnectionStringAlias, ProcedureName, Nothing, Parameters, DMPMappingType.Procedure)
        End Sub
    End Class

    ''' <summary>
    ''' A second table joined to the class's table by KeyColumnName; properties whose JoinAlias is
    ''' Alias are stored there.
    ''' </summary>
    <Serializable, AttributeUsage(AttributeTargets.Class, AllowMultiple:=True)>
    Public Class DMPJoinTable
        Inherits Attribute
        Public ReadOnly Property [Alias] As String
        Public ReadOnly Property TableName As String
        Public ReadOnly Property KeyColumnName As String
        Public ReadOnly Property [Optional] As Boolean

        Public Sub New([Alias] As String, TableName As String, KeyColumnName As String, Optional [Optional] As Boolean = False)
            _Alias = [Alias]
            _TableName = TableName
            _KeyColumnName = KeyColumnName
            _Optional = [Optional]
        End Sub
    End Class

#End Region

#Region " Properties "

    <Serializable, AttributeUsage(AttributeTargets.Property)>
    Public Class DMPBaseProperty
        Inherits Attribute
        Implements IProperty

        Public ReadOnly Property Column As String Implements IProperty.Column
        Public ReadOnly Property Size As Integer Implements IProperty.Size
        Public ReadOnly Property JoinAlias As String Implements IProperty.JoinAlias
        Public ReadOnly Property IdField As Boolean Implements IProperty.IdField
        Public ReadOnly Property Unique As Boolean Implements IProperty.Unique
        Public ReadOnly Property Required As Boolean Implements IProperty.Required

        ''' <summary>
        ''' Settable so an attribute can name it (AssignedId:=True).
        ''' </summary>
        Public Property AssignedId As Boolean Implements IProperty.AssignedId

        Public Sub New(Column As String, Size As Integer, JoinAlias As String, IdField As Boolean, AssignedId As Boolean, Unique As Boolean, Required As Boolean)
            _Column = Column
            _Size = Size
            _JoinAlias = JoinAlias
            _IdField = IdField
            _AssignedId = AssignedId
            _Unique = Unique
            _Required = Required
        End Sub
    End Class

    ''' <summary>
    ''' A plain column. Size 0 leaves the length to the database (a string becomes unbounded text).
    ''' </summary>
    <Serializable, AttributeUsage(AttributeTargets.Property)>
    Public Class DMPProperty
        Inherits DMPBaseProperty
        Public Sub New(Column As String, Optional Size As Integer = 0, Optional JoinAlias As String = Nothing, Optional Unique As Boolean = False, Optional Required As Boolean = False)
            MyBase.New(Column, Size, JoinAlias, False, False, Unique, Required)
        End Sub
    End Class

    <Serializable, AttributeUsage(AttributeTargets.Property)>
    Public Class DMPPropertyAttribute
        Inherits DMPProperty
        Public Sub New(Column As String, Optional Size As Integer = 0, Optional JoinAlias As String = Nothing, Optional Unique As Boolean = False, Optional Required As Boolean = False)
            MyBase.New(Column, Size, JoinAlias, Unique, Required)
        End Sub
    End Class

    ''' <summary>
    ''' A key column. Without AssignedId the database generates the value; an assigned key is also
    ''' checked for uniqueness before it is inserted.
    ''' </summary>
    <Serializable, AttributeUsage(AttributeTargets.Property)>
    Public Class DMPIdProperty
        Inherits DMPBaseProperty
        ''' <summary>
        ''' Size is an Object because callers also write the AssignedId flag alone in its place,
        ''' as in DMPIdProperty("X", True), and Nothing for no size.
        ''' </summary>
        Public Sub New(Column As String, Optional Size As Object = Nothing, Optional AssignedId As Boolean = False)
            MyBase.New(Column, If(TypeOf Size Is Boolean, 0, CInt(If(Size, 0))), Nothing, True, If(TypeOf Size Is Boolean, CBool(Size), AssignedId), True, False)
        End Sub

        ''' <summary>
        ''' The key of a row in a "closed" table repeats the key the row had in its open table, so
        ''' it is assigned, not generated.
        ''' </summary>
        Public Property Closed As Boolean
            Get
                Return AssignedId
            End Get
            Set(value As Boolean)
                AssignedId = value
            End Set
        End Property
    End Class

    <Serializable, AttributeUsage(AttributeTargets.Property)>
    Public Class DMPIdPropertyAttribute
        Inherits DMPIdProperty
        Public Sub New(Column As String, Optional Size As Object = Nothing, Optional AssignedId As Boolean = False)
            MyBase.New(Column, Size, AssignedId)
        End Sub
    End Class

    ''' <summary>
    ''' Marks a property that has no column. The mapping takes only properties that carry a DMP
    ''' attribute, so such a property is left out either way.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class IgnoreAttribute
        Inherits Attribute
    End Class

#End Region

#Region " Relationships "

    <Serializable, AttributeUsage(AttributeTargets.Property)>
    Public Class DMPBaseRelationship
        Inherits Attribute
        Implements IRelationship

        Public ReadOnly Property RelationshipType As DMPRelationships Implements IRelationship.RelationshipType
        Public ReadOnly Property RelatedType As Type Implements IRelationship.RelatedType
        Public ReadOnly Property IdColumn As String Implements IRelationship.IdColumn
        Public ReadOnly Property RelatedColumn As String Implements IRelationship.RelatedColumn
        Public ReadOnly Property RelatedTable As String Implements IRelationship.RelatedTable
        Public ReadOnly Property CascadeType As DMPCascade Implements IRelationship.CascadeType
        Public ReadOnly Property LazyLoad As Boolean Implements IRelationship.LazyLoad
        Public ReadOnly Property Inverse As Boolean Implements IRelationship.Inverse
        Public ReadOnly Property Constrained As Boolean Implements IRelationship.Constrained
        Public ReadOnly Property OrderBy As String Implements IRelationship.OrderBy

        Public Sub New(RelationshipType As DMPRelationships, RelatedType As Type, IdColumn As String, RelatedColumn As String, RelatedTable As String,
                       CascadeType As DMPCascade, LazyLoad As Boolean, Inverse As Boolean, Constrained As Boolean, OrderBy As String)
            _RelationshipType = RelationshipType
            _RelatedType = RelatedType
            _IdColumn = IdColumn
            _RelatedColumn = RelatedColumn
            _RelatedTable = RelatedTable
            _CascadeType = CascadeType
            _LazyLoad = LazyLoad
            _Inverse = Inverse
            _Constrained = Constrained
            _OrderBy = OrderBy
        End Sub
    End Class

    ''' <summary>
    ''' The property holds the related object whose key is stored in this class's IdColumn. It is
    ''' read with its owner unless LazyLoad is given True: callers read it after the session closed.
    ''' </summary>
    <Serializable, AttributeUsage(AttributeTargets.Property)>
    Public Class DMPManyToOne
        Inherits DMPBaseRelationship
        Public Sub New(RelatedType As Type, IdColumn As String, Optional CascadeType As DMPCascade = DMPCascade.None, Optional LazyLoad As Boolean = False, Optional Constrained As Boolean = False)
            MyBase.New(DMPRelationships.ManyToOne, RelatedType, IdColumn, Nothing, Nothing, CascadeType, LazyLoad, False, Constrained, Nothing)
        End Sub
    End Class

    <Serializable, AttributeUsage(AttributeTargets.Property)>
    Public Class DMPManyToOneAttribute
        Inherits DMPManyToOne
        Public Sub New(RelatedType As Type, IdColumn As String, Optional CascadeType As DMPCascade = DMPCascade.None, Optional LazyLoad As Boolean = False, Optional Constrained As Boolean = False)
            MyBase.New(RelatedType, IdColumn, CascadeType, LazyLoad, Constrained)
        End Sub
    End Class

    ''' <summary>
    ''' The property holds the related objects whose RelatedColumn stores this class's key. Every
    ''' caller that names Inverse sets it, so it is the default.
    ''' </summary>
    <Serializable, AttributeUsage(AttributeTargets.Property)>
    Public Class DMPOneToMany
        Inherits DMPBaseRelationship
        Public Sub New(RelatedType As Type, RelatedColumn As String, Optional CascadeType As DMPCascade = DMPCascade.None, Optional LazyLoad As Boolean = True, Optional Inverse As Boolean = True, Optional OrderBy As String = Nothing)
            MyBase.New(DMPRelationships.OneToMany, RelatedType, Nothing, RelatedColumn, Nothing, CascadeType, LazyLoad, Inverse, False, OrderBy)
        End Sub
    End Class

    ''' <summary>
    ''' The link table RelatedTable holds this class's key in IdColumn and the related key in
    ''' RelatedColumn.
    ''' </summary>
    <Serializable, AttributeUsage(AttributeTargets.Property)>
    Public Class DMPManyToMany
        Inherits DMPBaseRelationship
        Public Sub New(RelatedType As Type, IdColumn As String, RelatedColumn As String, RelatedTable As String, Optional CascadeType As DMPCascade = DMPCascade.None, Optional LazyLoad As Boolean = True, Optional Inverse As Boolean = False, Optional OrderBy As String = Nothing)
            MyBase.New(DMPRelationships.ManyToMany, RelatedType, IdColumn, RelatedColumn, RelatedTable, CascadeType, LazyLoad, Inverse, False, OrderBy)
        End Sub
    End Class

    ''' <summary>
    ''' The related object shares this class's key.
    ''' </summary>
    <Serializable, AttributeUsage(AttributeTargets.Property)>
    Public Class DMPOneToOne
        Inherits DMPBaseRelationship
        Public Sub New(RelatedType As Type, Optional CascadeType As DMPCascade = DMPCascade.None, Optional Constrained As Boolean = False)
            MyBase.New(DMPRelationships.OneToOne, RelatedType, Nothing, Nothing, Nothing, CascadeType, False, False, Constrained, Nothing)
        End Sub
    End Class

#End Region

End Namespace

' The entity description read by the generic list and editor pages (used by Lorvavex.Workflow.Rules' rule
' repository); the DataMapper itself maps only the attributes above.
Namespace Global.DrataVia.DataMapper.DMPAttributes

    <AttributeUsage(AttributeTargets.Class)>
    Public Class DMPAttribute
        Inherits Attribute
        Public ReadOnly Property TableName As String
        Public Property EntityGlossary As String
        Public Property ListTableName As String
        Public Property MasterTable As String
        Public Property Active As Boolean
        Public Property EditorPage As String
        Public Property ListPage As String
        Public Property OrderField As String
        Public Property OrderType As Global.DrataVia.DataMapper.Query.OrderType

        Public Sub New(TableName As String)
            _TableName = TableName
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Property)>
    Public Class DMPFieldAttribute
        Inherits Attribute
        Public ReadOnly Property FieldName As String
        ''' <summary>
        ''' "custom" for a value stored in a serialized form of its own.
        ''' </summary>
        Public Property SpecialFieldString As String

        Public Sub New(FieldName As String)
            _FieldName = FieldName
        End Sub
    End Class

End Namespace

Namespace Global.DrataVia.DataMapper.Query

    Public Enum OrderType
        ascending = 0
        descending = 1
    End Enum

End Namespace
