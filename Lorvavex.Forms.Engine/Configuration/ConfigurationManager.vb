' Turns the JSON strings stored on a form's configuration object into control, execution and
' data-source objects, and writes them back to JSON. GetFieldsConfiguration is the common entry
' point: it parses the controls JSON and, for FormularioConfig inputs, appends the required hidden
' fields before most other members filter or map the result. SyncDeletedControls and
' UpdateControlsHierarchy parse the FormLayout HTML with HtmlAgilityPack, compare it with the
' parsed controls, and rewrite formInfo.Configuration only when something changed. The data-source
' members read and write their JSON with the same type-name setting, so the two sides must stay
' matched.
Imports Newtonsoft.Json
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Engine.FormsCompiler
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Management
Imports HtmlAgilityPack
Imports DrataVia.Monitoring

Namespace Configuration
''' <summary>
''' Holds no fields; every call deserializes the strings on formInfo again, so changes made to
''' returned objects are kept only when passed back through one of the Serialize methods.
''' </summary>
Public Module ConfigurationManager

    ''' <summary>
    ''' Return values:
    ''' 1- ControlAlias (field alias that has IsPrimaryKey property set to True)) | Key: IdFieldAlias, Value: Id
    ''' 2- ControlAlias (field alias that has IsUniqueIdentifier property set to True)) | Key: GUIDAlias, Value: GUID
    ''' 3- ControlAlias (field alias that has IsParentGUID property set to True)) | Key: ParentGUIDAlias, Value: ParentGUID
    ''' 4- ControlAlias (field alias that has IsUserId property set to True)) | Key: ZUserIdAlias, Value: ZUserId
    ''' </summary>
    Public Function GetKeyFieldsMapping(formInfo As IFormConfigInfo) As Dictionary(Of String, String)
        ' Each role takes the first matching control, if any. For example, a form whose IsIdField
        ' control has alias "Code" yields {"Code": "Id"}. If two roles resolved to the same alias,
        ' Dictionary.Add would throw on the repeated key.
        Dim controlsConfig As IEnumerable(Of ControlConfig) = Nothing
        Dim mapping As New Dictionary(Of String, String)

        controlsConfig = GetFieldsConfiguration(formInfo)
        ' No configuration gives an empty dictionary rather than Nothing, so callers can look keys
        ' up without a null check.
        If controlsConfig Is Nothing Then Return mapping
        '---------------------------------------------------
        Dim id As ControlConfig = controlsConfig.Where(Function(c) c.IsIdField).Select(Function(c) c).FirstOrDefault
        If id IsNot Nothing Then mapping.Add(id.Apelido, "Id")
        '---------------------------------------------------
        Dim guid As ControlConfig = controlsConfig.Where(Function(c) c.IsGUIDField).Select(Function(c) c).FirstOrDefault
        If guid IsNot Nothing Then mapping.Add(guid.Apelido, "GUID")
        '---------------------------------------------------
        Dim parentGUID As ControlConfig = controlsConfig.Where(Function(c) c.IsParentGUIDField).Select(Function(c) c).FirstOrDefault
        If parentGUID IsNot Nothing Then mapping.Add(parentGUID.Apelido, "ParentGUID")
        '---------------------------------------------------
        Dim userId As ControlConfig = controlsConfig.Where(Function(c) c.IsUserIdField).Select(Function(c) c).FirstOrDefault
        If userId IsNot Nothing Then mapping.Add(userId.Apelido, "ZUserId")
        '---------------------------------------------------
        Return mapping
    End Function
    ''' <summary>
    ''' Null or empty input gives String.Empty, which GetFieldsConfiguration later reads back as
    ''' Nothing rather than as an empty list.
    ''' </summary>
    Public Function SerializeControlsConfig(controlConfigs As IEnumerable(Of ControlConfig)) As String
        If controlConfigs?.Any Then
            Return JsonConvert.SerializeObject(controlConfigs)
        Else
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' Return a FormExecConfig obj with all the form's basic configuration
    ''' </summary>
    Public Function GetExecConfiguration(formInfo As IFormConfigInfo) As FormExecConfig
        ' Covers both a null formInfo (through ?.) and a blank ExecConfig; both return Nothing.
        If String.IsNullOrWhiteSpace(formInfo?.ExecConfig) Then
            Return Nothing
        Else
            Return JsonConvert.DeserializeObject(Of FormExecConfig)(formInfo.ExecConfig)
        End If
    End Function
    Public Function SerializeExecConfiguration(execConfig As FormExecConfig) As String
        Return JsonConvert.SerializeObject(execConfig)
    End Function
    ''' <summary>
    ''' Return a collection of ControlConfig objs with aditional In-Memory properties. 
    ''' </summary>
    ''' <param name="formInfo"></param>
    ''' <param name="dataOnly">If True, will return only 'value fields' (fields that have database associated columns)</param>    
    Public Function GetFieldsConfiguration(formInfo As IFormConfigInfo, Optional dataOnly As Boolean = False) As IEnumerable(Of ControlConfig)
        ' A blank Configuration, or a null formInfo, returns Nothing, which several callers check
        ' for explicitly.
        If String.IsNullOrWhiteSpace(formInfo?.Configuration) Then
            Return Nothing
        Else
            Dim configs As List(Of ControlConfig) = JsonConvert.DeserializeObject(Of List(Of ControlConfig))(formInfo.Configuration)
            'Check if there's any Hidden field (Necessary fields for forms execution)
            If TypeOf formInfo Is FormularioConfig Then
                ' For FormularioConfig inputs, CheckHiddenFields may append entries, so any caller
                ' that serializes this result writes those added hidden fields into the stored
                ' configuration too.
                configs = configs.ToList
                'Get Hidden fields for Forms/Datalist execution
                Call CheckHiddenFields(configs, CType(formInfo, FormularioConfig).IsWorkflowForm)
            End If
            'Return config object list
            If dataOnly Then
                ' Controls whose module FormModule cannot resolve are dropped here, because
                ' IsValueModule returns False for them.
                Return configs.Where(Function(r) IsValueModule(r.ModuleIdentifier)).Select(Function(r) r).OrderBy(Function(r) r.Order).ToArray
            Else
                ' Returned as a deferred OrderBy over the parsed list, so it is sorted again each
                ' time it is enumerated.
                Return configs.Select(Function(r) r).OrderBy(Function(r) r.Order)
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the Apelido of every control marked Sensivel, or an empty array when there is no
    ''' configuration or no such control.
    ''' </summary>
    Public Function GetSensibleFields(formInfo As IFormConfigInfo) As IEnumerable(Of String)
        Dim configs As IEnumerable(Of ControlConfig) = GetFieldsConfiguration(formInfo)
        If configs?.Any Then
            Dim sensibleFieldsList As IEnumerable(Of ControlConfig) = configs.Where(Function(f) f.Sensivel)
            If sensibleFieldsList.Select(Function(f) f).Any Then
                Return configs.Where(Function(f) f.Sensivel).Select(Function(f) f.Apelido).ToArray
            End If
        End If
        Return {}
    End Function

    ''' <summary>
    ''' Warning: can insert fields in passed configs collection
    ''' </summary>
    Private Sub CheckHiddenFields(ByRef configs As List(Of ControlConfig), isWorkflowForm As Boolean)
        'Check for MANDATORY hidden fields on Configuration
        'ID
        If configs.GetIdConfig Is Nothing Then
            ' Each hidden field is added only when its lookup finds none. The negative Order
            ' values (-10 upward) sort these fields ahead of layout controls, which
            ' UpdateControlsHierarchy numbers from 1.
            Dim idConfig As New ControlConfig With {
                .Identifier = "Hidden1p1",
                .Apelido = "Id",
                .DBType = "INT",
                .ModuleIdentifier = "C9C67ADD-F663-40D2-BE17-A3DEA83AA6A6",
                .ModuleName = "Hidden",
                .Titulo = MngGlossary.GetText("idfield"),
                .Order = -10,
                .Obrigatorio = True
            }
            ' The role flag is set as a property value, not with an initializer, so the same flag
            ' the lookups test is what marks the added field.
            idConfig.SetPropertyValue("IsPrimaryKey", True)
            configs.Add(idConfig)
        End If
        'UserID
        If configs.GetUserIdConfig Is Nothing Then
            Dim userIdConfig As New ControlConfig With {
                .Identifier = "Hidden1p2",
                .Apelido = "ZUserId",
                .DBType = "INT",
                .ModuleIdentifier = "C9C67ADD-F663-40D2-BE17-A3DEA83AA6A6",
                .ModuleName = "Hidden",
                .Titulo = MngGlossary.GetText("userid"),
                .Order = -9,
                .Obrigatorio = True
            }
            userIdConfig.SetPropertyValue("IsUserID", True)
            configs.Add(userIdConfig)
        End If
        'GUID
        If configs.GetGUIDConfig Is Nothing Then
            Dim guidConfig As New ControlConfig With {
                .Identifier = "Hidden1p3",
                .Apelido = "GUID",
                .DBType = "nVarChar",
                .DBMaxLenght = 36,
                .ModuleIdentifier = "C9C67ADD-F663-40D2-BE17-A3DEA83AA6A6",
                .ModuleName = "Hidden",
                .Titulo = MngGlossary.GetText("guidfield"),
                .Order = -8,
                .Obrigatorio = True
            }
            guidConfig.SetPropertyValue("IsUniqueIdentifier", True)
            configs.Add(guidConfig)
        End If
        'GUID
        If configs.GetGUIDConfig Is Nothing Then
            Dim guidConfig As New ControlConfig With {
                .Identifier = "Hidden1p3",
                .Apelido = "GUID",
                .DBType = "nVarChar",
                .DBMaxLenght = 36,
                .ModuleIdentifier = "C9C67ADD-F663-40D2-BE17-A3DEA83AA6A6",
                .ModuleName = "Hidden",
                .Titulo = MngGlossary.GetText("guidfield"),
                .Order = -7,
                .Obrigatorio = True
            }
            guidConfig.SetPropertyValue("IsUniqueIdentifier", True)
            configs.Add(guidConfig)
        End If
        'ParentGUID
        If configs.GetParentGUIDConfig Is Nothing Then
            Dim parentGuidConfig As New ControlConfig With {
                .Identifier = "Hidden1p4",
                .Apelido = "ParentGUID",
                .DBType = "nVarChar",
                .DBMaxLenght = 36,
                .ModuleIdentifier = "C9C67ADD-F663-40D2-BE17-A3DEA83AA6A6",
                .ModuleName = "Hidden",
                .Titulo = MngGlossary.GetText("parentid"),
                .Order = -6,
                .Obrigatorio = False
            }
            parentGuidConfig.SetPropertyValue("IsParentGUID", True)
            configs.Add(parentGuidConfig)
        End If
        ' Only workflow forms get the two extra request-id fields (Order -5 and -4).
        If isWorkflowForm Then
            'Workflow ID
            If configs.GetWorkflowIdConfig Is Nothing Then
                Dim workflowidConfig As New ControlConfig With {
                    .Identifier = "Hidden1p5",
                    .Apelido = "ZWF_RequestId",
                    .DBType = "INT",
                    .ModuleIdentifier = "C9C67ADD-F663-40D2-BE17-A3DEA83AA6A6",
                    .ModuleName = "Hidden",
                    .Titulo = MngGlossary.GetText("reqid"),
                    .Order = -5,
                    .Obrigatorio = False
                }
                workflowidConfig.SetPropertyValue("IsWorkflowId", True)
                configs.Add(workflowidConfig)
            End If
            'WorkflowSP ID
            If configs.GetWorkflowSPIdConfig Is Nothing Then
                Dim workflowSPIdConfig As New ControlConfig With {
                    .Identifier = "Hidden1p6",
                    .Apelido = "ZWF_RequestSPId",
                    .DBType = "INT",
                    .ModuleIdentifier = "C9C67ADD-F663-40D2-BE17-A3DEA83AA6A6",
                    .ModuleName = "Hidden",
                    .Titulo = MngGlossary.GetText("spid"),
                    .Order = -4,
                    .Obrigatorio = False
                }
                workflowSPIdConfig.SetPropertyValue("IsWorkflowSPId", True)
                configs.Add(workflowSPIdConfig)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Deletes any control that doesn't have a corresponding div or image on the formInfo.FormLayout HTML        
    ''' </summary>
    ''' <param name="skipControl">A control alias that should be ignored on the scan</param>
    Public Function SyncDeletedControls(ByRef formInfo As FormularioConfig, Optional skipControl As String = Nothing) As Boolean
        ' Returns True only when at least one control was removed and Configuration was rewritten.
        ' A null formInfo, no configuration, or nothing to remove all return False.
        If formInfo Is Nothing Then Return False
        '---------------------------------------------
        If String.IsNullOrWhiteSpace(skipControl) Then skipControl = String.Empty
        '---------------------------------------------
        Dim controlsConfigs As List(Of ControlConfig) = GetFieldsConfiguration(formInfo)?.ToList()
        '---------------------------------------------
        If controlsConfigs IsNot Nothing Then
            'Get all non-layout modules
            Dim layoutModuleIds As String() = FormModule.ListModules(False).Select(Function(m) m.Identifier.ToUpper).ToArray
            '---------------------------------------------
            Dim controlsToSync As New List(Of ControlConfig)
            ' A control is removed only if its module identifier is in the ListModules(False) set
            ' and its Identifier is not exactly (case-sensitively) skipControl. It is also removed
            ' when the layout has a node with its id but that node lacks the moditemid attribute.
            Dim formLayout As HtmlDocument = HTMLTools.NewAgilityEditor(True)
            '---------------------------------------------
            formLayout.LoadHtml(formInfo.FormLayout)
            For Each c As ControlConfig In controlsConfigs
                If layoutModuleIds.Contains(c.ModuleIdentifier.ToUpper) AndAlso Not skipControl.Equals(c.Identifier) Then
                    Dim layoutControl As HtmlNode = GetLayoutControl(formLayout.DocumentNode.Descendants, c.Identifier)
                    If layoutControl Is Nothing OrElse Not layoutControl.Attributes.Contains("moditemid") Then
                        controlsToSync.Add(c)
                    End If
                End If
            Next
            '---------------------------------------------
            If controlsToSync.Any Then
                ' Removal happens after the scan, because removing from controlsConfigs while
                ' iterating it in the loop above would throw.
                For Each c As ControlConfig In controlsToSync
                    controlsConfigs.Remove(c)
                Next
                ' The rewritten JSON also contains any hidden fields that GetFieldsConfiguration
                ' added and that were not removed.
                formInfo.Configuration = ConfigurationManager.SerializeControlsConfig(controlsConfigs)
                Return True
            End If
            '---------------------------------------------
        End If
        Return False
    End Function
    ''' <summary>
    ''' Matches ids after trimming and lower-casing, so "  Text1" finds id="text1". The first pass
    ''' checks the given nodes themselves; only if none match does it recurse into each node's
    ''' ChildNodes. It returns the first hit, or Nothing when no node anywhere below has the id.
    ''' </summary>
    Private Function GetLayoutControl(nodesCollection As IEnumerable(Of HtmlNode), controlId As String) As HtmlNode
        controlId = controlId.Trim.ToLower
        Dim targetNode = nodesCollection.Where(Function(n) Not String.IsNullOrWhiteSpace(n.Id) AndAlso n.Id.Trim.ToLower.Equals(controlId)).Select(Function(n) n).FirstOrDefault
        If targetNode Is Nothing Then
            For Each n In nodesCollection
                If n.ChildNodes.Any Then
                    targetNode = GetLayoutControl(n.ChildNodes, controlId)
                    If targetNode IsNot Nothing Then
                        Return targetNode
                    End If
                End If
            Next
        End If
        Return targetNode
    End Function

    ''' <summary>
    ''' Updates each control's ParentIdentifier and Order to match the layout HTML, and
    ''' re-serializes Configuration only when at least one value differs.
    ''' </summary>
    Public Sub UpdateControlsHierarchy(ByRef formInfo As FormularioConfig)
        If formInfo IsNot Nothing Then
            'Get Layout controls
            Dim configList As IEnumerable(Of ControlConfig) = ConfigurationManager.GetFieldsConfiguration(formInfo)
            If configList IsNot Nothing Then
                Dim divs As IEnumerable(Of HtmlNode)
                Dim layoutDoc As HtmlDocument = HTMLTools.NewAgilityEditor(True)
                layoutDoc.LoadHtml(formInfo.FormLayout)
                divs = layoutDoc.DocumentNode.Descendants.Where(Function(n) n.Name.ToLower.Trim = "img" AndAlso Not String.IsNullOrWhiteSpace(n.Id) AndAlso n.Attributes.Contains("moditemid"))
                '---
                Dim parentChildrenDict As New Dictionary(Of String, String)
                ' Descendants lists nodes in document order, so outer marked divs are visited
                ' before the divs nested in them. A later, inner div therefore overwrites the
                ' entry. For div A containing div B containing img C, visiting A sets B→A and C→A;
                ' visiting B then sets C→B, leaving each child mapped to its nearest enclosing
                ' marked div.
                For Each ParentNode As HtmlNode In layoutDoc.DocumentNode.Descendants.Where(Function(n) n.Name.ToLower.Trim = "div" AndAlso Not String.IsNullOrWhiteSpace(n.Id) AndAlso n.Attributes.Contains("moditemid"))
                    If ParentNode.Attributes.Contains("moditemid") Then
                        'Check if it belongs to parent 
                        For Each childNode As HtmlNode In ParentNode.Descendants.Where(Function(n) If((n.Name.ToLower.Trim = "img" OrElse n.Name.ToLower.Trim = "div") AndAlso Not String.IsNullOrWhiteSpace(n.Id), n.Attributes.Contains("moditemid"), False))
                            If parentChildrenDict.ContainsKey(childNode.Id) Then
                                parentChildrenDict(childNode.Id) = ParentNode.Id
                            Else
                                parentChildrenDict.Add(childNode.Id, ParentNode.Id)
                            End If
                        Next
                    End If
                Next
                '----------
                divs = layoutDoc.DocumentNode.Descendants.Where(Function(n) If((n.Name.ToLower.Trim = "img" OrElse n.Name.ToLower.Trim = "div") AndAlso Not String.IsNullOrWhiteSpace(n.Id), n.Attributes.Contains("moditemid"), False))
                ' Order is each marked node's position in document order, starting at 1.
                Dim controlsOrderDict As New Dictionary(Of String, Integer)
                'Check for duplicate items (TEMPORARY CODE)
                Dim orderCount As Integer = 1
                For Each c In divs
                    ' A repeated id keeps its first position and raises an error event instead.
                    If Not controlsOrderDict.ContainsKey(c.Id) Then
                        controlsOrderDict.Add(c.Id, orderCount)
                    Else
                        Events.Raise(EventTypes.Error, "LorvavexForms Editor", $"Duplicate control ID detected:{c.Id}", EventCodes.Editor_DuplicateControlId, Nothing)
                    End If
                    ' The counter advances even for a duplicate, so for ids X, Y, X, Z the orders
                    ' are X=1, Y=2, Z=4.
                    orderCount += 1
                Next
                '----------
                'Check for differences and update data if necessary
                Dim hasNewInfo As Boolean = False
                ' Controls absent from the layout, such as added hidden fields, keep their Order
                ' and lose any ParentIdentifier, because they have no entry in parentChildrenDict.
                For Each configItm In configList
                    If parentChildrenDict.ContainsKey(configItm.Identifier) Then
                        'Check for parent divs
                        If parentChildrenDict(configItm.Identifier) <> configItm.ParentIdentifier Then
                            configItm.ParentIdentifier = parentChildrenDict(configItm.Identifier)
                            hasNewInfo = True
                        End If
                    Else
                        'If the layout has no parent div for the control, clear the configured one
                        If Not String.IsNullOrWhiteSpace(configItm.ParentIdentifier) Then
                            configItm.ParentIdentifier = Nothing
                            hasNewInfo = True
                        End If
                    End If
                    '---
                    If controlsOrderDict.ContainsKey(configItm.Identifier) AndAlso configItm.Order <> controlsOrderDict(configItm.Identifier) Then
                        configItm.Order = controlsOrderDict(configItm.Identifier)
                        hasNewInfo = True
                    End If
                Next
                '----------
                If hasNewInfo Then
                    ' Sorts by the Order values just assigned, so the stored JSON follows the
                    ' layout sequence, with negative-order hidden fields first.
                    formInfo.Configuration = ConfigurationManager.SerializeControlsConfig(configList.Select(Function(c) c).OrderBy(Function(c) c.Order))
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Return a collection of DIVS' ControlConfig that aren't marked as 'hiddendiv' or 'conditional'
    ''' </summary>
    Public Function GetSelectableDIVS(formInfo As IFormConfigInfo) As IEnumerable(Of ControlConfig)
        ' Returns Nothing both when there is no configuration and when no control passes
        ' IsSelectableDIV. If every candidate is later removed as a dependency target, an empty
        ' list is returned instead.
        Dim allConfigs As IEnumerable(Of ControlConfig) = ConfigurationManager.GetFieldsConfiguration(formInfo)
        If allConfigs Is Nothing Then Return Nothing
        '-------------------------------------------------------------------------------
        Dim divConfigs As List(Of ControlConfig) = allConfigs.Where(Function(c) IsSelectableDIV(c)).Select(Function(c) c).ToList
        If divConfigs Is Nothing OrElse divConfigs.Count = 0 Then Return Nothing
        '-------------------------------------------------------------------------------
        For Each configGrp As IEnumerable(Of ControlConfig.CollectionItem) In allConfigs.Where(Function(c) c.Collection IsNot Nothing AndAlso c.Collection.Any).Select(Function(c) c.Collection)
            For Each dependency As String In configGrp.Where(Function(i) Not String.IsNullOrWhiteSpace(i.DependentItem)).Select(Function(i) i.DependentItem).Distinct
                Dim control As ControlConfig = divConfigs.Where(Function(d) d.Identifier.Equals(dependency, StringComparison.InvariantCultureIgnoreCase)).Select(Function(d) d).FirstOrDefault
                If control IsNot Nothing Then
                    divConfigs.Remove(control)
                End If
            Next
        Next
        '-------------------------------------------------------------------------------
        Return divConfigs
    End Function
    ''' <summary>
    ''' Needs the trimmed module identifier to match this value, ignoring case. VisibilityMode is
    ''' read with "DIV" as the fallback argument, and the values "hiddendiv" and "conditional" are
    ''' rejected after lower-casing and trimming.
    ''' </summary>
    Private Function IsSelectableDIV(c As ControlConfig) As Boolean
        If Not c.ModuleIdentifier.Trim.Equals("7EF7C972-91A5-49AB-82A0-B7AFD7AED5B1", StringComparison.OrdinalIgnoreCase) OrElse c.GetPropertyValue(Of String)("VisibilityMode", "DIV").ToLower.Trim.Equals("hiddendiv") OrElse c.GetPropertyValue(Of String)("VisibilityMode", "DIV").ToLower.Trim.Equals("conditional") Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns a collection of string (dsID|filename) that data sources can override during initialization.
    ''' </summary>
    Public Function ListOverridableFileNames(formInfo As IFormConfigInfo) As List(Of String)
        ' Each entry is "sourceId|fileName"; for example, source "ds1" offering "a.sql" yields
        ' "ds1|a.sql". Returns an empty list when there are no sources or none offers files.
        Dim sources As IEnumerable(Of DataSourceConfig) = GetDataSourcesConfig(formInfo)
        Dim files As New List(Of String)
        '---------------------------------------------------------------------------
        If sources IsNot Nothing AndAlso sources.Any Then
            For Each s As DataSourceConfig In sources
                Dim overrideFiles As List(Of String) = FormsDataSources.GetProvider(s.Provider).GetOverridableFileNames(s)
                If overrideFiles?.Any Then
                    For Each o As String In overrideFiles
                        files.Add($"{s.Identifier}|{o}")
                    Next
                End If
            Next
        End If
        Return files
    End Function
    ''' <summary>
    ''' Return a collection of ControlConfig of the child controls of the DIV marked by the divAlias parameter
    ''' </summary>
    ''' <param name="formInfo"></param>
    ''' <param name="divAlias"></param>
    ''' <param name="dataOnly">Returns Only non-layout controls (fields that can hold data)</param>
    ''' <returns></returns>
    Public Function GetDIVChildControls(formInfo As IFormConfigInfo, divAlias As String, dataOnly As Boolean) As IEnumerable(Of ControlConfig)
        ' Root controls, those with a blank ParentIdentifier, are always included, and the named
        ' sections' descendants are added to them. Returns an empty array when there is no
        ' configuration.
        Dim allconfigs As IEnumerable(Of ControlConfig) = ConfigurationManager.GetFieldsConfiguration(formInfo)
        Dim childrenList As New List(Of ControlConfig)
        If allconfigs Is Nothing Then Return childrenList.ToArray
        'Get root controls
        Dim rootControls As List(Of ControlConfig) = allconfigs.Where(Function(c) String.IsNullOrWhiteSpace(c.ParentIdentifier)).Select(Function(c) c).ToList
        If rootControls?.Any Then childrenList.AddRange(rootControls)
        '------------------------------
        If divAlias.Contains(";") Then
            ' A ";" in divAlias means several section aliases. Blank pieces, such as the one after
            ' a trailing ";", are skipped.
            For Each sectionAlias As String In divAlias.Split(";"c)
                If Not String.IsNullOrWhiteSpace(sectionAlias) Then
                    ' Aliases are matched after trimming and lower-casing, and only the first
                    ' control with that alias is used.
                    Dim d As ControlConfig = allconfigs.Where(Function(c) c.Apelido.ToLower.Trim.Equals(sectionAlias.ToLower.Trim)).Select(Function(c) c).FirstOrDefault
                    If d IsNot Nothing Then
                        Dim subitemList As IEnumerable(Of ControlConfig) = GetChildControls(allconfigs, d.Identifier, 1)
                        If subitemList?.Any Then
                            childrenList.AddRange(subitemList)
                        End If
                    End If
                End If
            Next
        Else
            'Get children from a DIV
            Dim sectionDIV As ControlConfig = allconfigs.Where(Function(c) c.Apelido.ToLower.Trim.Equals(divAlias.ToLower.Trim)).Select(Function(c) c).FirstOrDefault
            If sectionDIV IsNot Nothing Then
                Dim subitemList As IEnumerable(Of ControlConfig) = GetChildControls(allconfigs, sectionDIV.Identifier, 1)
                If subitemList?.Any Then
                    childrenList.AddRange(subitemList)
                End If
            End If
        End If
        '------------------------------
        If dataOnly Then
            Return childrenList.Where(Function(r) IsValueModule(r.ModuleIdentifier)).Select(Function(r) r).OrderBy(Function(r) r.Order).ToArray
        Else
            Return childrenList.Select(Function(r) r).OrderBy(Function(r) r.Order).ToArray
        End If
    End Function
    ''' <summary>
    ''' Returns children controls that have the target parent (max of 10 levels of depth)
    ''' </summary>    
    Private Function GetChildControls(controlsList As IEnumerable(Of ControlConfig), parentName As String, depthcount As Integer) As IEnumerable(Of ControlConfig)
        ' Finds direct children by ParentIdentifier, then recurses into each child whose module
        ' identifier matches the one IsSelectableDIV tests. Called with depthcount 1, it recurses
        ' while depthcount is below 10, so the call at depth 10 collects its direct children
        ' without going further, for ten levels in all.
        Dim childrenlist As List(Of ControlConfig) = controlsList.Where(Function(c) c.ParentIdentifier = parentName).Select(Function(c) c).ToList
        If depthcount < 10 Then
            ' ToArray takes a snapshot, because the loop body appends to childrenlist and
            ' enumerating it directly would throw.
            For Each s As ControlConfig In childrenlist.Where(Function(d) d.ModuleIdentifier.Equals("7EF7C972-91A5-49AB-82A0-B7AFD7AED5B1", StringComparison.OrdinalIgnoreCase)).Select(Function(d) d).ToArray
                childrenlist.AddRange(GetChildControls(controlsList, s.Identifier, depthcount + 1))
            Next
        End If
        Return childrenlist
    End Function
    ''' <summary>
    ''' A module identifier that FormModule cannot resolve counts as not holding data.
    ''' </summary>
    Private Function IsValueModule(moduleGUID As String) As Boolean
        Dim Module1 As ControlProviderBase = FormModule.GetModule(moduleGUID)
        If Module1 Is Nothing Then Return False
        Return Module1.IsDBField
    End Function

    Public Function SerializeDataSourcesConfig(dsConfigs As IEnumerable(Of DataSourceConfig)) As String
        If dsConfigs?.Any Then
            ' TypeNameHandling.Objects writes a $type entry for each object, so subclasses of
            ' DataSourceConfig come back as the same types. GetDataSourcesConfig must use the same
            ' setting to read them.
            Return JsonConvert.SerializeObject(dsConfigs, New JsonSerializerSettings With {
                .TypeNameHandling = TypeNameHandling.Objects
            })
        Else
            ' Null or empty input gives String.Empty, which GetDataSourcesConfig reads back as
            ' Nothing.
            Return String.Empty
        End If
    End Function
    ''' <param name="formInfo"></param>
    Public Function GetDataSourcesConfig(formInfo As IFormConfigInfo) As IEnumerable(Of DataSourceConfig)
        If String.IsNullOrWhiteSpace(formInfo?.DataSources) Then
            Return Nothing
        Else
            Return JsonConvert.DeserializeObject(Of List(Of DataSourceConfig))(formInfo.DataSources, New JsonSerializerSettings With {
                .TypeNameHandling = TypeNameHandling.Objects
            })
        End If
    End Function
    ''' <summary>
    ''' Keeps only sources with no FieldDependencies, and returns Nothing rather than an empty list
    ''' when none qualify or there is no data-source JSON.
    ''' </summary>
    Public Function GetGridDataSourcesConfig(formInfo As IFormConfigInfo) As IEnumerable(Of DataSourceConfig)
        If String.IsNullOrWhiteSpace(formInfo?.DataSources) Then
            Return Nothing
        Else
            Dim configs As IEnumerable(Of DataSourceConfig) = GetDataSourcesConfig(formInfo)
            If configs?.Any Then
                Dim gridSources As New List(Of DataSourceConfig)
                For Each c In configs
                    If c.FieldDependencies Is Nothing OrElse Not c.FieldDependencies.Any Then 'Grid cannot be dependent or children of another source
                        gridSources.Add(c)
                    End If
                Next
                '---------------------------------
                If gridSources?.Any Then
                    Return gridSources
                End If
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' A blank identifier or missing data-source JSON returns Nothing. Otherwise the first source
    ''' whose Identifier matches, ignoring case under the invariant culture, is returned, or Nothing
    ''' if none matches.
    ''' </summary>
    Public Function GetDataSourceConfig(formInfo As IFormConfigInfo, dsIdentifier As String) As DataSourceConfig
        If String.IsNullOrWhiteSpace(dsIdentifier) Then
            Return Nothing
        Else
            Dim sources As IEnumerable(Of DataSourceConfig) = GetDataSourcesConfig(formInfo)
            If sources Is Nothing Then
                Return Nothing
            Else
                Return sources.Where(Function(ds) ds.Identifier.Equals(dsIdentifier, StringComparison.InvariantCultureIgnoreCase)).Select(Function(ds) ds).FirstOrDefault
            End If
        End If
    End Function


End Module
End Namespace
