' Builds NHibernate session factories at run time from attribute metadata instead of hbm files.
' For each persistent type it reads the DAOClass, DAOProperty and DAORelationship attributes into
' a ConfigDescription, renders that as an XML mapping string, and adds the string to an NHibernate
' configuration kept per connection string alias. GetSessionFactory is the entry point: it caches
' one factory per type, gathers related types so they share one factory, and either creates the
' alias's configuration and factory or adds the type to the existing one and rebuilds it. All
' state lives in shared dictionaries, and the mapping edits and the factory lookup lock on
' _WorkClasses. An alias override from AddConnStringMapping only matters if it is set before the
' type's first GetSessionFactory call, because later calls return the cached factory.
Imports NHibernate
Imports Type = System.Type
Imports NHibernate.Metadata
Imports System.Text
Imports System.Reflection
Imports DrataVia.Data.DAOAttributes
Imports DrataVia.Providers
Imports DrataVia.Monitoring
Imports DrataVia.Library
Namespace ORMEngine
Public Class HibernateAdapter
    ''' <summary>
    ''' Alias overrides keyed by a type's FullName. When a type has an entry here, it wins over the
    ''' ConnectionStringAlias in the type's DAOClass attribute wherever an alias is resolved.
    ''' </summary>
    Private Shared _ConnStringDynMappings As New Dictionary(Of String, String)
    ''' <summary>
    ''' One built session factory per connection string alias. All types that resolve to the same
    ''' alias share it, and it is replaced by a rebuilt factory whenever a new type is added to that
    ''' alias's configuration.
    ''' </summary>
    Private Shared _HibernateSessionFactories As New Dictionary(Of String, ISessionFactory)
    ''' <summary>
    ''' NHibernate configurations keyed by alias. They are kept after building so that further class
    ''' mappings can be added and the factory rebuilt from the accumulated mappings.
    ''' </summary>
    Private Shared _HibernateConfigurations As New Dictionary(Of String, Cfg.Configuration)
    ''' <summary>
    ''' Names (Type.ToString) of types whose factory is being worked out right now. The list object
    ''' is also the lock for the mapping edits and for GetSessionFactory.
    ''' </summary>
    Private Shared _WorkClasses As New List(Of String)
    ''' <summary>
    ''' Final per-type cache, keyed by Type.ToString, of the factory GetSessionFactory returned.
    ''' Nothing in this class removes entries, so a cached type is never resolved again.
    ''' </summary>
    Private Shared _LoadedFactories As New Dictionary(Of String, ISessionFactory)

    ''' <summary>
    ''' Sets or replaces the alias override for a class, keyed by its full name. For example,
    ''' AddConnStringMapping("Ns.Order", "Reports") makes Ns.Order resolve to the "Reports" alias
    ''' whatever its attribute says.
    ''' </summary>
    Public Shared Sub AddConnStringMapping(ByVal ClassName As String, ByVal ConnectionStringAlias As String)
        SyncLock _WorkClasses
            If _ConnStringDynMappings.ContainsKey(ClassName) Then
                _ConnStringDynMappings(ClassName) = ConnectionStringAlias
            Else
                _ConnStringDynMappings.Add(ClassName, ConnectionStringAlias)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Drops a class's alias override. A missing key is ignored, and a factory already cached for
    ''' the type is not affected.
    ''' </summary>
    Public Shared Sub RemoveConnStringMapping(ByVal ClassName As String)
        SyncLock _WorkClasses
            If _ConnStringDynMappings.ContainsKey(ClassName) Then
                _ConnStringDynMappings.Remove(ClassName)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Puts a group of related types into one configuration and builds a single factory for it at
    ''' the end, so the types can reference each other. It first settles one alias for the whole
    ''' group, then maps each type, and returns early after raising an error event if the aliases
    ''' conflict or a type lacks DAOClass.
    ''' </summary>
    Public Shared Sub CreateSessionFactory(ByVal PersistentClasses As List(Of Type))
        Dim PersistentClass As Type
        Dim it As DrataVia.Data.DAOAttributes.DAOClass = Nothing
        Dim ConnectionStringAlias As String = ""
        Dim FixedConnectionStringAlias As String = ""

        ' Every override found among the group must name the same alias. For example, A→"Main" and
        ' B→"Archive" raises the conflict event and returns before anything is mapped.
        For index As Int16 = 0 To PersistentClasses.Count - 1
            PersistentClass = PersistentClasses.Item(index)

            If _ConnStringDynMappings.ContainsKey(PersistentClass.FullName) Then

                If FixedConnectionStringAlias = "" Then
                    FixedConnectionStringAlias = _ConnStringDynMappings(PersistentClass.FullName)
                ElseIf _ConnStringDynMappings(PersistentClass.FullName) <> FixedConnectionStringAlias Then
                    Events.Raise(EventTypes.ERROR, "CreateSessionFactory", "Conflicting class mappings on CreateSessionFactory", EventCodes.FAILED_DB_CONNECTION, PersistentClass)
                    Return
                End If


            End If
        Next

        ' With no override in the group, the alias stays empty here and is taken from the first
        ' class's attribute inside the loop below.
        ConnectionStringAlias = FixedConnectionStringAlias

        For index As Int16 = 0 To PersistentClasses.Count - 1
            Trace.Write("Starting CreateSessionFactory factory for class " & PersistentClasses.Item(index).ToString)
            PersistentClass = PersistentClasses.Item(index)

            it = Attribute.GetCustomAttribute(PersistentClass, GetType(DrataVia.Data.DAOAttributes.DAOClass))
            If it Is Nothing Then
                Events.Raise(EventTypes.ERROR, "CreateSessionFactory", "Class Attributes not found for persistent Object " & PersistentClass.FullName, EventCodes.FAILED_DB_CONNECTION, PersistentClass)
                Return
            End If

            If ConnectionStringAlias = "" Then ConnectionStringAlias = it.ConnectionStringAlias

            ' Gives every class in the group the same override, so that CreateNewSessionFactory,
            ' which resolves the alias per class, picks the group's alias for classes that had no
            ' mapping of their own.
            If FixedConnectionStringAlias <> "" Then
                If Not _ConnStringDynMappings.ContainsKey(PersistentClass.FullName) Then
                    _ConnStringDynMappings.Add(PersistentClass.FullName, FixedConnectionStringAlias)
                End If
            End If

            ' Without an override, every class that declares an alias must match the alias taken
            ' from the first class.
            If FixedConnectionStringAlias = "" AndAlso it.ConnectionStringAlias <> "" AndAlso ConnectionStringAlias <> it.ConnectionStringAlias Then
                Events.Raise(EventTypes.ERROR, "CreateSessionFactory", "Conflicting class connectionstrings on CreateSessionFactory (" & PersistentClass.FullName & ")", EventCodes.FAILED_DB_CONNECTION, PersistentClass)
                Return
            End If

            ' The alias already has a factory: the mapping is only added to its configuration
            ' (BuildFactory False), and the rebuild happens once, at the end of the method.
            If _HibernateSessionFactories.ContainsKey(ConnectionStringAlias) Then
                Dim HibernateSessionFactory As ISessionFactory = _HibernateSessionFactories.Item(ConnectionStringAlias)
                Dim loClassMetaData As IClassMetadata = HibernateSessionFactory.GetClassMetadata(PersistentClass)
                If loClassMetaData Is Nothing Then
                    AddClasstoConfig(HibernateSessionFactory, _HibernateConfigurations(ConnectionStringAlias), PersistentClass, False)
                End If
            Else
                ' Creates or reuses the alias's configuration and adds the mapping without
                ' building. Because no factory is registered yet, later classes in the group come
                ' through this branch again and land in the same cached configuration.
                CreateNewSessionFactory(PersistentClass, False)
                ' CreateConfiguration stores nothing when the provider cannot be resolved, so a
                ' missing configuration here means the group cannot be built.
                If Not _HibernateConfigurations.ContainsKey(ConnectionStringAlias) Then Return
            End If
            Trace.Write("Ended CreateSessionFactory factory for class " & PersistentClasses.Item(index).ToString)
        Next

        ' One build for the whole group, after all mappings are in, replaces any earlier factory
        ' for the alias.
        _HibernateSessionFactories(ConnectionStringAlias) = _HibernateConfigurations(ConnectionStringAlias).BuildSessionFactory()
    End Sub

    ''' <summary>
    ''' Returns True only when no type in the list has the same FullName, so a type is never queued
    ''' twice.
    ''' </summary>
    Private Shared Function CheckAdd(ByVal PersistentClasses As List(Of Type), ByVal PersistentClass As Type) As Boolean
        For i As Int16 = 0 To PersistentClasses.Count - 1
            If PersistentClasses.Item(i).FullName = PersistentClass.FullName Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Depth-first walk over all properties, public or not, instance or static. It adds the
    ''' property type when the property itself carries DAOClass, or else the RelatedType of a
    ''' DAORelationship. The CheckAdd test ends cycles: for Order→OrderLine→Order the result is
    ''' [Order, OrderLine].
    ''' </summary>
    Private Shared Sub GetDependencies(ByRef PersistentClasses As List(Of Type), ByVal PersistentClass As Type)
        Dim list As PropertyInfo() = PersistentClass.GetProperties(BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static)
        For i As Int16 = 0 To list.GetLength(0) - 1
            Dim DAOProperty As DrataVia.Data.DAOAttributes.DAOClass = Attribute.GetCustomAttribute(list(i), GetType(DrataVia.Data.DAOAttributes.DAOClass))
            If DAOProperty IsNot Nothing Then
                If CheckAdd(PersistentClasses, list(i).PropertyType) Then
                    PersistentClasses.Add(list(i).PropertyType)
                    GetDependencies(PersistentClasses, list(i).PropertyType)
                End If
            Else
                Dim RelProperty As DrataVia.Data.DAOAttributes.DAORelationship = Attribute.GetCustomAttribute(list(i), GetType(DrataVia.Data.DAOAttributes.DAORelationship))
                If RelProperty IsNot Nothing Then
                    If CheckAdd(PersistentClasses, RelProperty.RelatedType) Then
                        PersistentClasses.Add(RelProperty.RelatedType)
                        GetDependencies(PersistentClasses, RelProperty.RelatedType)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the factory for a type, building or extending its alias's factory when needed, and
    ''' returns Nothing on failure after raising an event. With CheckDependencies, the type and all
    ''' its related types are first mapped together through CreateSessionFactory. The method then
    ''' calls itself without the check, and that call finds the shared factory and caches it for
    ''' this type.
    ''' </summary>
    Public Shared Function GetSessionFactory(ByVal PersistentClass As Type, Optional ByVal CheckDependencies As Boolean = True) As ISessionFactory
        Trace.Write("Starting GetSession factory for class " & PersistentClass.ToString)
        SyncLock _WorkClasses
            ' If the class is already stablished, get the class without further checks
            If _LoadedFactories.ContainsKey(PersistentClass.ToString()) Then
                Return _LoadedFactories.Item(PersistentClass.ToString())
            End If
            Dim PersistentClasses As New List(Of Type)
            PersistentClasses.Add(PersistentClass)
            ' Obtain all the children class (relationships) and create a session factory for all the classes combined

            If CheckDependencies Then
                GetDependencies(PersistentClasses, PersistentClass)
                If PersistentClasses.Count > 1 Then
                    CreateSessionFactory(PersistentClasses)
                    ' The recursive call takes the same lock again, which Monitor allows on the
                    ' same thread. It ends in AddClassToSessionFactory, which finds the metadata
                    ' already present and only returns the shared factory.
                    Return GetSessionFactory(PersistentClass, False)
                End If
            End If
            ' Waits in 500 ms steps while the same type name is marked as in progress.
            While _WorkClasses.Contains(PersistentClass.ToString())
                System.Threading.Thread.Sleep(500)
            End While

            Dim HibernateSessionFactory As ISessionFactory = Nothing

            Try
                ' Marks the type in progress. The Finally block removes the mark on every path,
                ' and List.Remove ignores a name that is already gone.
                _WorkClasses.Add(PersistentClass.ToString)

                Dim it As DrataVia.Data.DAOAttributes.DAOClass = Attribute.GetCustomAttribute(PersistentClass, GetType(DrataVia.Data.DAOAttributes.DAOClass))
                Dim ConnectionStringAlias As String = ""
                If it IsNot Nothing Then ConnectionStringAlias = it.ConnectionStringAlias

                ' An override replaces the attribute's alias, even when the type has no DAOClass
                ' attribute.
                If _ConnStringDynMappings.ContainsKey(PersistentClass.FullName) Then
                    ConnectionStringAlias = _ConnStringDynMappings(PersistentClass.FullName)
                End If

                If it Is Nothing Then
                    Events.Raise(EventTypes.ERROR, "GetSessionFactory", "Class Attributes not found for persistent Object " & PersistentClass.FullName, EventCodes.FAILED_DB_CONNECTION, PersistentClass)
                Else
                    If _HibernateSessionFactories.ContainsKey(ConnectionStringAlias) Then
                        ' The mark is dropped before extending the shared factory. The Finally
                        ' block's second Remove is then a no-op.
                        _WorkClasses.Remove(PersistentClass.ToString)
                        HibernateSessionFactory = AddClassToSessionFactory(ConnectionStringAlias, PersistentClass)
                    Else
                        HibernateSessionFactory = CreateNewSessionFactory(PersistentClass)
                    End If
                End If
                If HibernateSessionFactory IsNot Nothing Then
                    ' Only a successful result is cached, so a failed type is retried on the next
                    ' call.
                    _LoadedFactories.Add(PersistentClass.ToString(), HibernateSessionFactory)
                End If
            Catch ex As Exception
                ' Any exception becomes a warning event, and the method returns whatever factory
                ' was assigned before the exception, or Nothing.
                Events.Raise(EventTypes.WARNING, "GetSessionFactory", ex.ToString(), EventCodes.FAILED_DB_CONNECTION, ex)
            Finally
                _WorkClasses.Remove(PersistentClass.ToString)
            End Try
            Return HibernateSessionFactory
        End SyncLock
    End Function

    ''' <summary>
    ''' Resolves the alias again, letting an override win over the caller's alias. If the factory
    ''' has no metadata for the type, it adds the mapping, rebuilds the factory from the whole
    ''' configuration, and stores the rebuilt factory. Otherwise it returns the existing factory
    ''' unchanged.
    ''' </summary>
    Private Shared Function AddClassToSessionFactory(ByVal ConnectionStringAlias As String, ByVal PersistentClass As Type) As ISessionFactory
        If _ConnStringDynMappings.ContainsKey(PersistentClass.FullName) Then
            ConnectionStringAlias = _ConnStringDynMappings(PersistentClass.FullName)
        End If

        Dim HibernateSessionFactory = _HibernateSessionFactories.Item(ConnectionStringAlias)
        Dim loClassMetaData As IClassMetadata = HibernateSessionFactory.GetClassMetadata(PersistentClass)
        If loClassMetaData Is Nothing Then
            AddClasstoConfig(HibernateSessionFactory, _HibernateConfigurations(ConnectionStringAlias), PersistentClass)
            ' AddClasstoConfig replaced the local variable by reference with the rebuilt factory,
            ' so this stores the new factory rather than the old one.
            _HibernateSessionFactories(ConnectionStringAlias) = HibernateSessionFactory
        End If
        Return HibernateSessionFactory
    End Function

    ''' <summary>
    ''' Resolves the alias (override first), gets or creates its configuration, and adds the type's
    ''' mapping. Only when BuildSessionFactory is True does it build a factory and register it under
    ''' the alias. Otherwise it returns Nothing and leaves the build to the caller.
    ''' </summary>
    Private Shared Function CreateNewSessionFactory(ByVal PersistentClass As Type, Optional ByVal BuildSessionFactory As Boolean = True) As ISessionFactory
        Trace.Write("Starting CreateNewSessionFactory factory for class " & PersistentClass.ToString)
        Dim HibernateSessionFactory As ISessionFactory = Nothing

        Dim DaoAttribute As DrataVia.Data.DAOAttributes.DAOClass = Attribute.GetCustomAttribute(PersistentClass, GetType(DrataVia.Data.DAOAttributes.DAOClass))
        Dim ConnectionStringAlias = DaoAttribute.ConnectionStringAlias

        If _ConnStringDynMappings.ContainsKey(PersistentClass.FullName) Then
            ConnectionStringAlias = _ConnStringDynMappings(PersistentClass.FullName)
        End If

        ' Returns Nothing when the provider type cannot be resolved, and no factory is registered
        ' in that case.
        Dim config As Cfg.Configuration = CreateConfiguration(ConnectionStringAlias)
        If config Is Nothing Then Return Nothing
        AddClasstoConfig(HibernateSessionFactory, config, PersistentClass, BuildSessionFactory)

        If BuildSessionFactory Then _HibernateSessionFactories.Add(ConnectionStringAlias, HibernateSessionFactory)
        Trace.Write("Ended CreateNewSessionFactory factory for class " & PersistentClass.ToString)
        Return HibernateSessionFactory
    End Function

    ''' <summary>
    ''' Reads the type's attributes into a ConfigDescription. Properties carrying DAORelationship
    ''' become relationships, other properties carrying DAOProperty become the id or plain fields,
    ''' and properties with neither attribute are left out of the mapping.
    ''' </summary>
    Private Shared Function GetConfigDescription(ByVal PersistentClass As Type) As ConfigDescription
        Dim DAOProperty As DrataVia.Data.DAOAttributes.DAOClass = Attribute.GetCustomAttribute(PersistentClass, GetType(DrataVia.Data.DAOAttributes.DAOClass))
        ' Keeps the assembly's simple name, the text before the first comma. The class name
        ' becomes, for example, "Ns.Order, MyLib", which NHibernate can resolve.
        Dim assemblyName = PersistentClass.Assembly.FullName.Substring(0, PersistentClass.Assembly.FullName.IndexOf(","))
        Dim AllMembers = PersistentClass.GetMembers()
        Dim ConfigDesc As New ConfigDescription($"{PersistentClass.FullName}, {assemblyName}", DAOProperty.TableName)
        For Each tipo As MemberInfo In AllMembers
            If tipo.MemberType <> MemberTypes.Property Then
                Continue For
            End If
            Dim AttributeDAOProp As DrataVia.Data.DAOAttributes.DAOProperty = Attribute.GetCustomAttribute(tipo, GetType(DrataVia.Data.DAOAttributes.DAOProperty))
            Dim AttributeDAORel As DrataVia.Data.DAOAttributes.DAORelationship = Attribute.GetCustomAttribute(tipo, GetType(DrataVia.Data.DAOAttributes.DAORelationship))

            If AttributeDAORel IsNot Nothing Then
                ' A relationship without its own RelatedColumn borrows the DAOProperty column. The
                ' DAOProperty column also becomes the relationship's own Column, which
                ' many-to-many uses as the key column.
                If String.IsNullOrEmpty(AttributeDAORel.RelatedColumn) AndAlso AttributeDAOProp IsNot Nothing AndAlso AttributeDAOProp.Column IsNot Nothing Then
                    AttributeDAORel.RelatedColumn = AttributeDAOProp.Column
                End If
                Dim relationship = New RelationshipInfo(tipo.Name, AttributeDAORel.Relationship, AttributeDAORel.CascadeType, AttributeDAORel.RelatedColumn, AttributeDAORel.LazyLoad, AttributeDAORel.Inverse)
                If AttributeDAOProp IsNot Nothing AndAlso AttributeDAOProp.Column IsNot Nothing Then
                    relationship.Column = AttributeDAOProp.Column
                End If
                If AttributeDAORel.RelatedType IsNot Nothing Then
                    ' Builds a "type, assembly" name from the first two comma-separated pieces of
                    ' the assembly-qualified name, dropping version, culture and key.
                    relationship.RelatedType = $"{AttributeDAORel.RelatedType.AssemblyQualifiedName.Split(","c)(0)}, {AttributeDAORel.RelatedType.AssemblyQualifiedName.Split(","c)(1)}"
                End If
                If Not String.IsNullOrEmpty(AttributeDAORel.RelatedTable) Then
                    relationship.RelatedTable = AttributeDAORel.RelatedTable
                End If
                ConfigDesc.Relationships.Add(relationship)
            ElseIf AttributeDAOProp IsNot Nothing Then
                ' Each IdField property overwrites PKeyField and AssignedKey, so with several id
                ' properties the last one enumerated is used.
                If AttributeDAOProp.IdField Then
                    ConfigDesc.AssignedKey = AttributeDAOProp.AssignedId
                    Dim cSequence As String
                    If DAOProperty.SequenceName.Trim() <> "" Then
                        cSequence = DAOProperty.SequenceName.Trim()
                    Else
                        ' Default sequence name is "sq_" plus at most 27 characters of the table
                        ' name. For example, table ORDERS gives sq_ORDERS, and a 40-character
                        ' table name gives a 30-character sequence name.
                        cSequence = $"sq_{Left(DAOProperty.TableName, 27)}"
                    End If
                    ' Passing PropertyType.Name lets FieldInfo tell String properties from all
                    ' other types.
                    ConfigDesc.PKeyField = New FieldInfo(tipo.Name, CType(tipo, PropertyInfo).PropertyType.Name, AttributeDAOProp.Size, AttributeDAOProp.Column, cSequence)
                Else
                    ConfigDesc.Fields.Add(New FieldInfo(tipo.Name, CType(tipo, PropertyInfo).PropertyType.Name, AttributeDAOProp.Size, AttributeDAOProp.Column))
                End If
            End If
        Next
        Return ConfigDesc
    End Function

    ''' <summary>
    ''' Outer mapping template with placeholders for the class name, the table name and the rendered
    ''' members. With auto-import="false", NHibernate does not register short class names for
    ''' queries.
    ''' </summary>
    Private Shared Function ConfigurationDefinition() As String
        Dim ConfigDefinition As New StringBuilder("<?xml version=""1.0"" encoding=""utf-8"" ?> ")
        ConfigDefinition.AppendLine("<hibernate-mapping auto-import=""false"" xmlns=""urn:nhibernate-mapping-2.2""> ")
        ConfigDefinition.Append("<class  name=""%%CLASSNAME%%"" table=""%%TABLENAME%%""")
        ConfigDefinition.AppendLine(" >")
        ConfigDefinition.AppendLine("%%CONTENT%%")
        ConfigDefinition.AppendLine("</class>")
        ConfigDefinition.AppendLine("</hibernate-mapping>")
        Return ConfigDefinition.ToString()
    End Function

    ''' <summary>
    ''' Id element template. When Assigned is False, the native generator is given the sequence
    ''' name, which dialects that use sequences will apply. When it is True, the application
    ''' supplies the id. unsaved-value="0" makes NHibernate treat an entity with id 0 as new.
    ''' </summary>
    Private Shared Function IdDefinition(ByVal Assigned As Boolean) As String
        Dim sIDDefinition As New StringBuilder("<id name=""%%NAME%%"" column=""%%COLUMN%%"" unsaved-value=""0"">")
        If Not Assigned Then
            sIDDefinition.AppendLine("<generator class=""native"">")
            sIDDefinition.AppendLine("<param name=""sequence"">%%SEQUENCENAME%%</param>")
            sIDDefinition.AppendLine("</generator></id>")
        Else
            sIDDefinition.AppendLine("<generator class=""assigned"" /></id>")
        End If

        Return sIDDefinition.ToString()
    End Function

    ''' <summary>
    ''' Picks one of three property templates. A positive length gives length="n". A String with no
    ''' length is mapped as StringClob. Every other field gets no type or length. Example: a String
    ''' with Size 50 gives length="50", a String with Size 0 gives StringClob, and an Int32 gives a
    ''' plain property.
    ''' </summary>
    Private Shared Function FieldDefinition(ByVal AddLength As Boolean, ByVal dataType As Type) As String
        Dim sFieldDefinition As String
        If AddLength Then
            sFieldDefinition = "<property name=""%%NAME%%"" column=""%%COLUMN%%"" length=""%%LENGTH%%"" />"
        ElseIf dataType.FullName = GetType(String).FullName Then
            sFieldDefinition = "<property name=""%%NAME%%"" column=""%%COLUMN%%"" type=""StringClob"" />"
        Else
            sFieldDefinition = "<property name=""%%NAME%%"" column=""%%COLUMN%%"" />"
        End If
        Return sFieldDefinition
    End Function

    ''' <summary>
    ''' One-to-one template fetched by join. The owning side (not Inverse) gets constrained="true",
    ''' tying its key to the related row. The cascade attribute appears only when a cascade type is
    ''' set.
    ''' </summary>
    Private Shared Function OneToOneDefinition(ByVal Inverse As Boolean, ByVal AddCascade As Boolean) As String
        Dim sOneToOneDefinition As New StringBuilder("<one-to-one name=""%%NAME%%"" class=""%%RELATEDCLASS%%"" fetch=""join""")
        If Not Inverse Then
            sOneToOneDefinition.Append(" constrained=""true""")
        End If
        If AddCascade Then sOneToOneDefinition.Append(" cascade=""%%CASCADE%%""")
        sOneToOneDefinition.AppendLine(" />")
        Return sOneToOneDefinition.ToString()
    End Function

    ''' <summary>
    ''' One-to-many rendered as a bag whose key column is the relationship's RelatedColumn. A lazy
    ''' bag loads on access, and a non-lazy bag is fetched by join with its owner.
    ''' </summary>
    Private Shared Function OneToManyDefinition(ByVal Inverse As Boolean, ByVal LazyLoad As Boolean, ByVal AddCascade As Boolean) As String
        Dim sOneToManyDefinition As New StringBuilder("<bag name=""%%NAME%%"" ")
        If Inverse Then
            sOneToManyDefinition.Append(" inverse=""true""")
        End If
        If LazyLoad Then
            sOneToManyDefinition.Append(" lazy=""true""")
        Else
            sOneToManyDefinition.Append(" lazy=""false"" fetch=""join""")
        End If
        If AddCascade Then sOneToManyDefinition.Append(" cascade=""%%CASCADE%%""")
        sOneToManyDefinition.AppendLine(" >")
        sOneToManyDefinition.AppendLine("<key column=""%%RELATEDCOLUMN%%"" />")
        sOneToManyDefinition.AppendLine("<one-to-many class=""%%RELATEDCLASS%%"" />")
        sOneToManyDefinition.AppendLine("</bag>")
        Return sOneToManyDefinition.ToString()
    End Function

    ''' <summary>
    ''' Many-to-one template using RelatedColumn as the foreign key column. When lazy, the related
    ''' object is loaded through a proxy, and otherwise it is loaded with the owner.
    ''' </summary>
    Private Shared Function ManyToOneToDefinition(ByVal LazyLoad As Boolean, ByVal AddCascade As Boolean) As String
        Dim sOneToOneDefinition As New StringBuilder("<many-to-one name=""%%NAME%%"" class=""%%RELATEDCLASS%%"" column=""%%RELATEDCOLUMN%%""")
        If LazyLoad Then
            sOneToOneDefinition.Append(" lazy=""proxy""")
        Else
            sOneToOneDefinition.Append(" lazy=""false""")
        End If

        If AddCascade Then sOneToOneDefinition.Append(" cascade=""%%CASCADE%%""")
        sOneToOneDefinition.AppendLine(" />")
        Return sOneToOneDefinition.ToString()
    End Function

    ''' <summary>
    ''' Many-to-many bag over the link table RelatedTable. The key column is the relationship's
    ''' Column and the column pointing at the related class is RelatedColumn.
    ''' </summary>
    Private Shared Function ManyToManyDefinition(ByVal Inverse As Boolean, ByVal LazyLoad As Boolean, ByVal AddCascade As Boolean) As String
        Dim sOneToManyDefinition As New StringBuilder("<bag name=""%%NAME%%"" table=""%%RELATEDTABLE%%"" ")
        If Inverse Then
            sOneToManyDefinition.Append(" inverse=""true""")
        End If

        If LazyLoad Then
            sOneToManyDefinition.Append(" lazy=""true""")
        Else
            sOneToManyDefinition.Append(" lazy=""false"" fetch=""join""")
        End If

        If AddCascade Then sOneToManyDefinition.Append(" cascade=""%%CASCADE%%""")
        sOneToManyDefinition.AppendLine(" >")
        sOneToManyDefinition.AppendLine("<key column=""%%COLUMN%%"" />")
        sOneToManyDefinition.AppendLine("<many-to-many class=""%%RELATEDCLASS%%"" column=""%%RELATEDCOLUMN%%"" />")
        sOneToManyDefinition.AppendLine("</bag>")
        Return sOneToManyDefinition.ToString()
    End Function

    ''' <summary>
    ''' Renders the type's mapping XML, adds it to the given configuration and, if BuildFactory is
    ''' set, builds a factory from the whole configuration into the caller's variable by reference.
    ''' When BuildFactory is False, the factory argument is left untouched.
    ''' </summary>
    Private Shared Sub AddClasstoConfig(ByRef HibernateSessionFactory As ISessionFactory, ByRef HibernateConfig As Cfg.Configuration, ByVal PersistentClass As Type, Optional ByVal BuildFactory As Boolean = True)
        Trace.Write("Starting AddClasstoConfig factory for class " & PersistentClass.ToString)

        Dim config = GetConfigDescription(PersistentClass)

        Dim FieldsXml As New StringBuilder("")

        If config.PKeyField IsNot Nothing Then
            ' Each fragment's placeholders are replaced right after it is appended, while it is
            ' the only text still holding them. Appending all fragments first would give every
            ' element the first field's values, since Replace acts on the whole builder.
            FieldsXml.AppendLine(IdDefinition(config.AssignedKey))
            FieldsXml.Replace("%%NAME%%", config.PKeyField.Name)
            FieldsXml.Replace("%%COLUMN%%", config.PKeyField.Column)
            ' The sequence placeholder exists only in the non-assigned id template, so this
            ' replace does nothing for assigned keys.
            FieldsXml.Replace("%%SEQUENCENAME%%", config.PKeyField.SequenceName)
        End If

        For Each field In config.Fields
            ' FieldInfo sets PropertyLength to 0 for all non-String types, so only String fields
            ' can get a length attribute.
            FieldsXml.AppendLine(FieldDefinition(field.PropertyLength > 0, field.DataType))

            FieldsXml.Replace("%%NAME%%", field.Name)
            FieldsXml.Replace("%%COLUMN%%", field.Column)
            FieldsXml.Replace("%%LENGTH%%", CStr(field.PropertyLength))
        Next

        For Each relationship In config.Relationships
            Select Case relationship.Type
                Case DAORelationships.ONE_TO_ONE
                    ' The cascade attribute is emitted only for a non-empty cascade type.
                    ' RelationshipInfo turns Nothing into "", so an unset cascade leaves the
                    ' attribute out.
                    FieldsXml.AppendLine(OneToOneDefinition(relationship.Inverse, relationship.CascadeType <> ""))
                Case DAORelationships.ONE_TO_MANY
                    FieldsXml.AppendLine(OneToManyDefinition(relationship.Inverse, relationship.Lazy, relationship.CascadeType <> ""))
                Case DAORelationships.MANY_TO_ONE
                    FieldsXml.AppendLine(ManyToOneToDefinition(relationship.Lazy, relationship.CascadeType <> ""))
                Case DAORelationships.MANY_TO_MANY
                    FieldsXml.AppendLine(ManyToManyDefinition(relationship.Inverse, relationship.Lazy, relationship.CascadeType <> ""))
            End Select
            ' Placeholders the chosen template lacks are simply not found. A relationship type
            ' outside the four cases appends nothing.
            FieldsXml.Replace("%%CASCADE%%", relationship.CascadeType)
            FieldsXml.Replace("%%NAME%%", relationship.Name)
            FieldsXml.Replace("%%COLUMN%%", relationship.Column)
            FieldsXml.Replace("%%RELATEDCLASS%%", relationship.RelatedType)
            FieldsXml.Replace("%%RELATEDCOLUMN%%", relationship.RelatedColumn)
            FieldsXml.Replace("%%RELATEDTABLE%%", relationship.RelatedTable)
        Next

        Dim MappingFile As New StringBuilder("")
        MappingFile.Append(ConfigurationDefinition())
        MappingFile.Replace("%%CLASSNAME%%", config.ClassName)
        MappingFile.Replace("%%TABLENAME%%", config.TableName)
        ' The rendered members are inserted last, after the class and table names, so placeholder
        ' names inside the member XML are never reached by those two replaces.
        MappingFile.Replace("%%CONTENT%%", FieldsXml.ToString())

        Trace.Write("NHIBERNATE MAPPING", MappingFile.ToString())

        ' The mapping only enters the configuration here, so a factory built earlier from this
        ' configuration does not see the class until it is rebuilt.
        HibernateConfig.AddXmlString(MappingFile.ToString())
        Trace.Write("Ended AddClasstoConfig factory for class " & PersistentClass.ToString)
        If BuildFactory Then HibernateSessionFactory = HibernateConfig.BuildSessionFactory()
    End Sub

    ''' <summary>
    ''' Returns the alias's cached configuration, or creates one whose dialect and driver follow the
    ''' alias's provider type, then caches it. For an unknown or unsupported provider it raises an
    ''' error event and returns Nothing without caching, so a later call tries again.
    ''' </summary>
    Private Shared Function CreateConfiguration(ByVal ConnectionStringAlias As String) As Cfg.Configuration
        ' Obtain the configuration
        Dim config As Cfg.Configuration
        If _HibernateConfigurations.ContainsKey(ConnectionStringAlias) Then
            config = _HibernateConfigurations(ConnectionStringAlias)
        Else
            Dim dbInstance = New ConnectionString.Connection(ConnectionStringAlias)
            ' An ERROR provider raises this event and then a second one in the Select below before
            ' returning Nothing.
            If dbInstance.ProviderType = ConnectionStringProvider.ProviderTypes.ERROR Then
                Events.Raise(EventTypes.ERROR, "ORMCreateConfig", "Cannot retrieve Provider Type from " & ConnectionStringAlias, EventCodes.FAILED_DB_CONNECTION, dbInstance.ProviderType)
            End If

            Dim config1 As New Cfg.Configuration
            Select Case dbInstance.ProviderType
                Case ConnectionStringProvider.ProviderTypes.MySQL
                    config1.SetProperty(Cfg.Environment.Dialect, "NHibernate.Dialect.MySQLDialect")
                    config1.SetProperty(Cfg.Environment.ConnectionDriver, "NHibernate.Driver.MySqlDataDriver")
                Case ConnectionStringProvider.ProviderTypes.Access
                    config1.SetProperty(Cfg.Environment.Dialect, "NHibernate.Dialect.MsAccess2000Dialect")
                    config1.SetProperty(Cfg.Environment.ConnectionDriver, "NHibernate.Driver.OleDbDriver")
                ' Oracle and its ODBC variant share the Oracle10g dialect and the Oracle data
                ' client driver. Setting hbm2ddl.keywords to none turns off NHibernate's keyword
                ' lookup for this configuration.
                Case ConnectionStringProvider.ProviderTypes.Oracle, ConnectionStringProvider.ProviderTypes.Oracle_ODBC
                    config1.SetProperty(Cfg.Environment.Dialect, "NHibernate.Dialect.Oracle10gDialect")
                    config1.SetProperty(Cfg.Environment.ConnectionDriver, "NHibernate.Driver.OracleDataClientDriver")
                    config1.SetProperty("hbm2ddl.keywords", "none")
                Case ConnectionStringProvider.ProviderTypes.SQLClient, ConnectionStringProvider.ProviderTypes.SQL_ODBC
                    config1.SetProperty(Cfg.Environment.Dialect, "NHibernate.Dialect.MsSql2005Dialect")
                    config1.SetProperty(Cfg.Environment.ConnectionDriver, "NHibernate.Driver.SqlClientDriver")
                Case ConnectionStringProvider.ProviderTypes.Sybase
                    config1.SetProperty(Cfg.Environment.Dialect, "NHibernate.Dialect.SybaseDialect")
                    config1.SetProperty(Cfg.Environment.ConnectionDriver, "NHibernate.Driver.SybaseClientDriver")
                Case ConnectionStringProvider.ProviderTypes.ERROR
                    Events.Raise(DrataVia.Monitoring.EventTypes.ERROR, "ORMCreateConfig", "Cannot detect provider type for " & ConnectionStringAlias, EventCodes.FAILED_DB_CONNECTION, config1)
                    Return (Nothing)
                Case Else
                    Events.Raise(DrataVia.Monitoring.EventTypes.ERROR, "ORMCreateConfig", "Unsupported provider type for " & ConnectionStringAlias & " : " & dbInstance.ProviderType.ToString, EventCodes.FAILED_DB_CONNECTION, config1)
                    Return (Nothing)
            End Select

            config1.SetProperty(Cfg.Environment.ConnectionProvider, "NHibernate.Connection.DriverConnectionProvider")
            config1.SetProperty(Cfg.Environment.ConnectionString, dbInstance.ConnectionString)
            ' The command timeout is set only when the setting holds a value above 0. With the
            ' default "0", the driver's own timeout applies.
            If CInt(Settings.GetSetting("WFFramework.DBExecute.Timeout", "0")) > 0 Then
                config1.SetProperty(Cfg.Environment.CommandTimeout, CStr(CInt(Settings.GetSetting("WFFramework.DBExecute.Timeout", "0"))))
            End If
            config1.SetProperty(Cfg.Environment.MaxFetchDepth, dbInstance.ConnectionString)
            ' Lazy loading through proxies depends on this proxy factory class.
            config1.SetProperty(Cfg.Environment.ProxyFactoryFactoryClass, "NHibernate.ByteCode.Castle.ProxyFactoryFactory, NHibernate.ByteCode.Castle")

            _HibernateConfigurations.Add(ConnectionStringAlias, config1)
            config = config1
        End If

        Return config
    End Function

    ''' <summary>
    ''' One mapped column. The constructor keeps the length only for String properties. Every other
    ''' type is stored as Integer with length 0, so that FieldDefinition emits a plain property for
    ''' it.
    ''' </summary>
    Private Class FieldInfo
        Public ReadOnly PropertyLength As Integer
        Public ReadOnly Name As String
        Public ReadOnly Column As String
        Public ReadOnly SequenceName As String
        Public ReadOnly DataType As Type

        ''' <summary>
        ''' Field without a sequence. The sequence name is passed on as "".
        ''' </summary>
        Public Sub New(ByVal parName As String, ByVal parType As String, ByVal parLenght As Integer, ByVal parColumn As String)
            Me.New(parName, parType, parLenght, parColumn, "")
        End Sub

        Public Sub New(ByVal parName As String, ByVal parType As String, ByVal parLenght As Integer, ByVal parColumn As String, ByVal parSequence As String)
            Name = parName
            If parType = "String" Then
                DataType = GetType(String)
                PropertyLength = parLenght
            Else
                DataType = GetType(Integer)
                PropertyLength = 0
            End If
            Column = parColumn
            SequenceName = parSequence
        End Sub
    End Class

    ''' <summary>
    ''' One relationship property. The constructor fixes type, cascade, related column and flags,
    ''' while Column, RelatedType and RelatedTable are filled in afterwards from optional attribute
    ''' values and default to "".
    ''' </summary>
    Private Class RelationshipInfo
        Public ReadOnly Name As String
        Public ReadOnly Type As DAORelationships
        Public ReadOnly CascadeType As String
        Public ReadOnly RelatedColumn As String
        Public ReadOnly Inverse As Boolean
        Public ReadOnly Lazy As Boolean

        Public Column As String
        Public RelatedType As String
        Public RelatedTable As String

        Public Sub New(ByVal parName As String, ByVal parType As DAORelationships, ByVal parCascadeType As String, ByVal parRelatedColumn As String, ByVal parLazy As Boolean, ByVal parInverse As Boolean)
            Name = parName
            Type = parType
            ' Storing "" instead of Nothing keeps the cascade test in AddClasstoConfig and the
            ' placeholder replace working on a string.
            If parCascadeType IsNot Nothing Then
                CascadeType = parCascadeType
            Else
                CascadeType = ""
            End If
            Inverse = parInverse
            Lazy = parLazy
            RelatedColumn = parRelatedColumn
            RelatedType = ""
            RelatedTable = ""
        End Sub
    End Class

    ''' <summary>
    ''' Everything needed to render one class mapping: the "type, assembly" class name, the table,
    ''' an optional id field with its key mode, and the plain fields and relationships in property
    ''' order.
    ''' </summary>
    Private Class ConfigDescription
        Public ReadOnly ClassName As String
        Public ReadOnly TableName As String
        Public PKeyField As FieldInfo
        Public AssignedKey As Boolean
        Public Fields As List(Of FieldInfo)
        Public Relationships As List(Of RelationshipInfo)

        Public Sub New(ByVal parClassName As String, ByVal parTableName As String)
            ClassName = parClassName
            TableName = parTableName
            ' A type without an IdField property keeps PKeyField Nothing, and its mapping then has
            ' no id element.
            AssignedKey = False
            Fields = New List(Of FieldInfo)
            Relationships = New List(Of RelationshipInfo)
        End Sub
    End Class

End Class
End Namespace
