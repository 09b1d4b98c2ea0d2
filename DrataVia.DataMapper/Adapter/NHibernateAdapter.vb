' Builds and caches NHibernate session factories for persistent classes by reading their mapping
' attributes through reflection and turning them into hbm XML text. GetSessionFactory is the entry
' point. It gathers related classes through GetDependencies and resolves each class's
' connection-string alias with GetRealConnectionString. It then either adds the class to the
' configuration kept for that alias or starts a new one with CreateConfiguration. AddClasstoConfig
' fills text templates from the ConfigDescription that GetConfigDescription builds and feeds the
' XML to the configuration. All state lives in module-level dictionaries keyed by alias,
' connection string or class name; AddConnStringMapping, RemoveConnStringMapping and
' GetSessionFactory lock _WorkClasses while they touch it.
Imports NHibernate
Imports Type = System.Type
Imports DrataVia.ConnectionString
Imports System.Text
Imports System.ComponentModel.DataAnnotations
Imports System.Reflection

Namespace Adapter

    Public Module NHibernateAdapter

#Region " Configuration definition classes"

        ''' <summary>
        ''' Selects which family of mapping attributes GetAttributeInfo looks for: class mapping,
        ''' plain property or relationship.
        ''' </summary>
        Public Enum AttributeTypes
            ClassInfo = 1
            PropertyInfo = 2
            RelationshipInfo = 3
        End Enum
        ''' <summary>
        ''' Collected mapping for one persistent class. GetConfigDescription fills it and the
        ''' Get...Definition builders read it. The read-only fields come from the class attribute
        ''' and the collections come from the class's properties.
        ''' </summary>
        Private Class ConfigDescription

            ''' <summary>
            ''' Assembly-qualified name in the form "Namespace.Type, AssemblyName", written as the
            ''' class name in the mapping XML.
            ''' </summary>
            Public ReadOnly ClassName As String
            ''' <summary>
            ''' Table name for Table mappings and procedure name for Procedure mappings;
            ''' AddClasstoConfig puts it into %%TABLENAME%% or %%PROCEDURENAME%%.
            ''' </summary>
            Public ReadOnly DataSourceName As String
            ''' <summary>
            ''' Used by the native id generator. When it is empty, GetIdFieldsDefinition derives a
            ''' name from DataSourceName.
            ''' </summary>
            Public ReadOnly SequenceName As String
            ''' <summary>
            ''' Semicolon-separated procedure parameter names, turned into NHibernate named
            ''' parameters by GetParamsDefinition.
            ''' </summary>
            Public ReadOnly Params As String
            ''' <summary>
            ''' Chooses between the table template and the procedure template in AddClasstoConfig.
            ''' </summary>
            Public ReadOnly Type As DMPAttributes.DMPMappingType

            ''' <summary>
            ''' Join table attributes keyed by their alias. Every key of JoinFields must also be a
            ''' key here, or GetConfigDescription throws.
            ''' </summary>
            Public TableJoins As Dictionary(Of String, DMPAttributes.DMPJoinTable)
            ''' <summary>
            ''' Id properties. One entry gives a plain id element and more than one gives a
            ''' composite id.
            ''' </summary>
            Public KeyFields As List(Of PropertyDescription)
            Public Fields As List(Of PropertyDescription)
            ''' <summary>
            ''' Properties stored in a joined table, grouped by join alias. GetJoinFieldsDefinition
            ''' writes one join element per group.
            ''' </summary>
            Public JoinFields As Dictionary(Of String, List(Of PropertyDescription))
            Public Relationships As List(Of RelationshipDescription)

            Public Sub New(ByVal parClassName As String, ByVal parDataSourceName As String, ByVal parSequenceName As String, ByVal parParams As String, ByVal parType As DMPAttributes.DMPMappingType)
                ClassName = parClassName
                ' The table or procedure name gets the same bracket-to-backtick rewrite as column
                ' names, so "[Order Details]" becomes "`Order Details`". A name not both starting
                ' with "[" and ending with "]" passes through unchanged.
                DataSourceName = Text.RegularExpressions.Regex.Replace(parDataSourceName, "^\[(.*)\]$", "`$1`")
                SequenceName = parSequenceName
                Params = parParams
                Type = parType

                ' All collections start empty, so GetConfigDescription can add to them directly
                ' and the builders can loop over them even when a class has no joins or
                ' relationships.
                TableJoins = New Dictionary(Of String, DMPAttributes.DMPJoinTable)
                JoinFields = New Dictionary(Of String, List(Of PropertyDescription))
                KeyFields = New List(Of PropertyDescription)
                Fields = New List(Of PropertyDescription)
                Relationships = New List(Of RelationshipDescription)
            End Sub

        End Class

        ''' <summary>
        ''' Property mapping values plus the property name and CLR type. The name fills %%NAME%% and
        ''' the type chooses the field template.
        ''' </summary>
        Private Class PropertyDescription
            Inherits DMPAttributes.DMPBaseProperty

            Public ReadOnly Name As String
            ''' <summary>
            ''' Read by FieldDefinition: when no size is set, String and DateTimeOffset (nullable
            ''' included) get explicit NHibernate types.
            ''' </summary>
            Public ReadOnly DataType As Type

            Public Sub New(ByVal parName As String, ByVal parType As Type, ByVal parPropertyInfo As DMPAttributes.IProperty)

                ' A column named in SQL Server's brackets ([NAME]) is quoted the NHibernate way (`NAME`), which
                ' each dialect turns into its own quotes.
                MyBase.New(Text.RegularExpressions.Regex.Replace(parPropertyInfo.Column, "^\[(.*)\]$", "`$1`"), parPropertyInfo.Size, parPropertyInfo.JoinAlias, parPropertyInfo.IdField, parPropertyInfo.AssignedId, parPropertyInfo.Unique, parPropertyInfo.Required)
                Name = parName
                DataType = parType
            End Sub
        End Class

        ''' <summary>
        ''' Relationship attribute values copied together with the property name, so
        ''' GetRelationshipsDefinition can fill %%NAME%%.
        ''' </summary>
        Private Class RelationshipDescription
            Inherits DMPAttributes.DMPBaseRelationship

            Public ReadOnly Name As String

            Public Sub New(ByVal parName As String, ByVal parRelationshipInfo As DMPAttributes.IRelationship)
                MyBase.New(parRelationshipInfo.RelationshipType, parRelationshipInfo.RelatedType, parRelationshipInfo.IdColumn, parRelationshipInfo.RelatedColumn, _
                parRelationshipInfo.RelatedTable, parRelationshipInfo.CascadeType, parRelationshipInfo.LazyLoad, parRelationshipInfo.Inverse, parRelationshipInfo.Constrained, _
                parRelationshipInfo.OrderBy)
                Name = parName
            End Sub


        End Class


#End Region
#Region " Class exclusive variables"


        ''' <summary>
        ''' Overrides from class full name to connection-string alias, set by AddConnStringMapping.
        ''' An override wins over the alias given in the class attribute.
        ''' </summary>
        Private _ConnStringDynMappings As New Dictionary(Of String, String)
        ''' <summary>
        ''' Maps the alias as requested (override or attribute) to the alias actually used.
        ''' GetRealConnectionString fills it once for each requested alias.
        ''' </summary>
        Private _ConnStringAlias As New Dictionary(Of String, String)
        ''' <summary>
        ''' Maps connection string text to the first alias seen for it, so two aliases that point at
        ''' the same database share one configuration and one factory.
        ''' </summary>
        Private _ConnStringNames As New Dictionary(Of String, String)
        ''' <summary>
        ''' Built factory for each resolved alias. The entry is replaced whenever a class is added
        ''' and the factory is rebuilt.
        ''' </summary>
        Private _HibernateSessionFactories As New Dictionary(Of String, NHibernate.ISessionFactory)
        ''' <summary>
        ''' Configuration for each resolved alias, created by CreateConfiguration. It collects the
        ''' mapping XML of every class added for that alias.
        ''' </summary>
        Private _HibernateConfigurations As New Dictionary(Of String, NHibernate.Cfg.Configuration)
        ''' <summary>
        ''' Full names of classes that GetDependencies found to own a non-lazy relationship; read
        ''' through IsNonLazyRelationship.
        ''' </summary>
        Private _NonLazyRelationship As New List(Of String)
        ''' <summary>
        ''' Names (Type.ToString) of classes whose factory GetSessionFactory is setting up. The list
        ''' is also the lock object for the module's shared dictionaries.
        ''' </summary>
        Private _WorkClasses As New List(Of String)
        ''' <summary>
        ''' Factory handed out for each class, keyed by Type.ToString. GetSessionFactory answers
        ''' from here before doing any other work.
        ''' </summary>
        Private _LoadedFactories As New Dictionary(Of String, ISessionFactory)

#End Region

#Region " Public Methods"

        ''' <summary>
        ''' Add a ConnectionStringAlias mapping for a specified ClassName
        ''' </summary>
        ''' <param name="ClassName">Full qualified class name</param>
        ''' <param name="ConnectionStringAlias">ConnectionString Alias</param>
        Public Sub AddConnStringMapping(ByVal ClassName As String, ByVal ConnectionStringAlias As String)
            ' Mapping a class again replaces its earlier alias instead of throwing. A class
            ' already cached in _LoadedFactories keeps its factory, because GetSessionFactory
            ' returns from that cache before it resolves any alias.
            SyncLock _WorkClasses
                If _ConnStringDynMappings.ContainsKey(ClassName) Then
                    _ConnStringDynMappings(ClassName) = ConnectionStringAlias
                Else
                    _ConnStringDynMappings.Add(ClassName, ConnectionStringAlias)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Remove a ConnectionStringAlias mapping for a specified ClassName
        ''' </summary>
        ''' <param name="ClassName">Full qualified class name</param>
        Public Sub RemoveConnStringMapping(ByVal ClassName As String)
            SyncLock _WorkClasses
                ' Removing a class that has no mapping does nothing.
                If _ConnStringDynMappings.ContainsKey(ClassName) Then _ConnStringDynMappings.Remove(ClassName)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Creates a SessionFactory for a list of persistent Classes
        ''' </summary>
        Public Sub CreateSessionFactory(ByVal PersistentClasses As List(Of Type))
            Dim PersistentClass As Type
            Dim ConnnectionStringAlias As String = Nothing
            Dim ClassAttributes As DMPAttributes.IClass = Nothing

            ' Each class is resolved to its alias and then either added to the configuration that
            ' already exists for that alias or given a new configuration. No factory is built
            ' inside the loop (BuildFactory False), so one build after the loop covers all the
            ' classes added.
            For Index As Integer = 0 To (PersistentClasses.Count - 1)
                PersistentClass = PersistentClasses(Index)

                ClassAttributes = GetAttributeInfo(PersistentClass, NHibernateAdapter.AttributeTypes.ClassInfo)
                ' ThrowError always throws, so one class without a mapping attribute stops the
                ' whole batch.
                If ClassAttributes Is Nothing Then
                    ThrowError("CreateSessionFactory", String.Format("Class Attributes not found for persistent Object [{0}]", PersistentClass.FullName), PersistentClass)
                End If
                ConnnectionStringAlias = GetRealConnectionString(PersistentClass, ClassAttributes)

                If _HibernateSessionFactories.ContainsKey(ConnnectionStringAlias) Then
                    Dim HibernateSessionFactory As NHibernate.ISessionFactory = _HibernateSessionFactories(ConnnectionStringAlias)
                    ' GetClassMetadata returns Nothing when the current factory does not map this
                    ' class yet. Only then is the class's XML added to the configuration kept for
                    ' the alias.
                    If (HibernateSessionFactory.GetClassMetadata(PersistentClass) Is Nothing) Then AddClasstoConfig(HibernateSessionFactory, _HibernateConfigurations(ConnnectionStringAlias), PersistentClass, False)
                Else
                    ' Creates or reuses (through CreateConfiguration's cache) the configuration
                    ' for the alias and adds the mapping without building it. Nothing is stored in
                    ' _HibernateSessionFactories on this path.
                    CreateNewSessionFactory(PersistentClass, False)
                End If
            Next

            '-- Build session config with all classes
            _HibernateSessionFactories(ConnnectionStringAlias) = _HibernateConfigurations(ConnnectionStringAlias).BuildSessionFactory
        End Sub

