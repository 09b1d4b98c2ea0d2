' Connects workflow activities to the forms they show and turns saved form items into workflow
' attachments. At design time it finds the form behind an activity and rebuilds the activity's
' attachment definitions from the form's XML configuration, including one entry per child or grid
' sub-form, each with an XML schema built from the form's prototype control. At run time
' GetExecParams turns activity settings into form field values and picks the item to load.
' AttachFormFields and AttachFormContent serialize an item read through the
' fd_Get_/fd_GetByParent_ procedures into XML attachments, add upload files, snapshots and history
' entries. Child attachment aliases are built in the shape prefix_childAlias_facade both when
' definitions are rebuilt and when children are attached, so the two places must change together.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.Providers
Imports DrataVia.Objects
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Management.DataTools
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Toolbox
Imports DrataVia.SelbeRa.Toolbox.Entity
Imports DrataVia.SelbeRa.Toolbox.Entity.Attribute
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces

Public Module Tools
#Region "__ Internal Classes __"
    ''' <summary>
    ''' Read from the activity setting "itemselection" in GetExecParams: Undefined and FindItem both
    ''' take the item id from the "itemid" setting, GetCurrent reads the CodigoAutomatico of the
    ''' item's current form data, and AddNew leaves ItemId unset.
    ''' </summary>
    Public Enum FormFillType As Integer
        Undefined = -1
        GetCurrent = 0
        AddNew = 1
        FindItem = 2
    End Enum

    'information about the form configured in an activity
    Public Class ConfigInfo
        ''' <summary>
        ''' Filled only by GetConfigFromActivity; Multiplo comes from the workflow form record for
        ''' the forms module and is always False for startup and stepsheet activities.
        ''' </summary>
        Public Property FormId As Integer
        Public Property FormAlias As String
        Public Property Multiplo As Boolean
        Public Property ActivityInfo As Atividade
    End Class

    'information about data sources used a form
    Public Enum DataSourceType As Short
        ''' <summary>
        ''' Assigned in GetDataSourceDefs from the TYPE attribute of XMLDatasources.xml; Formula has
        ''' no TYPE of its own and is chosen for a WEBSERVICE whose URL matches GetFormulaURL.
        ''' </summary>
        Procedure = 1
        WebService = 2
        Rest = 3
        Webform = 4
        XML = 5
        Formula = 6
    End Enum

    ''' <summary>
    ''' Name holds display text that GetDataSourceDefs rewrites per type, Description holds glossary
    ''' text; GetDataSourceDefs never sets Config.
    ''' </summary>
    Public Class DataSourceDef
        Public Property Type As DataSourceType
        Public Property Name As String
        Public Property Description As String
        Public Property Config As String
    End Class
#End Region


#Region "__ Public Methods __"
#Region "__ Forms definition __"
    'get the list of activities responsible for showing forms
    Public Function ListFormActivities(processId As Integer) As IEnumerable(Of Atividade)
        ' Module ids are resolved from their GUIDs on every call; the trailing comments name the
        ' startup, forms and stepsheet modules, the only ones whose activities are returned.
        Dim allowedModules As New List(Of Integer) From {
            DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("A3A3FE21-4268-4814-B2B1-AFEB23FC4B61").Id, 'startup
            DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("3AAA48DC-9426-4270-9B3B-407C8C094769").Id, 'forms
            DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("CCD110AE-A4B9-4974-B4EC-F446A296BE28").Id 'stepsheet
        }

        ' The whole activity list of the process is fetched with empty filters and filtered in
        ' memory; ToArray gives callers a fixed snapshot instead of a deferred query that would
        ' repeat the list call on each enumeration.
        Return (From activity In DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(processId, "", "", Nothing)
                Where allowedModules.Contains(activity.ModuloId)
                Select activity
                ).ToArray()
    End Function

    'get the configuration from the activity
    Public Function GetConfigFromActivity(atividade As Atividade) As ConfigInfo

        ' A missing activity returns Nothing, and so does an activity of any other module through
        ' Case Else, so callers must check the result.
        If atividade Is Nothing Then Return Nothing
        Dim config As ConfigInfo

        ' The Case values are run-time calls, evaluated in order until one matches, so each module
        ' lookup may run on every call.
        Select Case atividade.ModuloId
            Case DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("3AAA48DC-9426-4270-9B3B-407C8C094769").Id 'forms

                ' For the forms module the form is reached in two steps: the workflow form record
                ' keyed by activity id gives the alias and the Multiplo flag, and the alias then
                ' gives the form definition and its id.
                Dim formData = (New DLFormularioWorkFlow).GetInfo(atividade.Id, CurrentUserId())
                Dim formInfo = (New DLFormulario).GetInfo_Apelido(formData.Apelido, CurrentUserId())

                config = New ConfigInfo With {
                    .FormId = formInfo.Id,
                    .ActivityInfo = atividade,
                    .FormAlias = formInfo.Apelido,
                    .Multiplo = formData.Multiplo
                }


            Case DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("A3A3FE21-4268-4814-B2B1-AFEB23FC4B61").Id, 'startup
                 DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("CCD110AE-A4B9-4974-B4EC-F446A296BE28").Id 'stepsheet

                ' Startup and stepsheet activities keep the form id directly in their "formid"
                ' setting; when it is absent, 0 is passed to GetFormConfig unchanged.
                Dim formInfo = GetFormConfig(atividade.LeConfiguracao(Of Integer)("formid", 0))

                config = New ConfigInfo With {
                    .FormId = formInfo.Id,
                    .ActivityInfo = atividade,
                    .FormAlias = formInfo.Apelido,
                    .Multiplo = False
                }

            Case Else
                config = Nothing

        End Select

        Return config
    End Function

    ''' <summary>
    ''' Creates the workflow form record that links an activity to a form: the alias is copied from
    ''' the form definition, Multiplo starts at 0, the data starts as an empty DADOS element, and
    ''' the DIV lists and access list are stored as given. Nothing here checks for an existing
    ''' record, so each call adds one.
    ''' </summary>
    Friend Sub CriaInformacoesForm(formId As Integer, activityId As Integer, Optional accessList As String = "", Optional visibleDIVs As String = "", Optional editableDIVs As String = "")
        Dim dlSection = New DLFormularioWorkFlow
        Dim configInfoSection = New confFormularioWorkFlow

        Dim dlForm = New DLFormulario
        Dim configInfoForm = New confFormulario

        ' The empty confFormulario created above is replaced by this lookup result.
        configInfoForm = dlForm.GetInfo_FormID(formId, CurrentUserId())

        configInfoSection.AtividadeId = activityId
        configInfoSection.Apelido = configInfoForm.Apelido
        configInfoSection.ListaAcessoAnexo = accessList
        configInfoSection.Multiplo = 0
        configInfoSection.Dados = "<DADOS></DADOS>"

        configInfoSection.DIV = visibleDIVs
        configInfoSection.DIVEdit = editableDIVs

        dlSection.Add(configInfoSection, CurrentUserId())
    End Sub

    'create the attachment entries for the form fields
    Public Sub AtualizaAnexosAtividade(basePage As Page, objconfFormulario As confFormulario, activityInfo As Atividade, Optional multiplo As Boolean = False)
        ' Rebuilds the activity's attachment definitions: entry 0 always describes the main form,
        ' and one entry per child or grid component with a facade form follows it. Matching
        ' entries are reused and refreshed, missing ones are added, and saved entries no longer
        ' referenced are dropped before the activity is saved through Atividade.Update.
        Dim anexos As List(Of AtividadeAnexo) = Nothing

        ' Without existing attachments a blank AtividadeAnexo becomes entry 0; otherwise the first
        ' existing entry is reused for the main form and keeps its Id.
        If activityInfo.Anexos IsNot Nothing AndAlso activityInfo.Anexos.Any() Then
            anexos = activityInfo.Anexos.ToList()
        Else
            anexos = New List(Of AtividadeAnexo)
            Dim anexo = New AtividadeAnexo
            anexos.Add(anexo)
        End If

        anexos(0).Atividade = activityInfo           'this is required to the gridview
        ' Every field of entry 0 is overwritten on each call; FormatoAnexo gets the XML schema
        ' string built from the main form's prototype.
        anexos(0).FormatoAnexo = GetFormatoAnexo(basePage, objconfFormulario)
        anexos(0).TipoAnexo = TipoAnexo.FORMDATA
        anexos(0).TipoAnexoNum = TipoAnexo.FORMDATA

        ' Multiple forms get an empty alias and a name prefixed with the activity id, e.g.
        ' activity 42 with title "Order" gives "[42] Order"; single forms use the form alias as
        ' the attachment alias.
        If multiplo Then
            anexos(0).Nome = String.Format("[{0}] {1}", activityInfo.Id, objconfFormulario.Titulo)
            anexos(0).AliasAnexo = String.Empty
        Else
            Dim idInstance = objconfFormulario.Apelido
            anexos(0).Nome = objconfFormulario.Titulo
            anexos(0).AliasAnexo = objconfFormulario.Apelido
        End If

        'define all paths to avoid coleting unused attachment definitions
        'at this point in time we are again inicializing the list
        Dim elementsUsed As New List(Of Integer)
        ' Index 0 is marked used up front, and the cleanup loop below also stops at index 1, so
        ' the main entry is never removed.
        elementsUsed.Add(0)

        Dim replicatedElementsAlias As String = objconfFormulario.Apelido
        Dim elementPath As String

        If multiplo Then
            ' For multiple forms child aliases are prefixed with alias_activityId, e.g.
            ' "ORDER_42", so the children of different activities on the same form get different
            ' aliases.
            elementPath = String.Format("{0}_{1}", replicatedElementsAlias, activityInfo.Id)
        Else
            elementPath = String.Format("{0}", replicatedElementsAlias)
        End If

        'iterates all atachments associated with child or grid components
        '1. try loading the current section XML definition (if available)
        '2. check if the xml has MLC or GW definitions
        '3. verify if there are items to process

        If Not String.IsNullOrWhiteSpace(elementPath) Then
            ' The configuration is loaded by form alias; only the first Objetos node under the
            ' root element is examined.
            Dim formXmlDocument As System.Xml.XmlDocument = DrataVia.SelbeRa.Management.Tools.FormConfiguration.GetXmlConfig(replicatedElementsAlias)
            If formXmlDocument IsNot Nothing Then
                Dim lstChilds As System.Xml.XmlNodeList = formXmlDocument.SelectNodes("*/Objetos")

                If lstChilds IsNot Nothing AndAlso lstChilds.Count > 0 Then
                    For Each objAttrib As System.Xml.XmlNode In lstChilds(0).ChildNodes
                        'we are only processing Childs and Grids
                        If objAttrib.Name.ToUpper.Contains("CHILD") OrElse objAttrib.Name.ToUpper.Contains("FORMGRID") Then
                            'and only if the underlying FORM is available
                            If objAttrib.Item("Facade") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(objAttrib.Item("Facade").InnerText) Then
                                ' For example elementPath "ORDER", child Apelido "Lines" and
                                ' Facade "ORDERLINE" give "ORDER_Lines_ORDERLINE"; the comparison
                                ' below ignores case.
                                Dim attachAlias As String = String.Format("{0}_{1}_{2}", elementPath, objAttrib.Item("Apelido").InnerText, objAttrib.Item("Facade").InnerText)

                                Dim foundIt As Boolean = False
                                Dim formInfo As SelbeRa.Structs.ValueObjects.Formulario = Nothing

                                ' Every entry is scanned, entry 0 included, so duplicate aliases
                                ' are all marked used and all get a refreshed format.
                                For i = 0 To anexos.Count - 1
                                    If anexos(i).AliasAnexo.Equals(attachAlias, StringComparison.InvariantCultureIgnoreCase) Then
                                        ' When the facade form is not found or has Id 0, the
                                        ' matched entry keeps its old format but is still marked
                                        ' used.
                                        formInfo = ORMForm.GetInfobyAlias(objAttrib.Item("Facade").InnerText)
                                        If formInfo IsNot Nothing AndAlso formInfo.Id > 0 Then
                                            anexos(i).FormatoAnexo = GetFormatoAnexo(basePage, formInfo, anexos(i).AliasAnexo)
                                        End If
                                        elementsUsed.Add(i)
                                        foundIt = True
                                    End If
                                Next

                                ' A new child entry is added only when its facade form exists; new
                                ' entries have Id 0, which keeps them through the cleanup loop.
                                If Not foundIt Then
                                    Dim anexo = New AtividadeAnexo
                                    anexo.AliasAnexo = attachAlias
                                    anexo.Atividade = activityInfo
                                    ' Name is parentAlias-childAlias, e.g. "ORDER-Lines"; in
                                    ' multiple mode the cleanup loop then prefixes it with the
                                    ' activity id.
                                    anexo.Nome = String.Format("{0}-{1}", objconfFormulario.Apelido, objAttrib.Item("Apelido").InnerText)
                                    anexo.TipoAnexo = TipoAnexo.FORMDATA
                                    anexo.TipoAnexoNum = TipoAnexo.FORMDATA

                                    formInfo = ORMForm.GetInfobyAlias(objAttrib.Item("Facade").InnerText)
                                    If formInfo IsNot Nothing AndAlso formInfo.Id > 0 Then
                                        anexo.FormatoAnexo = GetFormatoAnexo(basePage, formInfo, anexo.AliasAnexo)
                                        anexos.Add(anexo)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If

        ' Runs backwards so RemoveAt does not shift the indices still to be visited, which keeps
        ' the indices in elementsUsed valid. Only saved entries (Id not 0) that were not matched
        ' are removed.
        For i = anexos.Count - 1 To 1 Step -1
            If anexos(i).Id <> 0 AndAlso Not elementsUsed.Contains(i) Then
                'this element is no longer managed
                anexos.RemoveAt(i)
            ElseIf multiplo AndAlso Not anexos.Item(i).Nome.StartsWith(String.Format("[{0}]", activityInfo.Id)) Then
                ' The prefix is added once, checked with StartsWith, e.g. "ORDER-Lines" for
                ' activity 42 becomes "[42] ORDER-Lines".
                anexos.Item(i).Nome = String.Format("[{0}] {1}", activityInfo.Id, anexos.Item(i).Nome)
            End If
        Next

        ' The activity takes the rebuilt list and the name of its main entry before the whole
        ' activity is saved.
        activityInfo.Anexos = anexos.ToArray()
        activityInfo.Nome = anexos.ElementAt(0).Nome
        DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(activityInfo)

    End Sub

    Public Sub PropagateAttachmentDefinitions(processId As Integer)
    End Sub

    ''' <summary>
    ''' The four public overloads differ only in loading the prototype through a Page or a
    ''' UserControl and in the root element name: Nothing falls back to the form alias. With no
    ''' declared return type they return the string as Object.
    ''' </summary>
    Public Function GetFormatoAnexo(basePage As Page, objconfFormulario As confFormulario)
        Return GetFormatoAnexo(
            objconfFormulario.Id,
            objconfFormulario.PortalID,
            objconfFormulario.AreaID,
            objconfFormulario.Apelido,
            Nothing,
            Nothing,
            basePage
        )
    End Function

    ''' <summary>
    ''' Used for child and grid forms, where the root element is the attachment alias, e.g.
    ''' "ORDER_Lines_ORDERLINE".
    ''' </summary>
    Public Function GetFormatoAnexo(basePage As Page, subFormInfo As ValueObjects.Formulario, rootXmlElement As String)
        Return GetFormatoAnexo(
            subFormInfo.Id,
            subFormInfo.PortalId,
            subFormInfo.AreaId,
            subFormInfo.Apelido,
            rootXmlElement,
            Nothing,
            basePage
        )
    End Function

    Public Function GetFormatoAnexo(baseControl As UserControl, objconfFormulario As confFormulario)
        Return GetFormatoAnexo(
            objconfFormulario.Id,
            objconfFormulario.PortalID,
            objconfFormulario.AreaID,
            objconfFormulario.Apelido,
            Nothing,
            baseControl,
            Nothing
        )
    End Function

    ''' <summary>
    ''' The UserControl variant for sub-forms; the control's LoadControl resolves the prototype
    ''' path.
    ''' </summary>
    Public Function GetFormatoAnexo(baseControl As UserControl, subFormInfo As ValueObjects.Formulario, rootXmlElement As String)
        Return GetFormatoAnexo(
            subFormInfo.Id,
            subFormInfo.PortalId,
            subFormInfo.AreaId,
            subFormInfo.Apelido,
            rootXmlElement,
            baseControl,
            Nothing
        )
    End Function

    ''' <summary>
    ''' Builds an XML schema of a form: a root element named rootXmlElement or the form alias, with
    ''' a release attribute, and one child per property of the form's value object holding its
    ''' scalar type, primary-key flag, source path and control type. The value object comes from
    ''' loading the form's ProtoType.ascx and calling CloneValueObject late-bound, so basePage must
    ''' be set whenever baseControl is Nothing.
    ''' </summary>
    Private Function GetFormatoAnexo(formid As Integer, portalId As Integer, areaId As Integer, formAlias As String, Optional rootXmlElement As String = Nothing, Optional baseControl As UserControl = Nothing, Optional basePage As Page = Nothing) As String
        Dim objForm As Object
        Dim objXmldocument As New System.Xml.XmlDocument
        Dim escalarType As String = String.Empty

        ' The control path is the form directory from GetPathName (last argument False) plus the
        ' alias and "ProtoType.ascx", e.g. "ORDERProtoType.ascx".
        Dim viewerControlPath = Ferramentas.Diretorios.GetPathName(portalId, areaId, formid, CurrentUserId(), False) & formAlias + "ProtoType.ascx"
        Dim nameOfTheElement As String = rootXmlElement

        If String.IsNullOrWhiteSpace(rootXmlElement) Then
            nameOfTheElement = formAlias
        End If

        Dim objXMLRow As System.Xml.XmlElement = objXmldocument.CreateElement(nameOfTheElement)
        objXMLRow.Attributes.Append(objXmldocument.CreateAttribute("release"))
        objXMLRow.Attributes("release").Value = "201801"
        objXmldocument.AppendChild(objXMLRow)

        Dim objXmlConfig As New System.Xml.XmlDocument
        ' XmlConfig.xml comes from the directory returned with the flag True and lists the form's
        ' controls; Load throws when the file is missing.
        objXmlConfig.Load(Ferramentas.Diretorios.GetPathName(portalId, areaId, formid, CurrentUserId(), True) & "XmlConfig.xml")

        If baseControl IsNot Nothing Then
            objForm = CObj(baseControl.LoadControl(viewerControlPath)).CloneValueObject
        Else
            objForm = CObj(basePage.LoadControl(viewerControlPath)).CloneValueObject
        End If

        For Each pi As PropertyInfo In objForm.GetType.GetProperties()
            Dim escalarControl As String = String.Empty
            ' The control list is selected again for each property; the control whose Apelido
            ' equals the property name, ignoring case, is taken, the first one if several match.
            Dim controlType As System.Xml.XmlNodeList = objXmlConfig.SelectSingleNode("//Objetos").ChildNodes
            Dim control As System.Xml.XmlNode = Nothing
            control = (From n As Object In controlType
                       Where CStr(n.Item("Apelido").InnerText).Equals(pi.Name, StringComparison.InvariantCultureIgnoreCase)
                       Select n).FirstOrDefault
            ' Only controls whose element name starts with UPLOAD are marked FILEUPLOAD; every
            ' other property gets an empty controltype.
            If (control IsNot Nothing AndAlso control.Name.ToUpper.StartsWith("UPLOAD")) Then
                escalarControl = "FILEUPLOAD"
            End If

            '(A = alpha, N = numeric, D = date)
            If pi.Name.ToUpper.Equals("PARENTGUID") Then
                ' ParentGUID is always alpha, whatever its property type.
                escalarType = "A"
            Else
                ' Booleans count as numeric, while strings, Guids and any other type fall to
                ' alpha; e.g. Int32 gives "N", DateTime "D", String "A".
                Select Case Type.GetTypeCode(pi.PropertyType)
                    Case TypeCode.DateTime
                        escalarType = "D"
                    Case TypeCode.Double, TypeCode.Boolean, TypeCode.Decimal, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.UInt16, TypeCode.UInt32, TypeCode.UInt64
                        escalarType = "N"
                    Case Else
                        escalarType = "A"
                End Select
            End If

            ' Each property becomes a child of the root, found again through the indexer by its
            ' name to add the attributes.
            objXmldocument(nameOfTheElement).AppendChild(objXmldocument.CreateElement(pi.Name))
            objXmldocument(nameOfTheElement)(pi.Name).Attributes.Append(objXmldocument.CreateAttribute("type"))
            objXmldocument(nameOfTheElement)(pi.Name).Attributes("type").Value = escalarType

            ' A property carrying the IsPK attribute, inherited ones included, is flagged pkey
            ' "1".
            Dim isPrimaryKey As Boolean = pi.GetCustomAttributes(GetType(IsPK), True).Length > 0
            objXmldocument(nameOfTheElement)(pi.Name).Attributes.Append(objXmldocument.CreateAttribute("pkey"))
            objXmldocument(nameOfTheElement)(pi.Name).Attributes("pkey").Value = IIf(isPrimaryKey, "1", "0")

            objXmldocument(nameOfTheElement)(pi.Name).Attributes.Append(objXmldocument.CreateAttribute("sourcepath"))
            ' For root "ORDER" and property "Total" the source path is "ORDER/Item/@Total".
            objXmldocument(nameOfTheElement)(pi.Name).Attributes("sourcepath").Value = nameOfTheElement & "/Item/@" & pi.Name

            objXmldocument(nameOfTheElement)(pi.Name).Attributes.Append(objXmldocument.CreateAttribute("controltype"))
            objXmldocument(nameOfTheElement)(pi.Name).Attributes("controltype").Value = escalarControl
        Next

        ' No XML declaration was added, so OuterXml returns only the root element.
        Return objXmldocument.OuterXml
    End Function
#End Region

#Region "__ Configuration helper methods __"
    Public Function GetFormConfig(formId As Integer) As confFormulario
        'return info for the public forms
        Dim dlForm = New DLFormulario
        ' Looks the form up by id under the current user.
        Return dlForm.GetInfo_FormID(formId, CurrentUserId())
    End Function

    Public Function GetFormConfig(formAlias As String) As confFormulario
        ' Numeric strings are taken as form ids, so "15" looks up form 15 and never a form whose
        ' alias is "15".
        If IsNumeric(formAlias) Then
            Return GetFormConfig(CInt(formAlias))
        Else
            'return info for the public forms
            Dim dlForm = New DLFormulario
            Return dlForm.GetInfo_Apelido(formAlias, CurrentUserId())
        End If
    End Function

    ''' <summary>
    ''' Returns the workflow form record of the activity; the parameter has no type, so any value is
    ''' passed on to GetInfo as given.
    ''' </summary>
    Public Function GetFormWorkflowConfig(activityId) As confFormularioWorkFlow
        Dim dlSection = New DLFormularioWorkFlow
        Dim configInfoSection = New confFormularioWorkFlow
        Return dlSection.GetInfo(activityId, CurrentUserId())
    End Function

    ''' <summary>
    ''' Builds the FormExecParams that run a form from a workflow item: ids from the item parameters
    ''' and the activity, the current user, field values taken from activity settings and resolved
    ''' through dynamic fields, and the ItemId chosen by the itemselection setting. With
    ''' preserveEMPTY the %%EMPTY%% marker is kept instead of being resolved.
    ''' </summary>
    Public Function GetExecParams(baseControl As UserControl, itemParams As ItemParametro, preserveEMPTY As Boolean) As FormExecParams
        'use a page to load the prototype when no control is available
        Dim templateLoader As TemplateControl = If(baseControl, New Page())

        'get the activity information
        Dim activityInfo = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(itemParams.AtividadeId)

        'load the basic data to the params class
        Dim myParams As New FormExecParams With {
            .FormId = activityInfo.LeConfiguracao(Of Integer)("formid", 0),
            .ActivityId = itemParams.AtividadeId,
            .ItemWorkflowId = itemParams.ItemProcesso.Item.Id,
            .ProcessId = itemParams.ItemProcesso.ProcessoId,
            .SubprocessId = itemParams.SubProcessId,
            .ItemProcessoId = itemParams.ItemProcesso.Id
        }

        ' EtapaItemId is set only when the item is at a stage; otherwise it keeps its default.
        If itemParams.EtapaItem IsNot Nothing Then
            myParams.EtapaItemId = itemParams.EtapaItem.Id
        End If

        ' Without a current user, UserName and UserId keep their defaults.
        If DrataVia.ValdaRex.Management.Settings.CurrentUser Is Nothing = False Then
            myParams.UserName = DrataVia.ValdaRex.Management.Settings.CurrentUser.FullName
            myParams.UserId = DrataVia.ValdaRex.Management.Settings.CurrentUser.Id
        End If

        'load and process the params
        Dim formInfo = GetFormConfig(myParams.FormId)
        ' Same prototype path as in GetFormatoAnexo, here built from the activity's formid.
        Dim basePath = Ferramentas.Diretorios.GetPathName(formInfo.PortalID, formInfo.AreaID, myParams.FormId, CurrentUserId(), False) & formInfo.Apelido + "ProtoType.ascx"
        Dim fillType As FormFillType

        'protect items loaded on post-backs
        If HttpContext.Current IsNot Nothing Then
            ' Field values are built only inside a web request; outside one Params is never
            ' assigned here, and only the ids and the ItemId are set.
            Dim formPrototype = CObj(templateLoader.LoadControl(basePath)).CloneValueObject()

            'get the list of fields that should be evaluated as text
            Dim fieldsFiles = GetFileFields(formPrototype)

            ' GUID and CodigoAutomatico are left out by exact, case-sensitive name.
            Dim processedFields = From p As PropertyInfo In formPrototype.GetType.GetProperties
                                  Where Not p.Name.Equals("GUID") AndAlso Not p.Name.Equals("CodigoAutomatico")
                                  Select p

            Dim myFieldList As New Dictionary(Of String, String)

            For Each fld In processedFields

                Dim paramValue As String
                ' Each field's value comes from the activity setting named after the property.
                paramValue = activityInfo.LeConfiguracao(Of String)(fld.Name, String.Empty)

                ' An upload field with no value of its own reads the settings NAME-BASE64 and
                ' NAME-FILENAME instead; e.g. field "Photo" reads "Photo-BASE64" and
                ' "Photo-FILENAME", and each is added only if it resolves to non-blank text, so it
                ' may get no entry at all.
                If String.IsNullOrWhiteSpace(paramValue) AndAlso fieldsFiles.Contains(fld.Name) Then
                    'field with a file attachment

                    TryAppendField(
                        $"{fld.Name}-BASE64",
                        activityInfo,
                        itemParams,
                        myFieldList
                    )

                    TryAppendField(
                        $"{fld.Name}-FILENAME",
                        activityInfo,
                        itemParams,
                        myFieldList
                    )

                ElseIf Not String.IsNullOrWhiteSpace(paramValue) Then
                    'standard field

                    'verify if there is a specific preserve EMPTY state
                    If preserveEMPTY AndAlso paramValue.Equals("%%EMPTY%%", StringComparison.InvariantCultureIgnoreCase) Then
                        ' The marker comparison ignores case, but the stored marker is always
                        ' upper-case.
                        myFieldList.Add(fld.Name, "%%EMPTY%%")
                    Else
                        myFieldList.Add(fld.Name, GetExecValue(paramValue, itemParams))
                    End If

                Else
                    ' Non-upload fields without a setting get %%SKIP%%, so every such field still
                    ' gets a key.
                    myFieldList.Add(fld.Name, "%%SKIP%%")

                End If
            Next
            'prepare the field values for execution
            myParams.Params = myFieldList
        End If

        'define the object to search
        fillType = activityInfo.LeConfiguracao(Of FormFillType)("itemselection", FormFillType.Undefined)
        ' Undefined is handled like FindItem: the "itemid" setting is resolved through dynamic
        ' fields and used only if the result is numeric, e.g. an expression resolving to "17" sets
        ' ItemId 17. AddNew sets no ItemId.
        If fillType = FormFillType.Undefined OrElse fillType = FormFillType.FindItem Then
            Dim lookUpCode As String = activityInfo.LeConfiguracao(Of String)("itemid", String.Empty)
            If Not String.IsNullOrWhiteSpace(lookUpCode) Then
                lookUpCode = DrataVia.WFWorkflow.Services.Tools.TrataCamposDinamicos(lookUpCode, itemParams)
                'in this case we expect NUMBER here
                If IsNumeric(lookUpCode) Then
                    myParams.ItemId = CInt(lookUpCode)
                End If
            End If
        ElseIf fillType = FormFillType.GetCurrent Then
            ' Builds a dynamic-field expression from the form alias, e.g. alias "Order" gives
            ' "%%[order]ORDER/Item/@CodigoAutomatico%%", which reads the code of the item's
            ' current form data.
            Dim lookUpCode As String = $"%%[{formInfo.Apelido.ToLower()}]{formInfo.Apelido.ToUpper()}/Item/@CodigoAutomatico%%"
            lookUpCode = DrataVia.WFWorkflow.Services.Tools.TrataCamposDinamicos(lookUpCode, itemParams)

            'in this case we expect NUMBER here
            If IsNumeric(lookUpCode) Then
                myParams.ItemId = CInt(lookUpCode)
            End If
        End If

        Return myParams
    End Function

    Private Sub TryAppendField(fieldName As String, activityInfo As Atividade, itemParams As ItemParametro, myParams As Dictionary(Of String, String))
        ' Reads an optional setting, resolves it like any other field and adds it only when the
        ' result is non-blank; a blank setting adds nothing.
        Dim paramValue As String = activityInfo.LeConfiguracao(Of String)(fieldName, String.Empty)

        If Not String.IsNullOrWhiteSpace(paramValue) Then
            Dim localValue As String = GetExecValue(paramValue, itemParams)

            'if in this stage the field file attachment is not available, then leave it out
            If Not String.IsNullOrWhiteSpace(localValue) Then
                myParams.Add(fieldName, localValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resolves a value in two stages: TrataCamposDinamicos substitutes item variables, then
    ''' ReplaceContextValues runs only if "%#" is still present. A failure in the second stage is
    ''' logged as a warning, and the value from the first stage is returned.
    ''' </summary>
    Private Function GetExecValue(baseValue As String, itemParams As ItemParametro) As String
        Dim retval As String

        'AND then replace the values with existing variables
        retval = DrataVia.WFWorkflow.Services.Tools.TrataCamposDinamicos(baseValue, itemParams)

        'AND together check if there are any %# variables that can then be applied to the form... like a direct shot into the brain
        If Not String.IsNullOrWhiteSpace(retval) AndAlso retval.Contains("%#") Then
            Try
                retval = ContextManagement.ContextManager.ReplaceContextValues(retval)
            Catch ex As Exception
                Events.Raise(EventTypes.warning, "FormsWorkflow.GetExecParams", ex.ToString(), EventCodes.generic, Nothing)
            End Try
        End If

        Return retval
    End Function