#End Region

#Region " Private Methods"

        ''' <summary>
        ''' Returns the alias whose configuration and factory the class uses. It first looks for an
        ''' earlier resolution in _ConnStringAlias. Otherwise it loads the override or attribute
        ''' alias as a Connection and reuses the alias already recorded for that connection string
        ''' text, or records the connection's own alias. Example: classes annotated "Sales" and
        ''' "Orders" whose connection strings are identical both resolve to whichever alias was met
        ''' first, so they share one factory.
        ''' </summary>
        Private Function GetRealConnectionString(ByVal PersistentClass As Type, ByVal ClassAttributes As DMPAttributes.IClass) As String
            Dim ConnnectionStringAlias As String = String.Empty
            Dim OrigConnnectionStringAlias As String = String.Empty
            Dim RealConnnectionStringAlias As String = String.Empty

            ' ThrowError throws, so the code after this line can assume the class attributes
            ' exist.
            If (ClassAttributes Is Nothing) Then ThrowError("CreateSessionFactory", String.Format("Class Attributes not found for persistent Object [{0}]", PersistentClass.FullName), PersistentClass)

            '-- Get the already resolved connection string alias
            ConnnectionStringAlias = GetConnectionStringAlias(ClassAttributes.ConnectionStringAlias, PersistentClass)

            '-- Check if we have a dynamic connection string mapping
            If String.IsNullOrEmpty(ConnnectionStringAlias) Then
                ' The attribute alias is the default, and an override from AddConnStringMapping
                ' for this class's full name replaces it.
                ConnnectionStringAlias = ClassAttributes.ConnectionStringAlias
                If _ConnStringDynMappings.ContainsKey(PersistentClass.FullName) Then ConnnectionStringAlias = _ConnStringDynMappings(PersistentClass.FullName)
                ' The requested alias is kept because the cache entry written at the end of this
                ' block is keyed by it, not by the resolved alias.
                OrigConnnectionStringAlias = ConnnectionStringAlias

                '-- Get Connection string information
                Dim ConnectionStringInfo As Connection = New Connection(ConnnectionStringAlias)
                ' A missing connection or an empty connection string stops resolution with an
                ' error naming both the class and the requested alias.
                If (ConnectionStringInfo Is Nothing OrElse String.IsNullOrEmpty(ConnectionStringInfo.ConnectionString)) Then
                    ThrowError("CreateSessionFactory", String.Format("Connection String not found for class {0} - {1}", _
                        PersistentClass.FullName, ConnnectionStringAlias), PersistentClass)
                End If

                '-- Now that we have the connectionString Avoid duplicated connectionStrings for 1 alias
                If (_ConnStringNames.ContainsKey(ConnectionStringInfo.ConnectionString)) Then
                    ' This connection string was seen before under another alias, so that earlier
                    ' alias is reused.
                    ConnnectionStringAlias = _ConnStringNames(ConnectionStringInfo.ConnectionString)
                Else
                    ' This is the first time the connection string is seen; the connection's own
                    ' alias becomes the one every later match resolves to.
                    ConnnectionStringAlias = ConnectionStringInfo.ConnectionStringAlias
                    _ConnStringNames.Add(ConnectionStringInfo.ConnectionString, ConnnectionStringAlias)
                End If

                '-- Now that we found the actual alias for the connectionstring add it to our connectionStringAliases dic
                '-- This way we will always return the same alias no matnter what dictionary entry has been added. 
                _ConnStringAlias.Add(OrigConnnectionStringAlias, ConnnectionStringAlias)

            End If

            '* Check if there are more than one connection string for the same class
            If Not (String.IsNullOrWhiteSpace(RealConnnectionStringAlias) OrElse RealConnnectionStringAlias = ConnnectionStringAlias) Then ThrowError("GetRealConnectionString", String.Format("Conflicting class connectionstrings on CreateSessionFactory [{0}]", PersistentClass.FullName), PersistentClass)

            ' Example: a class annotated "Orders" that AddConnStringMapping maps to "Archive"
            ' returns "Main" when the "Archive" connection string text equals the one first
            ' resolved under "Main".
            Return ConnnectionStringAlias
        End Function

        ''' <summary>
        ''' Applies the override for the class first, then looks the alias up in _ConnStringAlias.
        ''' It returns an empty string when that alias has not been resolved yet, which
        ''' GetRealConnectionString takes as the signal to resolve it now.
        ''' </summary>
        Private Function GetConnectionStringAlias(ByVal ConnectionStringAlias As String, ByVal PersistentClass As Type) As String

            '-- Check if we have a dynamic connection string mapping
            If _ConnStringDynMappings.ContainsKey(PersistentClass.FullName) Then ConnectionStringAlias = _ConnStringDynMappings(PersistentClass.FullName)

            If _ConnStringAlias.ContainsKey(ConnectionStringAlias) Then
                Return _ConnStringAlias(ConnectionStringAlias)
            Else
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' Reports the message through Monitoring as an Error event with the DMError code, then
        ''' throws a plain Exception carrying the same message. Callers therefore never continue
        ''' past a call to it.
        ''' </summary>
        Private Sub ThrowError(ByVal Category As String, ByVal Message As String, Optional ByVal PersistentClass As Type = Nothing)
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, Category, Message, Monitoring.EventCodes.DMError, PersistentClass)
            Throw New Exception(Message)
        End Sub

        ''' <summary>
        ''' Linear scan that compares FullName. GetDependencies uses it so each class enters the
        ''' list once, which also stops the recursion on cyclic references.
        ''' </summary>
        Private Function CheckAdd(ByVal PersistentClasses As List(Of Type), ByVal PersistentClass As Type) As Boolean
            For Index As Integer = 0 To (PersistentClasses.Count - 1)
                If PersistentClasses(Index).FullName = PersistentClass.FullName Then Return False
            Next

            Return True
        End Function

        ''' <summary>
        ''' Depth-first walk that appends every class reachable from PersistentClass to
        ''' PersistentClasses. A property carrying a class-mapping attribute adds its property type;
        ''' otherwise a relationship attribute adds its RelatedType. Example: Order has a ManyToOne
        ''' to Customer, and Customer has a OneToMany back to Order. The result is [Order,
        ''' Customer], because the back reference finds Order already listed.
        ''' </summary>
        Private Sub GetDependencies(ByRef PersistentClasses As List(Of Type), ByVal PersistentClass As Type)

            '-- Get all plain properties
            Dim deps() As PropertyInfo = PersistentClass.GetProperties(BindingFlags.Instance + BindingFlags.NonPublic + BindingFlags.Public + BindingFlags.Static)
            ' Instance, static, public and non-public properties are all scanned, the same set
            ' that GetConfigDescription reads. The flags are combined with +, which equals Or here
            ' because each flag is a distinct bit.
            For Index As Integer = 0 To (deps.GetLength(0) - 1)

                '-- We need to take a look at the class properties  recursively
                If GetAttributeInfo(deps(Index), AttributeTypes.ClassInfo) IsNot Nothing Then
                    ' The type is added and walked only if it is not listed yet, so shared and
                    ' circular references are visited once.
                    If CheckAdd(PersistentClasses, deps(Index).PropertyType) Then

                        '-- Do we have to add the complete object or get dependencies???
                        PersistentClasses.Add(deps(Index).PropertyType)
                        GetDependencies(PersistentClasses, deps(Index).PropertyType)
                    End If
                Else
                    '-- Get the relationship information and check for dependency classes
                    Dim Relation As DMPAttributes.IRelationship = GetAttributeInfo(deps(Index), NHibernateAdapter.AttributeTypes.RelationshipInfo)
                    If Relation IsNot Nothing Then

                        If CheckAdd(PersistentClasses, Relation.RelatedType) Then

                            '-- If it is a non-lazy load relationship record it
                            If Relation.LazyLoad = False AndAlso Not _NonLazyRelationship.Contains(PersistentClass.FullName) Then
                                _NonLazyRelationship.Add(PersistentClass.FullName)
                            End If

                            '-- Do we have to add the complete object or get dependencies???
                            PersistentClasses.Add(Relation.RelatedType)
                            ' Recursing after the Add means the related class is already listed
                            ' when its own properties point back.
                            GetDependencies(PersistentClasses, Relation.RelatedType)
                        End If

                    End If

                End If
            Next
        End Sub

        ''' <summary>
        ''' Answers from the list that only GetDependencies fills. It returns False for any class
        ''' not reached through a GetSessionFactory call with CheckDependencies True.
        ''' </summary>
        Public Function IsNonLazyRelationship(ByVal classFullName As String) As Boolean
            Return _NonLazyRelationship.Contains(classFullName)
        End Function

        ''' <summary>
        ''' Returns the factory for a class and builds it on the first request. With
        ''' CheckDependencies, related classes are gathered and, if there are any, registered in one
        ''' batch through CreateSessionFactory. The method then calls itself with CheckDependencies
        ''' False; that pass finds the alias in _HibernateSessionFactories and only adds the cache
        ''' entry. The recursive call re-enters the SyncLock, which Monitor allows on the same
        ''' thread.
        ''' </summary>
        Public Function GetSessionFactory(ByVal PersistentClass As System.Type, Optional ByVal CheckDependencies As Boolean = True) As NHibernate.ISessionFactory
            SyncLock _WorkClasses
                ' The cache key is Type.ToString, the same key used when the entry is added below.
                If _LoadedFactories.ContainsKey(PersistentClass.ToString) Then

                    Return _LoadedFactories(PersistentClass.ToString)

                End If

                Dim PersistentClasses As New List(Of Type)
                PersistentClasses.Add(PersistentClass)

                If CheckDependencies Then
                    GetDependencies(PersistentClasses, PersistentClass)
                    ' A count of 1 means no mapped dependencies, so the single class takes the
                    ' normal path below.
                    If (PersistentClasses.Count > 1) Then
                        CreateSessionFactory(PersistentClasses)
                        Return GetSessionFactory(PersistentClass, False)
                    End If
                End If

                ' Waits in 500 ms steps while the class name is in _WorkClasses. The name is added
                ' just below and removed in Finally.
                While (_WorkClasses.Contains(PersistentClass.ToString))
                    Threading.Thread.Sleep(500)
                End While

                Dim oSessionFactory As NHibernate.ISessionFactory = Nothing

                Try

                    ' The name stays listed until Finally removes it, including when an exception
                    ' is raised.
                    _WorkClasses.Add(PersistentClass.ToString)

                    Dim ClassAttributes As DMPAttributes.IClass = GetAttributeInfo(PersistentClass, NHibernateAdapter.AttributeTypes.ClassInfo)
                    Dim ConnnectionStringAlias As String = GetRealConnectionString(PersistentClass, ClassAttributes)

                    If (ClassAttributes Is Nothing) Then
                        ThrowError("GetSessionFactory", String.Format("Class Attributes not found for persistent Object [{0}]", PersistentClass.FullName), PersistentClass)
                    ElseIf _HibernateSessionFactories.ContainsKey(ConnnectionStringAlias) Then
                        ' The class is being merged into an existing factory, so its name is
                        ' removed first. Finally removes it again; List.Remove on an absent item
                        ' only returns False.
                        _WorkClasses.Remove(PersistentClass.ToString)
                        ' Returns the factory for the alias, rebuilt if the class had to be added
                        ' to it.
                        oSessionFactory = AddClassToSessionFactory(ConnnectionStringAlias, PersistentClass)
                    Else
                        ' No factory exists for the alias yet, so the configuration is created and
                        ' the factory built and registered in one step.
                        oSessionFactory = CreateNewSessionFactory(PersistentClass)
                    End If

                    '-- Add to the SF loaded dictionary for further use
                    If oSessionFactory IsNot Nothing Then _LoadedFactories.Add(PersistentClass.ToString, oSessionFactory)

                Catch ex As Exception
                    ' The full exception text is logged as an Exception event and the original
                    ' exception is rethrown. No cache entry is written, so a later call tries
                    ' again.
                    Monitoring.Events.Raise(Monitoring.EventTypes.Exception, "GetSessionFactory", ex.ToString, Monitoring.EventCodes.DMError, ex)
                    Throw
                Finally
                    _WorkClasses.Remove(PersistentClass.ToString)
                End Try

                Return oSessionFactory
            End SyncLock
        End Function

        ''' <summary>
        ''' If the current factory for the alias lacks the class, the class's XML goes into the
        ''' alias's configuration. AddClasstoConfig then replaces HibernateSessionFactory, through
        ''' its ByRef argument, with a freshly built factory, which is stored back under the alias.
        ''' Otherwise the existing factory is returned unchanged.
        ''' </summary>
        Private Function AddClassToSessionFactory(ByVal ConnectionStringAlias As String, ByVal PersistentClass As Type) As NHibernate.ISessionFactory
            Dim HibernateSessionFactory As ISessionFactory = _HibernateSessionFactories(ConnectionStringAlias)
            If (HibernateSessionFactory.GetClassMetadata(PersistentClass) Is Nothing) Then
                AddClasstoConfig(HibernateSessionFactory, _HibernateConfigurations(ConnectionStringAlias), PersistentClass)
                _HibernateSessionFactories(ConnectionStringAlias) = HibernateSessionFactory
            End If
            Return HibernateSessionFactory
        End Function

        ''' <summary>
        ''' With BuildSessionFactory True, the factory is built and registered under the alias;
        ''' _HibernateSessionFactories.Add throws if the alias already has an entry. With False,
        ''' only the mapping is added and Nothing is returned, leaving the build to
        ''' CreateSessionFactory.
        ''' </summary>
        Private Function CreateNewSessionFactory(ByVal PersistentClass As Type, Optional ByVal BuildSessionFactory As Boolean = True) As NHibernate.ISessionFactory
            Dim HibernateSessionFactory As NHibernate.ISessionFactory = Nothing
            Dim ClassAttributes As DMPAttributes.IClass = GetAttributeInfo(PersistentClass, NHibernateAdapter.AttributeTypes.ClassInfo)
            Dim ConnnectionStringAlias As String = GetRealConnectionString(PersistentClass, ClassAttributes)

            Dim HibernateConfig As Cfg.Configuration = CreateConfiguration(ConnnectionStringAlias)
            AddClasstoConfig(HibernateSessionFactory, HibernateConfig, PersistentClass, BuildSessionFactory)
            If BuildSessionFactory Then _HibernateSessionFactories.Add(ConnnectionStringAlias, HibernateSessionFactory)

            Return HibernateSessionFactory
        End Function

        Private Function GetConfigDescription(ByVal PersistentClass As Type) As ConfigDescription
            ' The class name in the mapping is FullName plus the assembly's simple name, cut at
            ' the first comma of Assembly.FullName. Example: "Shop.Model.Order" in assembly
            ' "Shop.Model, Version=..., Culture=..." becomes "Shop.Model.Order, Shop.Model".
            Dim ClassAttributes As DMPAttributes.IClass = GetAttributeInfo(PersistentClass, NHibernateAdapter.AttributeTypes.ClassInfo)
            Dim PropertyAttributes As DMPAttributes.IProperty
            Dim RelationAttributes As DMPAttributes.IRelationship

            '-- Main Class information
            Dim ClassInfo As New ConfigDescription(String.Format("{0}, {1}", PersistentClass.FullName, PersistentClass.Assembly.FullName.Substring(0, PersistentClass.Assembly.FullName.IndexOf(","))), ClassAttributes.DataSourceName, ClassAttributes.SequenceName, ClassAttributes.Parameters, ClassAttributes.Type)
            ' Each DMPJoinTable attribute on the class declares one joined table under its alias.
            ' A repeated alias makes Dictionary.Add throw.
            Dim JoinTables As Attribute() = Attribute.GetCustomAttributes(PersistentClass, GetType(DMPAttributes.DMPJoinTable))
            Dim JoinTable As Attribute

            '-- Add jointable information
            If (JoinTables IsNot Nothing) Then
                For Each JoinTable In JoinTables
                    ClassInfo.TableJoins.Add(CType(JoinTable, DMPAttributes.DMPJoinTable).Alias, CType(JoinTable, DMPAttributes.DMPJoinTable))
                Next
            End If

            ' Property names collected here are handed to DBContext, which stores them under the
            ' class's full name.
            Dim UniqueKeys As New List(Of String)
            Dim RequiredKeys As New List(Of String)

            '-- Per property information
            Dim properties As PropertyInfo() = PersistentClass.GetProperties(BindingFlags.Instance + BindingFlags.NonPublic + BindingFlags.Public + BindingFlags.Static)
            ' A property with a relationship attribute is mapped only as a relationship; its
            ' property attributes are not read.
            For Each Prop As Reflection.PropertyInfo In properties
                RelationAttributes = GetAttributeInfo(Prop, AttributeTypes.RelationshipInfo)

                If RelationAttributes IsNot Nothing Then
                    '-- Add relationship information
                    ClassInfo.Relationships.Add(New RelationshipDescription(Prop.Name, RelationAttributes))
                Else
                    '-- Add attribute information
                    PropertyAttributes = GetAttributeInfo(Prop, AttributeTypes.PropertyInfo)

                    If PropertyAttributes IsNot Nothing Then
                        ' A join alias takes precedence, so a property with a JoinAlias goes into
                        ' its join group even when it is also flagged as an id.
                        If Not String.IsNullOrEmpty(PropertyAttributes.JoinAlias) Then
                            If ClassInfo.JoinFields.ContainsKey(PropertyAttributes.JoinAlias) Then
                                ClassInfo.JoinFields(PropertyAttributes.JoinAlias).Add(New PropertyDescription(Prop.Name, Prop.PropertyType, PropertyAttributes))
                            Else
                                Dim propList As New List(Of PropertyDescription)
                                propList.Add(New PropertyDescription(Prop.Name, Prop.DeclaringType, PropertyAttributes))
                                ClassInfo.JoinFields.Add(PropertyAttributes.JoinAlias, propList)
                            End If
                        ElseIf PropertyAttributes.IdField Then
                            ' Properties with no join alias and IdField True become key fields.
                            ' GetIdFieldsDefinition chooses a plain or composite id from how many
                            ' there are.
                            ClassInfo.KeyFields.Add(New PropertyDescription(Prop.Name, Prop.PropertyType, PropertyAttributes))
                        Else
                            ClassInfo.Fields.Add(New PropertyDescription(Prop.Name, Prop.PropertyType, PropertyAttributes))
                        End If

                        ' Id fields count as unique keys only when their value is assigned;
                        ' generated ids are left out.
                        If PropertyAttributes.Unique Then
                            If (PropertyAttributes.IdField = False OrElse (PropertyAttributes.IdField AndAlso PropertyAttributes.AssignedId)) Then
                                UniqueKeys.Add(Prop.Name)
                            End If
                        End If

                        ' Required comes either from the mapping attribute or from a
                        ' DataAnnotations RequiredAttribute on the property.
                        If PropertyAttributes.Required Then
                            RequiredKeys.Add(Prop.Name)
                        ElseIf (Not PropertyAttributes.Required AndAlso Attribute.GetCustomAttribute(Prop, GetType(RequiredAttribute)) IsNot Nothing) Then
                            RequiredKeys.Add(Prop.Name)
                        End If

                    End If
                End If
            Next

            ' Only non-empty lists are handed to DBContext.
            If UniqueKeys.Count > 0 Then
                DBContext.SaveUniqueKeysInfo(PersistentClass.FullName, UniqueKeys)
            End If

            If RequiredKeys.Count > 0 Then
                DBContext.SaveRequiredKeysInfo(PersistentClass.FullName, RequiredKeys)
            End If

            '-- Validation

            '-- Check at least one key field defined
            If (ClassInfo.KeyFields.Count < 1) Then ThrowError("GetConfigDescription", String.Format("The class {0} has no key field definition.", PersistentClass.ToString), PersistentClass)

            '-- Check every join field has its table reference
            For Each JoinName As String In ClassInfo.JoinFields.Keys
                ' Every join alias used by a property must have a matching DMPJoinTable on the
                ' class, because GetJoinFieldsDefinition looks it up with Item.
                If Not ClassInfo.TableJoins.ContainsKey(JoinName) Then ThrowError("GetConfigDescription", String.Format("The field {0} from {1} has a table join missing.", JoinName, PersistentClass.ToString), PersistentClass)
            Next

            ' Reaching this line means the class has at least one key field and every join alias
            ' is backed by a join table.
            Return ClassInfo

        End Function

#End Region

#Region " NHibernate configuration templates"

        '-- Configuration templates

        Private Function TableConfigurationDefinition() As String
            ' Template for a table-mapped class, with %% tokens that AddClasstoConfig fills.
            ' %%LAZY%% sits inside the class tag so that it can add lazy="false".
            ' auto-import="false" keeps the unqualified class name out of NHibernate's query name
            ' imports.
            Dim Configuration As New StringBuilder("")

            Configuration.AppendLine("<?xml version=""1.0"" encoding=""utf-8"" ?>")
            Configuration.AppendLine("<hibernate-mapping auto-import=""false"" xmlns=""urn:nhibernate-mapping-2.2"">")
            Configuration.Append("<class  name=""%%CLASSNAME%%"" table=""%%TABLENAME%%"" %%LAZY%%")
            Configuration.AppendLine(" >")
            Configuration.Append("%%IDFIELDS%% ")
            Configuration.Append("%%FIELDS%% ")
            Configuration.Append("%%JOINFIELDS%% ")
            Configuration.Append("%%RELATIONSHIPS%% ")
            Configuration.AppendLine("</class>")
            Configuration.AppendLine("</hibernate-mapping>")

            Return Configuration.ToString
        End Function

        Private Function ProcedureConfigurationDefinition() As String
            ' Template for a procedure-mapped class: a class element with id and fields, plus a
            ' named SQL query called %%PROCEDURENAME%%_SP whose return element maps result columns
            ' to properties. The last line is the call text; for MySQL, AddClasstoConfig rewrites
            ' it before the tokens are filled.
            Dim Configuration As New StringBuilder("")

            Configuration.AppendLine("<?xml version=""1.0"" encoding=""utf-8"" ?> ")
            Configuration.AppendLine("<hibernate-mapping auto-import=""false"" xmlns=""urn:nhibernate-mapping-2.2""> ")
            Configuration.AppendLine("<class  name=""%%CLASSNAME%%"" >")
            Configuration.Append("%%IDFIELDS%% ")
            Configuration.Append("%%FIELDS%% ")
            Configuration.AppendLine("</class>")
            Configuration.AppendLine("<sql-query name=""%%PROCEDURENAME%%_SP"">")
            Configuration.AppendLine("<return alias=""%%PROCEDURENAME%%_SP"" class=""%%CLASSNAME%%"">")
            Configuration.Append("%%RETURNFIELDS%%")
            Configuration.AppendLine("</return>")
            Configuration.AppendLine("%%PROCEDURENAME%% %%PARAMS%%")
            Configuration.AppendLine("</sql-query>")
            Configuration.AppendLine("</hibernate-mapping>")

            Return Configuration.ToString
        End Function

        '-- field definitions templates.
        Private Function UniqueIdDefinition(ByVal Assigned As Boolean) As String
            ' unsaved-value="0" makes NHibernate treat an id of 0 as a new object. Generated ids
            ' use the native generator, which picks the database's own id strategy and reads the
            ' sequence parameter where sequences are used. Assigned ids must be set by the caller
            ' before saving.
            Dim Configuration As New StringBuilder("")

            Configuration.AppendLine("<id name=""%%NAME%%"" column=""%%COLUMN%%"" unsaved-value=""0"">")
            If Not Assigned Then
                Configuration.AppendLine("<generator class=""native"">")
                Configuration.AppendLine("    <param name=""sequence"">%%SEQUENCENAME%%</param>")
                Configuration.AppendLine("</generator>")
            Else
                Configuration.AppendLine("<generator class=""assigned"" />")
            End If
            Configuration.AppendLine("</id>")

            Return Configuration.ToString
        End Function

        Private Function CompositeIdDefinition() As String
            ' The builder starts with the opening tag, and AppendLine("") ends that line before
            ' the key-property lines.
            Dim Configuration As New StringBuilder("<composite-id>")

            Configuration.AppendLine("")
            Configuration.Append("%%COMPOSITEIDFIELDS%%")
            Configuration.AppendLine("</composite-id>")

            Return Configuration.ToString
        End Function

        Private Function CompositeIdFieldDefinition() As String
            ' One key-property line per key field, filled by GetIdFieldsDefinition.
            Return "<key-property name=""%%NAME%%"" column=""%%COLUMN%%""/>"
        End Function

        Private Function FieldDefinition(ByVal AddLength As Boolean, ByVal dataType As Type) As String
            ' A size above zero adds a length attribute, whatever the type. Without a size, String
            ' maps as StringClob (large text), DateTimeOffset and its nullable form use the
            ' DateTimeOffsetType class named in the string, and any other type is left to
            ' NHibernate's default mapping.
            If AddLength Then
                Return "<property name=""%%NAME%%"" column=""%%COLUMN%%"" length=""%%LENGTH%%"" />"
            Else
                ' String is matched by FullName, while DateTimeOffset is matched by type identity.
                If dataType.FullName = GetType(String).FullName Then
                    Return "<property name=""%%NAME%%"" column=""%%COLUMN%%"" type=""StringClob"" />"
                ElseIf dataType Is GetType(DateTimeOffset) OrElse dataType Is GetType(DateTimeOffset?) Then
                    Return "<property name=""%%NAME%%"" column=""%%COLUMN%%"" type=""DrataVia.DataMapper.Adapter.DateTimeOffsetType, DrataVia.DataMapper"" />"
                Else
                    Return "<property name=""%%NAME%%"" column=""%%COLUMN%%"" />"
                End If
            End If
        End Function

        Private Function ReturnFieldDefinition() As String
            ' Maps one result column of the procedure to a property; the property's mapped column
            ' name is used as the result column name.
            Return "<return-property name=""%%NAME%%"" column=""%%COLUMN%%"" />"
        End Function

        '-- Join table templates.
        Private Function JoinTableDefinition() As String
            ' optional is filled with "true" or "false" from the join attribute. The key column is
            ' the column in the joined table that holds the owner's id.
            Dim Configuration As New StringBuilder("<join optional=""%%OPTIONAL%%"" table=""%%TABLENAME%%"">")

            Configuration.AppendLine("")
            Configuration.AppendLine("<key column=""%%KEYCOLUMNID%%""/>")
            Configuration.Append("%%JOINFIELDS%%")
            Configuration.AppendLine("</join>")

            Return Configuration.ToString
        End Function

        Private Function JoinFieldDefinition() As String
            ' Join fields get no length or type attribute, so NHibernate's default mapping applies
            ' to them.
            Return "<property name=""%%NAME%%"" column=""%%COLUMN%%"" />"
        End Function

        '-- Relationship templates.
        Private Function OneToOneDefinition(ByVal Constrained As Boolean, ByVal AddCascade As Boolean) As String
            ' fetch="join" loads the related object in the same query. constrained is written only
            ' when requested, and cascade only when a cascade other than None applies, so no empty
            ' cascade attribute is produced.
            Dim Configuration As New StringBuilder("<one-to-one name=""%%NAME%%"" class=""%%RELATEDCLASS%%"" fetch=""join""")

            If Constrained Then Configuration.Append(" constrained=""true""")
            If AddCascade Then Configuration.Append(" cascade=""%%CASCADE%%""")

            Configuration.AppendLine(" />")

            Return Configuration.ToString
        End Function

        Private Function OneToManyDefinition(ByVal Inverse As Boolean, ByVal LazyLoad As Boolean, ByVal AddCascade As Boolean) As String
            ' Lazy bags load on first access and non-lazy ones are fetched with a join. The key
            ' column is the foreign key in the related table, filled from RelatedColumn.
            Dim Configuration As New StringBuilder("<bag name=""%%NAME%%""")

            If Inverse Then Configuration.Append(" inverse=""true""")
            If LazyLoad Then
                Configuration.Append(" lazy=""true""")
            Else
                Configuration.Append(" fetch=""join"" lazy=""false""")
            End If
            If AddCascade Then Configuration.Append(" cascade=""%%CASCADE%%""")

            Configuration.AppendLine(" >")
            Configuration.AppendLine("<key column=""%%RELATEDCOLUMN%%"" />")
            Configuration.AppendLine("<one-to-many class=""%%RELATEDCLASS%%"" />")
            Configuration.AppendLine("</bag>")

            Return Configuration.ToString
        End Function

        Private Function ManyToOneToDefinition(ByVal LazyLoad As Boolean, ByVal AddCascade As Boolean) As String
            ' lazy="proxy" loads the related object on first access through a proxy, and
            ' lazy="false" loads it with the owner. The column is filled from IdColumn and holds
            ' the related id in the owner's table.
            Dim Configuration As New StringBuilder("<many-to-one name=""%%NAME%%"" class=""%%RELATEDCLASS%%"" column=""%%COLUMN%%""")

            If LazyLoad Then
                Configuration.Append(" lazy=""proxy""")
            Else
                Configuration.Append(" lazy=""false""")
            End If
            If AddCascade Then Configuration.Append(" cascade=""%%CASCADE%%""")

            Configuration.AppendLine(" />")

            Return Configuration.ToString
        End Function

        Private Function ManyToManyDefinition(ByVal Inverse As Boolean, ByVal LazyLoad As Boolean, ByVal AddCascade As Boolean, ByVal AddOrder As Boolean) As String
            ' The bag lives in the link table RelatedTable. Its key column (IdColumn) points at
            ' the owner and the many-to-many column (RelatedColumn) at the other side. order-by is
            ' written only when OrderBy is not blank.
            Dim Configuration As New StringBuilder("<bag name=""%%NAME%%"" table=""%%RELATEDTABLE%%""")

            If Inverse Then Configuration.Append(" inverse=""true""")
            If LazyLoad Then
                Configuration.Append(" lazy=""true""")
            Else
                Configuration.Append(" fetch=""join"" lazy=""false""")
            End If
            If AddCascade Then Configuration.Append(" cascade=""%%CASCADE%%""")

            Configuration.AppendLine(" >")
            Configuration.AppendLine("<key column=""%%COLUMN%%"" />")
            Configuration.Append("<many-to-many class=""%%RELATEDCLASS%%"" ")
            If AddOrder Then Configuration.Append("order-by=""%%ORDER%%"" ")
            Configuration.AppendLine(" column=""%%RELATEDCOLUMN%%"" />")
            Configuration.AppendLine("</bag>")

            Return Configuration.ToString
        End Function

#End Region

#Region " Create NHibernate Base configuration"

        ''' <summary>
        ''' Keeps one configuration per resolved alias in _HibernateConfigurations, so later classes
        ''' for the same alias add their mappings to it instead of starting over.
        ''' </summary>
        Private Function CreateConfiguration(ByVal ConnectionStringAlias As String) As NHibernate.Cfg.Configuration
            If _HibernateConfigurations.ContainsKey(ConnectionStringAlias) Then
                Return _HibernateConfigurations.Item(ConnectionStringAlias)
            Else
                Dim ConnectionStringInfo As New ConnectionString.Connection(ConnectionStringAlias)

                ' Provider type None stops here, before any configuration object is made.
                If (ConnectionStringInfo.ProviderType = DrataVia.Providers.ConnectionStringProvider.ProviderTypes.None) Then ThrowError("CreateConfiguration", String.Format("Cannot retrieve provider type from [{0}]", ConnectionStringAlias))

                ' UseReflectionOptimizer is a process-wide NHibernate setting, so setting it here
                ' affects every configuration.
                Cfg.Environment.UseReflectionOptimizer = True
                Dim config As New Cfg.Configuration

                Select Case (ConnectionStringInfo.ProviderType)

                    Case DrataVia.Providers.ConnectionStringProvider.ProviderTypes.MySql
                        ' MySQL uses the MySQL5 dialect with the MySqlConnector driver package.
                        config.SetProperty("dialect", "NHibernate.Dialect.MySQL5Dialect")
                        config.SetProperty("connection.driver_class", "NHibernate.Driver.MySqlConnector.MySqlConnectorDriver, NHibernate.Driver.MySqlConnector")

                    Case DrataVia.Providers.ConnectionStringProvider.ProviderTypes.OleDb
                        ' OleDb gets the generic dialect, which has no database-specific SQL.
                        config.SetProperty("dialect", "NHibernate.Dialect.GenericDialect")
                        config.SetProperty("connection.driver_class", "NHibernate.Driver.OleDbDriver")

                    Case DrataVia.Providers.ConnectionStringProvider.ProviderTypes.OracleClient, DrataVia.Providers.ConnectionStringProvider.ProviderTypes.OracleODP
                        ' Both Oracle provider types use the Oracle 10g dialect and the ODP.NET
                        ' driver.
                        config.SetProperty("dialect", "NHibernate.Dialect.Oracle10gDialect")
                        config.SetProperty("connection.driver_class", "NHibernate.Driver.OracleDataClientDriver")
                        '-- Use the config variable to modify the hdm2ddl.keywords parameter
                        config.SetProperty("hbm2ddl.keywords", "none")

                    Case DrataVia.Providers.ConnectionStringProvider.ProviderTypes.Odbc, DrataVia.Providers.ConnectionStringProvider.ProviderTypes.SqlClient
                        ' Odbc and SqlClient both use the SQL Server 2005 dialect and the
                        ' SqlClient driver.
                        config.SetProperty("dialect", "NHibernate.Dialect.MsSql2005Dialect")
                        config.SetProperty("connection.driver_class", "NHibernate.Driver.SqlClientDriver")

                    Case DrataVia.Providers.ConnectionStringProvider.ProviderTypes.SybaseClient
                        ' Sybase uses the Sybase dialect and the Sybase client driver.
                        config.SetProperty("dialect", "NHibernate.Dialect.SybaseDialect")
                        config.SetProperty("connection.driver_class", "NHibernate.Driver.SybaseClientDriver")

                    Case DrataVia.Providers.ConnectionStringProvider.ProviderTypes.None
                        ThrowError("CreateConfiguration", String.Format("Cannot detect provider type for [{0}]", ConnectionStringAlias))

                    Case Else
                        ' Any provider type not listed above is rejected, so no configuration is
                        ' cached for it.
                        ThrowError("CreateConfiguration", String.Format("Unsupported provider type for [{0}]", ConnectionStringAlias))

                End Select

                config.SetProperty("connection.provider", "NHibernate.Connection.DriverConnectionProvider")
                config.SetProperty("connection.connection_string", ConnectionStringInfo.ConnectionString)
                ' max_fetch_depth comes from the WFFramework.FetchDepth setting, defaulting to
                ' "4". It caps how many outer joins NHibernate chains in one fetch.
                config.SetProperty("max_fetch_depth", Library.Settings.GetSetting(Of String)("WFFramework.FetchDepth", "4"))
                ' The static proxy factory supplies the proxies that lazy="proxy" and lazy classes
                ' rely on.
                config.SetProperty("proxyfactory.factory_class", "NHibernate.Bytecode.StaticProxyFactoryFactory, NHibernate")

                ' command_timeout is set only when WFFramework.DBExecute.Timeout is positive; with
                ' 0 or no setting, NHibernate's default stays.
                If (Library.Settings.GetSetting(Of Integer)("WFFramework.DBExecute.Timeout", 0) > 0) Then config.SetProperty("command_timeout", Library.Settings.GetSetting(Of String)("WFFramework.DBExecute.Timeout", "0"))

                ' The configuration is cached only after every property is set, so a failed
                ' provider check leaves no entry for the alias.
                _HibernateConfigurations.Add(ConnectionStringAlias, config)

                Return config
            End If
        End Function

        ''' <summary>
        ''' Builds the hbm XML for one class and adds it to HibernateConfig. With BuildFactory True,
        ''' a new factory is built from the whole configuration, so it maps every class added so far
        ''' for the alias. That factory is returned through the ByRef HibernateSessionFactory.
        ''' </summary>
        Private Sub AddClasstoConfig(ByRef HibernateSessionFactory As NHibernate.ISessionFactory, ByRef HibernateConfig As Cfg.Configuration, ByVal PersistentClass As Type, Optional ByVal BuildFactory As Boolean = True)
            Dim ClassDescription As ConfigDescription = GetConfigDescription(PersistentClass)
            Dim ConfigXML As New StringBuilder("")

            '-- Build the xml configuration file according to the configuration code template
            Select Case (ClassDescription.Type)
                Case DMPAttributes.DMPMappingType.Table
                    ConfigXML.Append(TableConfigurationDefinition)

                    ConfigXML.Replace("%%CLASSNAME%%", ClassDescription.ClassName)
                    ConfigXML.Replace("%%TABLENAME%%", ClassDescription.DataSourceName)
                    ConfigXML.Replace("%%IDFIELDS%%", GetIdFieldsDefinition(ClassDescription))
                    ConfigXML.Replace("%%FIELDS%%", GetFieldsDefinition(ClassDescription))
                    ConfigXML.Replace("%%JOINFIELDS%%", GetJoinFieldsDefinition(ClassDescription))

                    ' When no relationship is lazy, the class itself is marked lazy="false".
                    ' Example: a class whose only relationship is a lazy ManyToOne keeps
                    ' NHibernate's default lazy class.
                    If HasLazyRelationships(ClassDescription) Then
                        '-- Whe lazy is configured in tableconfigurationDefinition as defined by default in NH
                        ConfigXML.Replace("%%LAZY%%", String.Empty)
                    Else
                        ConfigXML.Replace("%%LAZY%%", " lazy=""false"" ")
                    End If

                    ' Relationships are filled last; their own %%NAME%% and %%COLUMN%% tokens are
                    ' replaced inside GetRelationshipsDefinition before the text is inserted here.
                    ConfigXML.Replace("%%RELATIONSHIPS%%", GetRelationshipsDefinition(ClassDescription))

                Case DMPAttributes.DMPMappingType.Procedure
                    ConfigXML.Append(ProcedureConfigurationDefinition)
                    ' MySQL calls a procedure as CALL name(params).
                    If CStr(HibernateConfig.GetProperty("dialect")).Contains("MySQL") Then ConfigXML.Replace("%%PROCEDURENAME%% %%PARAMS%%", "CALL %%PROCEDURENAME%%(%%PARAMS%%)")

                    ' The MySQL rewrite above runs before these replacements because it matches
                    ' the raw "%%PROCEDURENAME%% %%PARAMS%%" text. Example: procedure GET_ORDERS
                    ' with params "@id;@from" ends as "CALL GET_ORDERS(:id, :from)"; other
                    ' dialects get "GET_ORDERS :id, :from".
                    ConfigXML.Replace("%%CLASSNAME%%", ClassDescription.ClassName)
                    ConfigXML.Replace("%%PROCEDURENAME%%", ClassDescription.DataSourceName)
                    ConfigXML.Replace("%%IDFIELDS%%", GetIdFieldsDefinition(ClassDescription))
                    ConfigXML.Replace("%%FIELDS%%", GetFieldsDefinition(ClassDescription))
                    ConfigXML.Replace("%%RETURNFIELDS%%", GetReturnFieldsDefinition(ClassDescription))
                    ' Empty or missing Params leaves the call with no parameters.
                    ConfigXML.Replace("%%PARAMS%%", GetParamsDefinition(ClassDescription.Params))

            End Select

            ' With WFFramework.NHibernateDebug on, the full generated XML is raised as a Debug
            ' event before NHibernate parses it.
            If DrataVia.Library.Settings.GetSetting(Of Boolean)("WFFramework.NHibernateDebug", False) Then Monitoring.Events.Raise(Monitoring.EventTypes.Debug, "Nhibernate Adapter", ConfigXML.ToString, Monitoring.EventCodes.DMDebug, Nothing)

            ' NHibernate parses the mapping here, so malformed XML or an unknown type name throws
            ' at this point.
            HibernateConfig.AddXmlString(ConfigXML.ToString)

            ' The build covers every mapping in the configuration, not only the class just added.
            If BuildFactory Then HibernateSessionFactory = HibernateConfig.BuildSessionFactory()

        End Sub

        'reads through all relationships and returns true if we have at least 1 lazy joint
        Private Function HasLazyRelationships(ClassDescription As ConfigDescription) As Boolean
            ' With no relationships the answer is False, so such a class is mapped with
            ' lazy="false".
            If (ClassDescription.Relationships.Count = 0) Then Return False

            For Index As Integer = 0 To (ClassDescription.Relationships.Count - 1)
                Dim relation As RelationshipDescription = ClassDescription.Relationships(Index)
                If relation.LazyLoad Then Return True
            Next
            Return False
        End Function

        ''' <summary>Returns the parameter definition based on the XML params.</summary>
        ''' <param name="Params">String containing the stored procedure parameters.</param>
        Private Function GetParamsDefinition(ByVal Params As String) As String
            ' Null or empty input is returned unchanged.
            If String.IsNullOrEmpty(Params) Then Return Params

            Dim ParamsDef As New StringBuilder
            Dim arrParams As New ArrayList
            Dim tmpDelim As String = String.Empty
            ' Example: "@id;@from" splits into "@id" and "@from" and becomes ":id, :from". A
            ' trailing semicolon adds an empty segment, which gives a trailing ", :".
            arrParams.AddRange(Params.Split(";"))

            For Index As Integer = 0 To (arrParams.Count - 1)
                ' The first item gets an empty delimiter and every later one ", ". Every "@" in a
                ' name is removed, not only a leading one.
                ParamsDef.AppendFormat("{0}:{1}", tmpDelim, arrParams(Index).ToString.Replace("@", String.Empty))
                tmpDelim = ", "
            Next

            Return ParamsDef.ToString
        End Function

        ''' <summary>Returns the id fields definition based on the XML KeyFields collection.</summary>
        ''' <param name="ClassDescription">Configuration of the class to build the NHibernate object.</param>
        Private Function GetIdFieldsDefinition(ByVal ClassDescription As ConfigDescription) As String
            ' GetConfigDescription guarantees at least one key field, so this is either one id
            ' element or a composite id.
            Dim ConfigXML As New StringBuilder("")

            '-- Build the id definitions
            If (ClassDescription.KeyFields.Count = 1) Then
                '-- Create the original approach unique id definition
                ConfigXML.AppendLine(UniqueIdDefinition(ClassDescription.KeyFields(0).AssignedId))

                ConfigXML.Replace("%%NAME%%", ClassDescription.KeyFields(0).Name)
                ConfigXML.Replace("%%COLUMN%%", ClassDescription.KeyFields(0).Column)

                If String.IsNullOrEmpty(ClassDescription.SequenceName) Then
                    ' Example: DataSourceName "CUSTOMER_ORDERS" gives "sq_CUSTOMER_ORDERS". Longer
                    ' names are cut to 27 characters, so the result never exceeds 30 characters.
                    ConfigXML.Replace("%%SEQUENCENAME%%", String.Format("sq_{0}", Left(ClassDescription.DataSourceName, 27)))
                Else
                    ConfigXML.Replace("%%SEQUENCENAME%%", ClassDescription.SequenceName)
                End If
            Else
                '-- Create the composite id definition and the incliding field definitions
                Dim FieldsDefinition As New StringBuilder("")

                ' Each key field becomes a key-property line. Replacing right after each append
                ' only touches the new line, because earlier lines no longer hold the tokens.
                For Index As Integer = 0 To (ClassDescription.KeyFields.Count - 1)
                    FieldsDefinition.AppendLine(CompositeIdFieldDefinition)

                    FieldsDefinition.Replace("%%NAME%%", ClassDescription.KeyFields(Index).Name)
                    FieldsDefinition.Replace("%%COLUMN%%", ClassDescription.KeyFields(Index).Column)
                Next

                ' The finished key-property lines replace %%COMPOSITEIDFIELDS%% inside the
                ' composite-id wrapper.
                ConfigXML.AppendLine(CompositeIdDefinition)
                ConfigXML.Replace("%%COMPOSITEIDFIELDS%%", FieldsDefinition.ToString)
            End If

            Return ConfigXML.ToString
        End Function

        ''' <summary>Returns the fields definition based on the XML Fields collection.</summary>
        ''' <param name="ClassDescription">Configuration of the class to build the NHibernate object.</param>
        Private Function GetFieldsDefinition(ByVal ClassDescription As ConfigDescription) As String
            Dim ConfigXML As New StringBuilder("")

            ' Same append-then-replace pattern. %%LENGTH%% is only present when the size is above
            ' zero, so the last replace changes nothing otherwise.
            For Each prop As PropertyDescription In ClassDescription.Fields
                ConfigXML.AppendLine(FieldDefinition((prop.Size > 0), prop.DataType))

                ConfigXML.Replace("%%NAME%%", prop.Name)
                ConfigXML.Replace("%%COLUMN%%", prop.Column)
                ConfigXML.Replace("%%LENGTH%%", prop.Size.ToString)
            Next

            Return ConfigXML.ToString
        End Function

        ''' <summary>Returns the resultset definition based on the XML KeyFields and XML Fields collection.</summary>
        ''' <param name="ClassDescription">Configuration of the class to build the NHibernate object.</param>
        Private Function GetReturnFieldsDefinition(ByVal ClassDescription As ConfigDescription) As String
            Dim ConfigXML As New StringBuilder("")

            ' Key fields come first, then plain fields, in the same order as in the class element.
            For Each prop As PropertyDescription In ClassDescription.KeyFields
                ConfigXML.AppendLine(ReturnFieldDefinition)

                ConfigXML.Replace("%%NAME%%", prop.Name)
                ConfigXML.Replace("%%COLUMN%%", prop.Column)
            Next

            For Each prop As PropertyDescription In ClassDescription.Fields
                ConfigXML.AppendLine(ReturnFieldDefinition)

                ConfigXML.Replace("%%NAME%%", prop.Name)
                ConfigXML.Replace("%%COLUMN%%", prop.Column)
            Next

            Return ConfigXML.ToString
        End Function

        ''' <summary>Returns the join field definition based on the XML JoinFields collection.</summary>
        ''' <param name="ClassDescription">Configuration of the class to build the NHibernate object.</param>
        Private Function GetJoinFieldsDefinition(ByVal ClassDescription As ConfigDescription) As String
            Dim ConfigXML As New StringBuilder("")

            ' One join element per alias, with its field lines built separately and inserted
            ' through %%JOINFIELDS%%.
            For Each JoinName As String In ClassDescription.JoinFields.Keys
                Dim JoinFields As New StringBuilder("")
                For Each prop As PropertyDescription In ClassDescription.JoinFields(JoinName)
                    JoinFields.AppendLine(JoinFieldDefinition)

                    JoinFields.Replace("%%NAME%%", prop.Name)
                    JoinFields.Replace("%%COLUMN%%", prop.Column)
                Next

                ' Item would throw for a missing alias, but GetConfigDescription has already
                ' checked that every alias has a join table.
                Dim JoinTable As DMPAttributes.DMPJoinTable = ClassDescription.TableJoins.Item(JoinName)
                ConfigXML.AppendLine(JoinTableDefinition)

                ' Boolean.ToString gives "True" or "False", and it is lowered to match the XML
                ' values.
                ConfigXML.Replace("%%OPTIONAL%%", JoinTable.Optional.ToString.ToLower)
                ConfigXML.Replace("%%TABLENAME%%", JoinTable.TableName)
                ConfigXML.Replace("%%KEYCOLUMNID%%", JoinTable.KeyColumnName)
                ConfigXML.Replace("%%JOINFIELDS%%", JoinFields.ToString)
            Next

            Return ConfigXML.ToString
        End Function

        ''' <summary>Returns the relationship definition based on the XML Relationships collection.</summary>
        ''' <param name="ClassDescription">Configuration of the class to build the NHibernate object.</param>
        Private Function GetRelationshipsDefinition(ByVal ClassDescription As ConfigDescription) As String
            Dim ConfigXML As New StringBuilder("")

            For Each rel As RelationshipDescription In ClassDescription.Relationships
                ' A relationship type not listed here appends nothing, and the replacements below
                ' then find no tokens from it.
                Select Case (rel.RelationshipType)
                    Case DMPAttributes.DMPRelationships.OneToOne
                        ConfigXML.AppendLine(OneToOneDefinition(rel.Constrained, (rel.CascadeType <> DMPAttributes.DMPCascade.None)))

                    Case DMPAttributes.DMPRelationships.OneToMany
                        ConfigXML.AppendLine(OneToManyDefinition(rel.Inverse, rel.LazyLoad, (rel.CascadeType <> DMPAttributes.DMPCascade.None)))

                    Case DMPAttributes.DMPRelationships.ManyToOne
                        ConfigXML.AppendLine(ManyToOneToDefinition(rel.LazyLoad, (rel.CascadeType <> DMPAttributes.DMPCascade.None)))

                    Case DMPAttributes.DMPRelationships.ManyToMany
                        ConfigXML.AppendLine(ManyToManyDefinition(rel.Inverse, rel.LazyLoad, (rel.CascadeType <> DMPAttributes.DMPCascade.None), Not String.IsNullOrWhiteSpace(rel.OrderBy)))
                End Select

                ' Maps the cascade setting to NHibernate's cascade keywords.
                Select Case (rel.CascadeType)
                    Case DMPAttributes.DMPCascade.All
                        ConfigXML.Replace("%%CASCADE%%", "all")
                    Case DMPAttributes.DMPCascade.AllDeleteOrphans
                        ConfigXML.Replace("%%CASCADE%%", "all-delete-orphan")
                    Case DMPAttributes.DMPCascade.Delete
                        ConfigXML.Replace("%%CASCADE%%", "delete")
                    Case DMPAttributes.DMPCascade.DeleteOrphans
                        ConfigXML.Replace("%%CASCADE%%", "delete-orphan")
                    Case DMPAttributes.DMPCascade.SaveUpdate
                        ConfigXML.Replace("%%CASCADE%%", "save-update")
                    Case Else
                        ' For None the templates were built without a cascade attribute; any other
                        ' unlisted value clears the token.
                        ConfigXML.Replace("%%CASCADE%%", String.Empty)
                End Select

                ' These replacements run on the whole builder, but only the fragment appended in
                ' this iteration still holds tokens.
                ConfigXML.Replace("%%ORDER%%", rel.OrderBy)
                ConfigXML.Replace("%%NAME%%", rel.Name)
                ConfigXML.Replace("%%COLUMN%%", rel.IdColumn)
                ' The related class is written by FullName only, without the assembly part that
                ' ClassName carries.
                ConfigXML.Replace("%%RELATEDCLASS%%", rel.RelatedType.FullName)
                ConfigXML.Replace("%%RELATEDCOLUMN%%", rel.RelatedColumn)
                ConfigXML.Replace("%%RELATEDTABLE%%", rel.RelatedTable)
            Next

            Return ConfigXML.ToString
        End Function