#End Region

#Region "__ Get Form data __"
    ''' <summary>
    ''' Collects the names of properties whose first ControlType attribute has the value "upload" in
    ''' any case; further ControlType attributes on a property are not checked.
    ''' </summary>
    Public Function GetFileFields(objVO As ValueObject) As IEnumerable(Of String)
        Dim fieldList As New List(Of String)
        For Each pi As PropertyInfo In objVO.GetType.GetProperties()
            Dim customTypes = pi.GetCustomAttributes(GetType(ControlType), True)
            If customTypes IsNot Nothing AndAlso customTypes.Length > 0 Then
                Dim customType As DrataVia.SelbeRa.Toolbox.Entity.Attribute.ControlType = customTypes(0)
                If customType.ControlType IsNot Nothing AndAlso customType.ControlType.Equals("upload", StringComparison.InvariantCultureIgnoreCase) Then
                    fieldList.Add(pi.Name)
                End If
            End If
        Next

        Return fieldList
    End Function

    ''' <summary>
    ''' Stores a saved form item as an attachment of the workflow item: a FORMDATA record with the
    ''' item's XML, optionally an XML record pointing to AttachedFormData.ashx, then a PDF or HTML
    ''' snapshot of FormsViewer.aspx whose file name goes on the last record created, and finally a
    ''' history entry. Needs HttpContext.Current, because the viewer URL is built from the current
    ''' request's server name.
    ''' </summary>
    Public Sub AttachFormFields(exParams As FormExecParams, messageFormatter As String, moduleGUID As String, includeFileAttachment As Boolean, Optional allowPdf As Boolean = False)
        'ler configuração
        Dim formData = GetFormConfig(exParams.FormId)
        Dim sectionData = GetFormWorkflowConfig(exParams.ActivityId)
        ' With the activity's "updateparent" setting the attachment goes to the parent process
        ' instead of the subprocess.
        Dim updateParent As Boolean = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(exParams.ActivityId).LeConfiguracao("updateparent", False)

        Dim aliasAnexo = String.Empty
        ' Multiple sections get an empty alias, as their attachment definitions in
        ' AtualizaAnexosAtividade do; the same alias starts the snapshot file names.
        If Not sectionData.Multiplo Then aliasAnexo = formData.Apelido

        ' The item's XML from GetFormAttachment is HtmlDecoded before it is stored as Content.
        Dim formContent = GetFormAttachment(exParams.FormId, exParams.ItemId)

        Dim moduleInfo = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo(moduleGUID)
        Dim etapaitemInfo = DrataVia.WFWorkflow.Services.ItemProcesso.EtapaItem.GetInfo(exParams.EtapaItemId, Nothing)

        'gravar como anexo do item
        Dim anexoInfo As New AnexoItem() With {
            .Content = HttpUtility.HtmlDecode(formContent),
            .AliasAtiv = aliasAnexo,
            .AtividadeId = exParams.ActivityId,
            .Ativo = True,
            .Descricao = String.Format(MngGlossary.GetText("forminfo"), formData.Titulo, If(DrataVia.ValdaRex.Management.Settings.CurrentUser?.FullName, "{Lorvavex service}")),
            .Inclusao = Now(),
            .Item = DrataVia.WFWorkflow.Services.ItemWorkflow.GetInfo(exParams.ItemWorkflowId, New List(Of String)),
            .ListaAcesso = IIf(sectionData.ListaAcessoAnexo Is Nothing, String.Empty, sectionData.ListaAcessoAnexo),
            .Modulo = moduleInfo.Titulo,
            .Nome = formData.Titulo,
            .NomeArquivo = String.Empty,
            .ProcessoId = exParams.ProcessId,
            .TipoAnexo = TipoAnexo.FORMDATA,
            .UserId = CurrentUserId()
        }

        'ensure that the attachment indeed belongs to the parent process
        If updateParent Then
            anexoInfo.SubProcessId = 0
        Else
            anexoInfo.SubProcessId = exParams.SubprocessId
        End If

        'verify if there is a current running stage
        anexoInfo.EtapaId = etapaitemInfo.EtapaId

        ' Create returns the id of the new record, which the snapshot URL and file names use.
        anexoInfo.Id = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(anexoInfo)

        If includeFileAttachment Then
            ' The same object is reused for a second record: resetting Id to 0 makes Create insert
            ' a new row, with empty content, type XML and a file name pointing at the handler with
            ' the encoded activity id. From here on anexoInfo is that second record.
            anexoInfo.Id = 0
            anexoInfo.Content = String.Empty
            anexoInfo.NomeArquivo = $"AttachedFormData.ashx?ATTID={Library.Encryption.EncNumber(exParams.ActivityId)}"
            anexoInfo.TipoAnexo = TipoAnexo.XML
            anexoInfo.Id = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(anexoInfo)
        End If

        Dim xmlStr As New System.Xml.XmlDocument
        ' LoadXml throws when the stored content is not well-formed XML.
        xmlStr.LoadXml(formContent)

        'gerar o snapshot do form como anexo, seja PDF ou HTML
        If xmlStr IsNot Nothing Then
            Dim elementoIds As System.Xml.XmlNodeList = xmlStr.GetElementsByTagName("CodigoAutomatico")
            Dim elementoGuid As System.Xml.XmlNodeList = xmlStr.GetElementsByTagName("GUID")
            ' A snapshot is taken only when exactly one CodigoAutomatico element exists; the first
            ' GUID element is then used in the file name.
            If elementoIds IsNot Nothing AndAlso elementoIds.Count = 1 Then
                'captura uma imagem do form no servidor
                Dim formsviewerUrl$ = $"/WFContent/Modules/WFWorkflow/Modules/FormsViewer.aspx?ATIVIDADEID={Library.Encryption.EncNumber(exParams.ActivityId)}&ITEMID={Library.Encryption.EncNumber(exParams.ItemId)}&CODIGOID={Library.Encryption.EncNumber(CInt(elementoIds.Item(0).InnerText))}&ANEXOID={Library.Encryption.EncNumber(anexoInfo.Id)}&ITEMPROCESSID={Library.Encryption.EncNumber(exParams.ItemProcessoId)}&DIVMODE=LAST"
                formsviewerUrl = System.Web.HttpContext.Current.Request.ServerVariables("SERVER_NAME") + formsviewerUrl
                formsviewerUrl = DrataVia.ValdaRex.Management.Settings.GetResponseScheme() + $"://{formsviewerUrl}"

                Try
                    Dim fileName As String = Nothing

                    ' PDF is tried only when the caller allows it and the PDF setting read here is
                    ' true; the NOSCROLL flag is added to the URL only for the PDF.
                    If allowPdf AndAlso Library.Settings.GetSetting(Of Boolean)("Lorvavex.SalvarAnexoPDF", False) Then
                        fileName = GravaPDFForm(formsviewerUrl & "&NOSCROLL=TRUE", aliasAnexo, $"{elementoIds.Item(0).InnerText}-{elementoGuid.Item(0).InnerText}", exParams.ItemWorkflowId, anexoInfo.Id)
                    End If

                    ' HTML is the fallback whenever no PDF file name came back, including when PDF
                    ' generation fails: the viewer page is downloaded with WebClient and written
                    ' to the item folder.
                    If String.IsNullOrWhiteSpace(fileName) Then
                        fileName = GravaHTMLForm(New System.Net.WebClient().DownloadString(formsviewerUrl),
                                                 aliasAnexo,
                                                 $"{elementoIds.Item(0).InnerText}-{elementoGuid.Item(0).InnerText}",
                                                 exParams.UserId,
                                                 exParams.ItemWorkflowId,
                                                 anexoInfo.Id)
                    End If

                    ' When both writers fail the file name is Nothing, and the record is still
                    ' updated with it.
                    anexoInfo.NomeArquivo = fileName

                    DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Update(anexoInfo)
                Catch ex As Exception
                    ' Any failure of the snapshot is logged and not rethrown, so the attachment
                    ' records already created stay.
                    Events.Raise(EventTypes.internalerror, "AttachFormFields", ex.ToString(), EventCodes.generic, Nothing)
                End Try
            End If

        End If

        'historico VINCULADO AO ANEXO
        Dim itemProcessoInfo = DrataVia.WFWorkflow.Services.ItemProcesso.GetInfo(exParams.ItemProcessoId)
        Dim userId As Integer = 0
        If DrataVia.ValdaRex.Management.Settings.CurrentUser Is Nothing = False Then
            userId = DrataVia.ValdaRex.Management.Settings.CurrentUser.Id
        End If
        ' messageFormatter gets the lower-case form title as {0}; the history entry is written
        ' even when the snapshot failed.
        DrataVia.WFWorkflow.Services.ItemWorkflow.Historico.Create(etapaitemInfo, itemProcessoInfo, String.Format(messageFormatter, formData.Titulo.ToLower()), HistoryLogLevel.message, ComponenteProcesso.Anexo, exParams.ActivityId, 0, userId)
    End Sub

    ''' <summary>
    ''' Writes a PDF of the viewer page to the item's attachment folder, created first if needed.
    ''' The file name is alias_code_id with the attachment id padded to three digits, e.g. alias
    ''' "ORDER", code "17-x" and id 5 give "ORDER_17-x_005.pdf", while ids above 999 keep all their
    ''' digits. Returns Nothing when generation fails or throws.
    ''' </summary>
    Private Function GravaPDFForm(formsViewerURL As String, ApelidoForm As String, CodigoAutomatico As String, itemWorkflowId As Integer, anexoId As Integer) As String
        Try
            Dim fileName As String = $"{ApelidoForm}_{CodigoAutomatico}_[ID].pdf"
            Dim itemAttachmentsPath$ = DrataVia.WFWorkflow.Services.ItemWorkflow.GetItemPath(DrataVia.WFWorkflow.Services.ItemWorkflow.GetInfo(itemWorkflowId, Nothing), True)

            fileName = fileName.Replace("[ID]", anexoId.ToString("000"))

            Library.Folders.Create(itemAttachmentsPath, Nothing)

            'write the contens to the server file system
            If FormsPdfHelper.GerarPdf(formsViewerURL, $"{itemAttachmentsPath}{fileName}") = False Then
                Return Nothing
            Else
                Return fileName
            End If
        Catch ex As Exception
            Events.Raise(EventTypes.warning, "GravaFormPDF", ex.ToString(), EventCodes.generic, Nothing)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes downloaded HTML under the same naming rule with ".htm", as ExecUserId; any exception
    ''' is logged and Nothing returned.
    ''' </summary>
    Private Function GravaHTMLForm(htmlContent As String, ApelidoForm As String, CodigoAutomatico As String, ExecUserId As Integer, itemWorkflowId As Integer, anexoId As Integer) As String
        Try
            Dim formInfo = New DLFormulario().GetInfo_Apelido(ApelidoForm, ExecUserId)
            Dim fileName As String = $"{ApelidoForm}_{CodigoAutomatico}_[ID].htm"
            Dim itemAttachmentsPath$ = DrataVia.WFWorkflow.Services.ItemWorkflow.GetItemPath(DrataVia.WFWorkflow.Services.ItemWorkflow.GetInfo(itemWorkflowId, Nothing), True)

            fileName = fileName.Replace("[ID]", anexoId.ToString("000"))

            Library.Folders.Create(itemAttachmentsPath, Nothing)
            SelbeRa.Toolbox.File.Write($"{itemAttachmentsPath}{fileName}", htmlContent, ExecUserId)

            Return fileName
        Catch ex As Exception
            Events.Raise(EventTypes.internalerror, "GravaFormHTML", ex.ToString(), EventCodes.generic, Nothing)
            Return Nothing
        End Try
    End Function

    'builds the xml content of a form item
    Private Function GetFormAttachment(formId As Integer, itemId As Integer) As String
        ' Builds an ISO-8859-1 document shaped like <ALIAS><Item>columns</Item></ALIAS>, with the
        ' form alias upper-cased as root name.
        Dim formConfig = GetFormConfig(formId)
        Dim objXmldocument As New System.Xml.XmlDocument
        Dim xmlAncestorName As String = formConfig.Apelido.ToUpper

        objXmldocument.LoadXml(String.Format("<?xml version=""1.0"" encoding=""ISO-8859-1"" ?><{0}><Item/></{1}>", xmlAncestorName, xmlAncestorName))

        ' The key column comes from a setting and defaults to CodigoAutomatico.
        Dim keyField As String = Library.Settings.GetSetting(Of String)("SelbeRa.CampoChave", "CodigoAutomatico")
        Dim queryParams As New ArrayList
        ' The key column name and item id are packed into one delimited entry of the parameter
        ' list.
        queryParams.Add(Management.Constants.QRYPref("") & keyField & "þINTþ4þ" & itemId)

        ' Runs the procedure fd_Get_<alias> against the SelbeRa connection.
        Dim formData As DataTable = DataTools.Execute("SelbeRa", "fd_Get_" & formConfig.Apelido, queryParams)
        Dim providerType = DataTools.GetProviderType()

        'walk over the result elements
        For nRowIndex As Integer = 0 To formData.Rows.Count - 1
            ' All rows share the one Item element, and each value is placed through
            ' GetElementsByTagName(...).Item(0), the first element with that name.
            For nColumnIndex As Integer = 0 To formData.Columns.Count - 1

                Dim nNamecolumn As String = formData.Columns(nColumnIndex).Caption.ToString
                ' Column names are upper-cased only for SqlClient and Access providers; other
                ' providers keep the caption as returned.
                If (providerType = ConnectionStringProvider.ProviderTypes.SqlClient) Or (providerType = ConnectionStringProvider.ProviderTypes.Access) Then
                    nNamecolumn = nNamecolumn.ToUpper
                End If

                objXmldocument(xmlAncestorName)("Item").AppendChild(objXmldocument.CreateElement(nNamecolumn))

                ' DBNull becomes empty text; other values go into CDATA sections, so markup
                ' characters in the data survive.
                If IsDBNull(formData.Rows(nRowIndex).Item(formData.Columns(nColumnIndex).Caption)) Then
                    objXmldocument(xmlAncestorName)("Item").GetElementsByTagName(nNamecolumn).Item(0).InnerText = ""
                Else
                    objXmldocument(xmlAncestorName)("Item").GetElementsByTagName(nNamecolumn).Item(0).AppendChild(objXmldocument.CreateCDataSection(formData.Rows(nRowIndex).Item(nNamecolumn)))
                End If

            Next
        Next

        ' InnerXml keeps the XML declaration in the returned string.
        Return objXmldocument.InnerXml
    End Function
#End Region

#Region "__ Attach Form Content __"
    ''' <summary>
    ''' Links a saved form item to a workflow item, stores its XML as a FORMDATA attachment, writes
    ''' a history entry, then copies the item's uploaded files and attaches its child forms. Returns
    ''' the id of the main attachment.
    ''' </summary>
    Public Function AttachFormContent(itemWorkflow As ItemWorkflow, activity As Atividade,
                                       formId As Integer, formAlias As String,
                                       formItemId As Integer, formItemGUID As String,
                                       userId As Integer,
                                       Optional etapaId As Integer = 0,
                                       Optional messageFormatter As String = "") As Integer

        '1. relates the form data to the item and tasks
        Dim dlFormItemBridge = New SelbeRa.Management.DLFormularioItemProcesso
        ' The bridge record stores the form alias upper-cased together with the form item's id and
        ' GUID.
        dlFormItemBridge.Add(itemWorkflow.Id, formItemId, formAlias.ToUpper(), formItemGUID, userId, 0)

        '2. create the attachment associated with the main form object
        Dim formContent = GetFormAttachment(formId, formItemId)

        Dim sectionData = GetFormConfig(formId)

        Dim moduleInfo = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo(activity.ModuloId.ToString())
        Dim anexoInfo As New AnexoItem() With {
            .Content = HttpUtility.HtmlDecode(formContent),
            .AliasAtiv = activity.AliasAnexo,
            .AtividadeId = activity.Id,
            .Ativo = True,
            .Descricao = String.Format(MngGlossary.GetText("forminfo"), sectionData.Titulo, If(DrataVia.ValdaRex.Management.Settings.CurrentUser?.FullName, "{Lorvavex service}")),
            .Inclusao = Now(),
            .Item = itemWorkflow,
            .ListaAcesso = String.Empty,
            .Modulo = moduleInfo.Titulo,
            .Nome = sectionData.Titulo,
            .NomeArquivo = String.Empty,
            .ProcessoId = activity.ProcessoId,
            .TipoAnexo = TipoAnexo.FORMDATA,
            .UserId = CurrentUserId(),
            .SubProcessId = 0
        }

        anexoInfo.Id = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(anexoInfo)

        ' The history entry goes to the item's process item for the activity's process.
        Dim itemProcessoInfo = DrataVia.WFWorkflow.Services.ItemProcesso.GetItemRelacionado(itemWorkflow, activity.ProcessoId, True)
        Dim etapaItemInfo As EtapaItem = Nothing

        If etapaId > 0 Then
            ' When etapaId is positive the first stage item of the process item is used, whatever
            ' etapaId's value; First throws when there is none. Otherwise the history entry gets
            ' Nothing as stage.
            etapaItemInfo = DrataVia.WFWorkflow.Services.ItemProcesso.EtapaItem.List(itemProcessoInfo.Id, -1, False, 0, Nothing).First()
        End If

        'conditionaly format the message
        If String.IsNullOrWhiteSpace(messageFormatter) Then
            ' Without a formatter the glossary text "attform" is used, with the lower-case form
            ' title as {0}.
            messageFormatter = MngGlossary.GetText("attform")
        End If

        'and finally amend lan history 
        DrataVia.WFWorkflow.Services.ItemWorkflow.Historico.Create(etapaItemInfo, itemProcessoInfo, String.Format(messageFormatter, sectionData.Titulo.ToLower()), HistoryLogLevel.message, ComponenteProcesso.Anexo, activity.Id, 0, userId)

        '3. add the atachments
        AttachFormFiles(itemWorkflow, activity, sectionData.Apelido, formItemId, formItemGUID, anexoInfo.Modulo, userId)
        '4. add the atachments for the detail forms
        AttachFormChildren(itemWorkflow, activity, formAlias, formItemGUID, anexoInfo.Modulo, userId)

        'done
        Return anexoInfo.Id
    End Function

    ''' <summary>
    ''' For each UPLOAD control in the form configuration whose column holds a file name, creates a
    ''' FILE attachment record and copies the file from the item's folder in the form data area to
    ''' the workflow item's attachment folder under the returned name. File.Copy does not overwrite,
    ''' so an existing target throws.
    ''' </summary>
    Public Sub AttachFormFiles(itemWorkflow As ItemWorkflow, activity As Atividade, formAlias As String, formItemId As Integer, formItemGUID As String, moduleName As String, userId As Integer, Optional attachmentAlias As String = "")
        If String.IsNullOrWhiteSpace(attachmentAlias) Then
            attachmentAlias = activity.AliasAnexo
        End If

        ' Rows(0) requires the form item to exist; an empty result throws.
        Dim formData = GetFormData(formAlias, formItemId).Rows(0)
        ' The uploaded files lie in the item's own folder: form data path plus item GUID.
        Dim formPath = IO.Path.Combine(GetFormPath(formAlias), formItemGUID)
        Dim itemAttachmentsPath = DrataVia.WFWorkflow.Services.ItemWorkflow.GetItemPath(itemWorkflow, True)

        Dim lstChilds As System.Xml.XmlNodeList = DrataVia.SelbeRa.Management.Tools.FormConfiguration.GetXmlConfig(formAlias).SelectNodes("*/Objetos")
        If lstChilds IsNot Nothing AndAlso lstChilds.Count > 0 Then
            For Each objAttrib As System.Xml.XmlNode In lstChilds(0).ChildNodes

                If objAttrib.Name.ToUpper.Contains("UPLOAD") Then

                    Dim fileField = objAttrib.Item("Apelido").InnerText
                    Dim fileValue = formData.Item(fileField)
                    ' Empty and DBNull columns are skipped, so only fields with a stored file name
                    ' produce attachments.
                    If Not IsDBNull(fileValue) AndAlso Not String.IsNullOrWhiteSpace(fileValue) Then

                        Dim fileName = AttachFormFile(itemWorkflow, activity, formAlias, fileField, fileValue, moduleName, userId, attachmentAlias)

                        IO.File.Copy(
                            IO.Path.Combine(formPath, fileValue),
                            IO.Path.Combine(itemAttachmentsPath, fileName)
                        )
                    End If
                End If

            Next
        End If
    End Sub

    Public Function GetFormData(formAlias As String, formItemId As Integer) As DataTable
        Dim strSp As String = String.Format("fd_Get_{0}", formAlias)

        Dim objCmd As New DACommand
        objCmd.CommandText = strSp
        objCmd.CommandType = CommandType.StoredProcedure
        objCmd.Parameters.Add(New DAParameter("@CodigoAutomatico", (formItemId), DATypes.Int))

        Return DAContext.ExecuteDataTable(Structs.Constantes.GetConnectionAlias(), objCmd, "")
    End Function

    ''' <summary>
    ''' Combines the area's physical data path, "Formulario" and the form id, e.g. form 15 gives the
    ''' folder ...\Formulario\15.
    ''' </summary>
    Public Function GetFormPath(formAlias As String) As String
        Dim formData = GetFormConfig(formAlias)

        Return IO.Path.Combine(
            Area.GetDataPhysicalPath(formData.AreaID),
            "Formulario",
            formData.Id
        )
    End Function

    ''' <summary>
    ''' Creates the record with "[ID]" in NomeArquivo, then replaces it with the new id and updates
    ''' the record; e.g. alias "ORDER", file "a.pdf" and id 88 give "ORDER_88_a.pdf". Content keeps
    ''' the placeholder. The second Create argument comes from the setting read here.
    ''' </summary>
    Public Function AttachFormFile(itemWorkflow As ItemWorkflow, activity As Atividade, formAlias As String, fieldName As String, fileName As String, moduleName As String, userId As Integer, attAlias As String) As String
        'creates a simple file attachment for the user form upload fiels
        Dim anexoData = New AnexoItem() With {
            .AliasAtiv = $"{attAlias}_{fieldName}",
            .AtividadeId = activity.Id,
            .Ativo = True,
            .Content = $"{formAlias}_[ID]_{fileName}",
            .Descricao = String.Format(MngGlossary.GetText("uploadedfile"), fieldName, formAlias),
            .Inclusao = Now(),
            .Item = itemWorkflow,
            .ListaAcesso = String.Empty,
            .Modulo = moduleName,
            .Nome = fileName,
            .NomeArquivo = $"{formAlias}_[ID]_{fileName}",
            .ProcessoId = activity.ProcessoId,
            .SubProcessId = 0,
            .TipoAnexo = TipoAnexo.FILE,
            .UserId = userId
        }
        anexoData.Id = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(anexoData, Library.Settings.GetSetting(Of Boolean)("Lorvavex.AppendFormAttachments", False))
        anexoData.NomeArquivo = anexoData.NomeArquivo.Replace("_[ID]_", $"_{anexoData.Id}_")
        DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Update(anexoData)

        Return anexoData.NomeArquivo
    End Function

    'NOTE: validar se estas pastas devem estar no workflow
    Public Sub AttachFormChildren(itemWorkflow As ItemWorkflow, activity As Atividade, formAlias As String, parentItemGuid As String, moduleName As String, userId As Integer)
        ' For each child or grid sub-form, reads the rows whose ParentGUID is the parent item's
        ' GUID, stores them together as one FORMDATA attachment, then attaches each row's uploaded
        ' files.
        Dim formChildren = ListFormChildren(formAlias)
        Dim formData = GetFormConfig(formAlias)

        If formChildren.Keys.Count = 0 Then
            Return
        End If

        For Each aliasSubForm In formChildren.Keys
            Dim formCode = formChildren(aliasSubForm)

            Dim resultData = GetFormChildrenData(formCode, parentItemGuid)
            ' Sub-forms without rows for this parent create no attachment.
            If resultData.Rows.Count = 0 Then
                Continue For
            End If

            ' For example activity alias "ORDER", child "Lines" and facade "ORDERLINE" give alias
            ' "ORDER_Lines_ORDERLINE" and title "ORDER-Lines".
            Dim anexoAlias = $"{activity.AliasAnexo}_{aliasSubForm}_{formCode}"
            Dim anexoTitle = $"{activity.AliasAnexo}-{aliasSubForm}"
            Dim formContent = GetChildAttachment(anexoAlias, resultData)

            Dim anexoInfo As New AnexoItem() With {
                    .Content = HttpUtility.HtmlDecode(formContent),
                    .AliasAtiv = anexoAlias,
                    .AtividadeId = activity.Id,
                    .Ativo = True,
                    .Descricao = String.Format(MngGlossary.GetText("forminfo"), anexoTitle, If(DrataVia.ValdaRex.Management.Settings.CurrentUser?.FullName, "{Lorvavex service}")),
                    .Inclusao = Now(),
                    .Item = itemWorkflow,
                    .ListaAcesso = String.Empty,
                    .Modulo = moduleName,
                    .Nome = anexoTitle,
                    .NomeArquivo = String.Empty,
                    .ProcessoId = activity.ProcessoId,
                    .TipoAnexo = TipoAnexo.FORMDATA,
                    .UserId = CurrentUserId(),
                    .SubProcessId = 0
                }
            anexoInfo.Id = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(anexoInfo)

            For Each row In resultData.Rows
                ' Each row's files get an alias ending in ".code", e.g.
                ' "ORDER_Lines_ORDERLINE.17", to which AttachFormFile appends the field name, e.g.
                ' "ORDER_Lines_ORDERLINE.17_Photo".
                AttachFormFiles(itemWorkflow, activity, formCode, row("CodigoAutomatico"), row("GUID"), moduleName, userId, $"{activity.AliasAnexo}_{aliasSubForm}_{formChildren(aliasSubForm)}.{row("CodigoAutomatico")}")
            Next
        Next
    End Sub

    ''' <summary>
    ''' Applies the same filter as AtualizaAnexosAtividade: child and grid controls with a non-blank
    ''' Facade, keyed by the control's Apelido with the facade alias as value. Dictionary.Add throws
    ''' when two controls share an Apelido.
    ''' </summary>
    Public Function ListFormChildren(formAlias As String) As Dictionary(Of String, String)
        Dim lstChilds As System.Xml.XmlNodeList = DrataVia.SelbeRa.Management.Tools.FormConfiguration.GetXmlConfig(formAlias).SelectNodes("*/Objetos")
        Dim lstRetval As New Dictionary(Of String, String)

        If lstChilds IsNot Nothing AndAlso lstChilds.Count > 0 Then
            For Each objAttrib As System.Xml.XmlNode In lstChilds(0).ChildNodes
                'we are only processing Childs and Grids
                If objAttrib.Name.ToUpper.Contains("CHILD") OrElse objAttrib.Name.ToUpper.Contains("FORMGRID") Then
                    'and only if the underlying FORM is available
                    If objAttrib.Item("Facade") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(objAttrib.Item("Facade").InnerText) Then
                        lstRetval.Add(objAttrib.Item("Apelido").InnerText, objAttrib.Item("Facade").InnerText)
                    End If
                End If
            Next
        End If

        Return lstRetval
    End Function

    ''' <summary>
    ''' Runs fd_GetByParent_&lt;alias&gt; with the parent's GUID typed as Guid.
    ''' </summary>
    Public Function GetFormChildrenData(formAlias As String, parentGUID As String) As DataTable
        Dim strSp As String = String.Format("fd_GetByParent_{0}", formAlias)

        Dim objCmd As New DACommand
        objCmd.CommandText = strSp
        objCmd.CommandType = CommandType.StoredProcedure

        objCmd.Parameters.Add(New DAParameter("@ParentGUID", (parentGUID), DATypes.Guid))

        Return DAContext.ExecuteDataTable(Structs.Constantes.GetConnectionAlias(), objCmd, "")
    End Function

    ''' <summary>
    ''' Builds an ISO-8859-1 document with one Item element per row under the upper-cased alias;
    ''' each row has its own Item, so the tag lookups inside Root reach that row's columns.
    ''' </summary>
    Private Function GetChildAttachment(formAlias As String, children As DataTable) As String
        Dim objXmldocument As New System.Xml.XmlDocument
        Dim xmlAncestorName As String = formAlias.ToUpper

        objXmldocument.LoadXml($"<?xml version=""1.0"" encoding=""ISO-8859-1"" ?><{xmlAncestorName}></{xmlAncestorName}>")

        Dim providerType = DataTools.GetProviderType()

        'walk over the result elements
        For nRowIndex As Integer = 0 To children.Rows.Count - 1

            ' AppendChild returns the node it added, which becomes the current row's Item element.
            Dim Root As System.Xml.XmlElement = objXmldocument(xmlAncestorName).AppendChild(objXmldocument.CreateElement("Item"))

            For nColumnIndex As Integer = 0 To children.Columns.Count - 1

                Dim nNamecolumn As String = children.Columns(nColumnIndex).Caption.ToString
                If (providerType = ConnectionStringProvider.ProviderTypes.SqlClient) Or (providerType = ConnectionStringProvider.ProviderTypes.Access) Then
                    nNamecolumn = nNamecolumn.ToUpper
                End If

                Root.AppendChild(objXmldocument.CreateElement(nNamecolumn))

                'DBNULL Null reference
                If IsDBNull(children.Rows(nRowIndex).Item(children.Columns(nColumnIndex).Caption)) Then
                    Root.GetElementsByTagName(nNamecolumn).Item(0).InnerText = ""
                Else
                    Root.GetElementsByTagName(nNamecolumn).Item(0).AppendChild(objXmldocument.CreateCDataSection(children.Rows(nRowIndex).Item(nNamecolumn)))
                End If

            Next
        Next

        Return objXmldocument.InnerXml
    End Function

    Public Function GetConfigByAlias(formAlias As String) As confFormulario
        ' Alias lookup without the numeric handling of GetFormConfig(String).
        Return New DLFormulario().GetInfo_Apelido(formAlias, CurrentUserId())
    End Function
#End Region

#Region "__ Get Form Dependencies __"
    Public Function GetComments(itemId As Integer, moduleName As String) As String
        Return String.Empty
    End Function

    Public Function GetInternalDependencies(itemId As Integer, moduleName As String) As List(Of String)
        ' no dependencies
        Return New List(Of String)
    End Function

    Public Function GetDescription(itemId As Integer, moduleName As String) As String
        ' Uses the module-based lookup, with the form title put into the glossary text
        ' "docformfill".
        Dim formData = GetFormConfig(itemId, moduleName)
        Return String.Format(MngGlossary.GetText("docformfill"), formData.Titulo)
    End Function

    ''' <summary>
    ''' Returns a single not-found message, or one form line followed by one line per data source,
    ''' each formatted as "Description: Name".
    ''' </summary>
    Public Function GetExternalDependencies(itemId As Integer, moduleName As String) As List(Of String)
        Dim formData = GetFormConfig(itemId, moduleName)
        Dim dependencies As New List(Of String)

        'base on the workflow config, gets the form being used
        If formData.Id = 0 OrElse String.IsNullOrWhiteSpace(formData.Apelido) Then
            ' The message gets the alias and the item id, e.g. when the form id is 0 or the alias
            ' is blank.
            dependencies.Add(String.Format(MngGlossary.GetText("frmnotfound"), formData.Apelido, itemId))
            Return dependencies
        Else
            'gets the form configuration
            dependencies.Add(String.Format("{0}: {1} [{2}]", MngGlossary.GetText("docform"), formData.Titulo, formData.Apelido))

            'get the form datasources
            Dim myCfg = GetDataSourceDefs(formData)
            For Each ds In GetDataSourceDefs(formData)
                'must return the dependency name and alias
                dependencies.Add(String.Format("{0}: {1}", ds.Description, ds.Name))
            Next

            Return dependencies
        End If
    End Function
#End Region

    'handle only the ones mapped to existing workflow modules
    Private Function GetFormConfig(itemId As Integer, moduleName As String) As confFormulario
        Dim formData As confFormulario

        ' The forms module reaches the form through the workflow record's alias, formfiller and
        ' attachform through the activity's "formid" setting; any other module name returns
        ' Nothing.
        Select Case moduleName.ToLower()
            Case "forms"
                Dim formWf = GetFormWorkflowConfig(itemId)
                formData = GetConfigByAlias(formWf.Apelido)

            Case "formfiller", "attachform"
                Dim atividadeInfo = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(itemId)
                formData = GetFormConfig(atividadeInfo.LeConfiguracao(Of Integer)("formid", 0))

            Case Else
                formData = Nothing
        End Select

        Return formData
    End Function

    ''' <summary>
    ''' Reads XMLDatasources.xml from the form's configuration directory; a missing file gives an
    ''' empty list. Each DATASOURCE child becomes one entry with the glossary description "ds" plus
    ''' the lower-case TYPE and a display name shaped per type.
    ''' </summary>
    Private Function GetDataSourceDefs(formConfig As confFormulario) As IEnumerable(Of DataSourceDef)
        Dim retval As New List(Of DataSourceDef)
        Dim cfgFile As String = IO.Path.Combine(
            Ferramentas.Diretorios.GetPathName(formConfig.PortalID, formConfig.AreaID, formConfig.Id, CurrentUserId(), True),
            "XMLDatasources.xml")

        If IO.File.Exists(cfgFile) Then
            Dim xmlDoc As New System.Xml.XmlDocument
            xmlDoc.Load(cfgFile)

            Dim xmlRoot As System.Xml.XmlElement = xmlDoc.DocumentElement

            For Each xmlElem In xmlRoot.ChildNodes
                If xmlElem.Name = "DATASOURCE" Then
                    Dim myConnObj As New DataSourceDef

                    myConnObj.Name = xmlElem.Attributes("NAME").Value
                    ' Procedure names keep only the text before "(", e.g. "GetTotal(@a)" becomes
                    ' "GetTotal".
                    If myConnObj.Name.Contains("(") Then
                        'for procedures we display only the NAME of the procedure
                        myConnObj.Name = myConnObj.Name.Split("(")(0).Trim()
                    End If

                    myConnObj.Description =
                        MngGlossary.GetText($"ds{xmlElem.Attributes("TYPE").Value.ToString().ToLower()}")

                    If xmlElem.Attributes("TYPE").Value = "PROCEDURE" Then
                        myConnObj.Type = DataSourceType.Procedure
                        ' Procedures show the connection first, e.g. "Main / GetTotal".
                        myConnObj.Name = $"{xmlElem.Attributes("CONNECTION").Value} / {Split(xmlElem.Attributes("NAME").Value, "(")(0).Trim()}"

                    ElseIf xmlElem.Attributes("TYPE").Value = "WEBSERVICE" Then
                        myConnObj.Type = DataSourceType.WebService
                        ' Web services show "name [url]"; one whose trimmed URL equals
                        ' GetFormulaURL, ignoring case, becomes a Formula with the bare name.
                        myConnObj.Name = $"{Split(xmlElem.Attributes("NAME").Value, "(")(0).Trim()} [{xmlElem.Attributes("URL").Value}]"

                        If xmlElem.Attributes("URL").Value.ToString().Trim().Equals(GetFormulaURL(), StringComparison.InvariantCultureIgnoreCase) Then
                            myConnObj.Description = MngGlossary.GetText("formula")
                            myConnObj.Type = DataSourceType.Formula
                            myConnObj.Name = Split(xmlElem.Attributes("NAME").Value, "(")(0).Trim()
                        End If

                    ElseIf xmlElem.Attributes("TYPE").Value = "REST" Then
                        myConnObj.Type = DataSourceType.Rest

                        ' The CONFIG child's inner XML is deserialized into RestApi so its Url can
                        ' be shown; LoadXml first throws when the config is malformed or missing.
                        Dim restInstanceDef = xmlElem.SelectSingleNode("CONFIG")?.InnerXml
                        Dim restData As DrataVia.Objects.RestApi

                        Dim restDoc As New System.Xml.XmlDocument
                        restDoc.LoadXml(restInstanceDef)

                        Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(DrataVia.Objects.RestApi))
                        Using reader As IO.TextReader = New IO.StringReader(restInstanceDef)
                            restData = DirectCast(serializer.Deserialize(reader), DrataVia.Objects.RestApi)
                        End Using

                        myConnObj.Name = $"{myConnObj.Name} [{restData.Url}]"

                    ElseIf xmlElem.Attributes("TYPE").Value = "FORMULARIO" Then
                        myConnObj.Type = DataSourceType.Webform

                        'adapt the form name
                        Dim formDefinitionLookup = GetConfigByAlias(myConnObj.Name)
                        If formDefinitionLookup.Id <> 0 Then
                            myConnObj.Name = $"{formDefinitionLookup.Titulo} [{formDefinitionLookup.Apelido}]"
                        End If
                    ElseIf xmlElem.Attributes("TYPE").Value = "XML" Then
                        myConnObj.Type = DataSourceType.XML
                    End If

                    ' A TYPE not handled above is still added, with the raw name and Type left at
                    ' 0, which is not a defined member.
                    retval.Add(myConnObj)
                End If
            Next
        End If

        Return retval
    End Function

    Private Function GetFormulaURL() As String
        ' An empty setting falls back to the application's base URL; a set root without a trailing
        ' slash gets one before the fixed service path, so both forms give the same result.
        Dim formulaServerURL = Library.Settings.GetSetting(Of String)("SelbeRa.FormulaServiceRootUrl", String.Empty)
        If String.IsNullOrWhiteSpace(formulaServerURL) Then
            Return $"{Library.Settings.BaseAppUrl}WFContent/WebServices/SelbeRaFormulas.asmx"
        Else
            If formulaServerURL.EndsWith("/") = False Then
                formulaServerURL &= "/"
            End If

            Return $"{formulaServerURL}WFContent/WebServices/SelbeRaFormulas.asmx"
        End If
    End Function

#End Region

End Module