#End Region

#Region " Get Attribute information"

        ''' <summary>
        ''' Returns the first mapping attribute of the requested family on a module. It tries the
        ''' base attribute type first and then each specific type in a fixed order. It returns
        ''' Nothing when none is found or when Type is none of the three values. The result is typed
        ''' Object, and callers assign it to the interface they expect.
        ''' </summary>
        Public Function GetAttributeInfo(ByVal BaseObject As System.Reflection.Module, ByVal Type As AttributeTypes) As Object
            Dim Attributes As Object = Nothing
            Select Case Type
                Case NHibernateAdapter.AttributeTypes.ClassInfo
                    Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPBaseClass))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPTableClass))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPProcedureClass))
                Case NHibernateAdapter.AttributeTypes.PropertyInfo
                    Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPBaseProperty))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPIdProperty))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPProperty))
                Case NHibernateAdapter.AttributeTypes.RelationshipInfo
                    Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPBaseRelationship))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPManyToMany))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPManyToOne))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPOneToMany))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPOneToOne))
            End Select

            Return Attributes
        End Function

        ''' <summary>
        ''' Same lookup as the module overload, applied to an assembly.
        ''' </summary>
        Public Function GetAttributeInfo(ByVal BaseObject As System.Reflection.Assembly, ByVal Type As AttributeTypes) As Object
            Dim Attributes As Object = Nothing
            Select Case Type
                Case NHibernateAdapter.AttributeTypes.ClassInfo
                    Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPBaseClass))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPTableClass))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPProcedureClass))
                Case NHibernateAdapter.AttributeTypes.PropertyInfo
                    Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPBaseProperty))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPIdProperty))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPProperty))
                Case NHibernateAdapter.AttributeTypes.RelationshipInfo
                    Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPBaseRelationship))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPManyToMany))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPManyToOne))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPOneToMany))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPOneToOne))
            End Select

            Return Attributes
        End Function

        ''' <summary>
        ''' Same lookup, applied to a method or constructor parameter.
        ''' </summary>
        Public Function GetAttributeInfo(ByVal BaseObject As System.Reflection.ParameterInfo, ByVal Type As AttributeTypes) As Object
            Dim Attributes As Object = Nothing
            Select Case Type
                Case NHibernateAdapter.AttributeTypes.ClassInfo
                    Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPBaseClass))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPTableClass))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPProcedureClass))
                Case NHibernateAdapter.AttributeTypes.PropertyInfo
                    Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPBaseProperty))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPIdProperty))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPProperty))
                Case NHibernateAdapter.AttributeTypes.RelationshipInfo
                    Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPBaseRelationship))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes. _
                    DMPManyToMany))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPManyToOne))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPOneToMany))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPOneToOne))
            End Select

            Return Attributes
        End Function

        ''' <summary>
        ''' Same lookup for members; this module calls it with Type and PropertyInfo values.
        ''' Attribute.GetCustomAttribute throws AmbiguousMatchException when a member carries more
        ''' than one attribute matching the type asked for.
        ''' </summary>
        Public Function GetAttributeInfo(ByVal BaseObject As System.Reflection.MemberInfo, ByVal Type As AttributeTypes) As Object
            Dim Attributes As Object = Nothing
            Select Case Type
                Case NHibernateAdapter.AttributeTypes.ClassInfo
                    Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPBaseClass))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPTableClass))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPProcedureClass))
                Case NHibernateAdapter.AttributeTypes.PropertyInfo
                    Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPBaseProperty))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPIdProperty))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPProperty))
                Case NHibernateAdapter.AttributeTypes.RelationshipInfo
                    Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPBaseRelationship))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPManyToMany))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPManyToOne))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPOneToMany))
                    If Attributes Is Nothing Then Attributes = Attribute.GetCustomAttribute(BaseObject, GetType(DMPAttributes.DMPOneToOne))
            End Select

            Return Attributes
        End Function

#End Region

    End Module
End Namespace
