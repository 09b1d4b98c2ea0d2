Option Strict On
Option Explicit On

Imports System


'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
Public Class ProcessDesignerResources
    
    Private Shared resourceMan As Global.System.Resources.ResourceManager
    
    Private Shared resourceCulture As Global.System.Globalization.CultureInfo
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
    Friend Sub New()
        MyBase.New
    End Sub
    
    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DrataVia.WFWorkflow.UI.ProcessDesignerResources", GetType(ProcessDesignerResources).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property
    
    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set
            resourceCulture = value
        End Set
    End Property
    
    Public Shared ReadOnly Property activate() As String
        Get
            Return ResourceManager.GetString("activate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property activateDeactivateProcess() As String
        Get
            Return ResourceManager.GetString("activateDeactivateProcess", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property addItemSelectionDesc() As String
        Get
            Return ResourceManager.GetString("addItemSelectionDesc", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property addItemsSelectionDesc() As String
        Get
            Return ResourceManager.GetString("addItemsSelectionDesc", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property alignBase() As String
        Get
            Return ResourceManager.GetString("alignBase", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property alignCenter() As String
        Get
            Return ResourceManager.GetString("alignCenter", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property alignLeft() As String
        Get
            Return ResourceManager.GetString("alignLeft", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property alignment() As String
        Get
            Return ResourceManager.GetString("alignment", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property alignmentDisposition() As String
        Get
            Return ResourceManager.GetString("alignmentDisposition", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property alignMiddle() As String
        Get
            Return ResourceManager.GetString("alignMiddle", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property alignRight() As String
        Get
            Return ResourceManager.GetString("alignRight", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property alignTop() As String
        Get
            Return ResourceManager.GetString("alignTop", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property allowAttachStage() As String
        Get
            Return ResourceManager.GetString("allowAttachStage", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property allowMobile() As String
        Get
            Return ResourceManager.GetString("allowMobile", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property archiveDeadline() As String
        Get
            Return ResourceManager.GetString("archiveDeadline", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property areaSelection() As String
        Get
            Return ResourceManager.GetString("areaSelection", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property areaSelectionDesc() As String
        Get
            Return ResourceManager.GetString("areaSelectionDesc", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property atAnItem() As String
        Get
            Return ResourceManager.GetString("atAnItem", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property atASelectedItem() As String
        Get
            Return ResourceManager.GetString("atASelectedItem", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property atDrawing() As String
        Get
            Return ResourceManager.GetString("atDrawing", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property atMiniatureArea() As String
        Get
            Return ResourceManager.GetString("atMiniatureArea", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property atSearchBox() As String
        Get
            Return ResourceManager.GetString("atSearchBox", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property availableVariables() As String
        Get
            Return ResourceManager.GetString("availableVariables", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property changeZoom() As String
        Get
            Return ResourceManager.GetString("changeZoom", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property click() As String
        Get
            Return ResourceManager.GetString("click", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property clickDrag() As String
        Get
            Return ResourceManager.GetString("clickDrag", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property closeModalDesc() As String
        Get
            Return ResourceManager.GetString("closeModalDesc", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property closeSettings() As String
        Get
            Return ResourceManager.GetString("closeSettings", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property conclusionDeadline() As String
        Get
            Return ResourceManager.GetString("conclusionDeadline", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property days() As String
        Get
            Return ResourceManager.GetString("days", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property deactivate() As String
        Get
            Return ResourceManager.GetString("deactivate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property description() As String
        Get
            Return ResourceManager.GetString("description", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property expandRestore() As String
        Get
            Return ResourceManager.GetString("expandRestore", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property focusSearchAndMove() As String
        Get
            Return ResourceManager.GetString("focusSearchAndMove", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property general() As String
        Get
            Return ResourceManager.GetString("general", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property gps() As String
        Get
            Return ResourceManager.GetString("gps", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property groupAttachement() As String
        Get
            Return ResourceManager.GetString("groupAttachement", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property help() As String
        Get
            Return ResourceManager.GetString("help", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property hideId() As String
        Get
            Return ResourceManager.GetString("hideId", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property horizontalAlignment() As String
        Get
            Return ResourceManager.GetString("horizontalAlignment", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property horizontalDistribution() As String
        Get
            Return ResourceManager.GetString("horizontalDistribution", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property invertItemSelectionDesc() As String
        Get
            Return ResourceManager.GetString("invertItemSelectionDesc", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property invertSelectionDesc() As String
        Get
            Return ResourceManager.GetString("invertSelectionDesc", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property isreadonly() As String
        Get
            Return ResourceManager.GetString("isreadonly", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property item() As String
        Get
            Return ResourceManager.GetString("item", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property itemTitle() As String
        Get
            Return ResourceManager.GetString("itemTitle", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsactivated() As String
        Get
            Return ResourceManager.GetString("jsactivated", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsactivityNotConfigured() As String
        Get
            Return ResourceManager.GetString("jsactivityNotConfigured", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsaddActivity() As String
        Get
            Return ResourceManager.GetString("jsaddActivity", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsaskRemoveSelected() As String
        Get
            Return ResourceManager.GetString("jsaskRemoveSelected", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jschooseActivity() As String
        Get
            Return ResourceManager.GetString("jschooseActivity", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jschoosePort() As String
        Get
            Return ResourceManager.GetString("jschoosePort", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsdeactivated() As String
        Get
            Return ResourceManager.GetString("jsdeactivated", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jserrorAcquiringProcess() As String
        Get
            Return ResourceManager.GetString("jserrorAcquiringProcess", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jserrorLoadingModules() As String
        Get
            Return ResourceManager.GetString("jserrorLoadingModules", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsitems() As String
        Get
            Return ResourceManager.GetString("jsitems", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsjunctionAnd() As String
        Get
            Return ResourceManager.GetString("jsjunctionAnd", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jslinks() As String
        Get
            Return ResourceManager.GetString("jslinks", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jslinksSelected() As String
        Get
            Return ResourceManager.GetString("jslinksSelected", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsneedStepToActivate() As String
        Get
            Return ResourceManager.GetString("jsneedStepToActivate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsno() As String
        Get
            Return ResourceManager.GetString("jsno", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsnodeConnectionsOpen() As String
        Get
            Return ResourceManager.GetString("jsnodeConnectionsOpen", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsnodeNotConfigured() As String
        Get
            Return ResourceManager.GetString("jsnodeNotConfigured", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsnodesSelected() As String
        Get
            Return ResourceManager.GetString("jsnodesSelected", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsok() As String
        Get
            Return ResourceManager.GetString("jsok", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsprocessActivationMessage() As String
        Get
            Return ResourceManager.GetString("jsprocessActivationMessage", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsprocessNameMandatory() As String
        Get
            Return ResourceManager.GetString("jsprocessNameMandatory", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsprocessUpdated() As String
        Get
            Return ResourceManager.GetString("jsprocessUpdated", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsprocessWithoutNodesNotAllowed() As String
        Get
            Return ResourceManager.GetString("jsprocessWithoutNodesNotAllowed", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsstatus() As String
        Get
            Return ResourceManager.GetString("jsstatus", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsunableBlockProcess() As String
        Get
            Return ResourceManager.GetString("jsunableBlockProcess", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property jsyes() As String
        Get
            Return ResourceManager.GetString("jsyes", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property junctionOr() As String
        Get
            Return ResourceManager.GetString("junctionOr", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property junctionTo() As String
        Get
            Return ResourceManager.GetString("junctionTo", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property managers() As String
        Get
            Return ResourceManager.GetString("managers", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property markers() As String
        Get
            Return ResourceManager.GetString("markers", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property messages() As String
        Get
            Return ResourceManager.GetString("messages", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property messageTemplate() As String
        Get
            Return ResourceManager.GetString("messageTemplate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property minutes() As String
        Get
            Return ResourceManager.GetString("minutes", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property mondayToFriday() As String
        Get
            Return ResourceManager.GetString("mondayToFriday", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property mouseScroll() As String
        Get
            Return ResourceManager.GetString("mouseScroll", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property moveDrawing() As String
        Get
            Return ResourceManager.GetString("moveDrawing", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property moveNextSearch() As String
        Get
            Return ResourceManager.GetString("moveNextSearch", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property moveSelectedItems() As String
        Get
            Return ResourceManager.GetString("moveSelectedItems", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property name() As String
        Get
            Return ResourceManager.GetString("name", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property navigation() As String
        Get
            Return ResourceManager.GetString("navigation", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property noRestriction() As String
        Get
            Return ResourceManager.GetString("noRestriction", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property openhelp() As String
        Get
            Return ResourceManager.GetString("openhelp", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property process() As String
        Get
            Return ResourceManager.GetString("process", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property processCreatorDesc() As String
        Get
            Return ResourceManager.GetString("processCreatorDesc", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property processSettings() As String
        Get
            Return ResourceManager.GetString("processSettings", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property remove() As String
        Get
            Return ResourceManager.GetString("remove", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property removeDuplicatedProc() As String
        Get
            Return ResourceManager.GetString("removeDuplicatedProc", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property replyTemplate() As String
        Get
            Return ResourceManager.GetString("replyTemplate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property resetZoomDesc() As String
        Get
            Return ResourceManager.GetString("resetZoomDesc", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property restrictionDesc() As String
        Get
            Return ResourceManager.GetString("restrictionDesc", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property restrictions() As String
        Get
            Return ResourceManager.GetString("restrictions", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property saturday() As String
        Get
            Return ResourceManager.GetString("saturday", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property save() As String
        Get
            Return ResourceManager.GetString("save", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property search() As String
        Get
            Return ResourceManager.GetString("search", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property searchJump() As String
        Get
            Return ResourceManager.GetString("searchJump", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property selectAllDesc() As String
        Get
            Return ResourceManager.GetString("selectAllDesc", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property selection() As String
        Get
            Return ResourceManager.GetString("selection", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property settings() As String
        Get
            Return ResourceManager.GetString("settings", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property showHideMap() As String
        Get
            Return ResourceManager.GetString("showHideMap", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property simpleSelectionDesc() As String
        Get
            Return ResourceManager.GetString("simpleSelectionDesc", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property spacebar() As String
        Get
            Return ResourceManager.GetString("spacebar", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property sunday() As String
        Get
            Return ResourceManager.GetString("sunday", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property undoAlign() As String
        Get
            Return ResourceManager.GetString("undoAlign", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property undoAlignDesc() As String
        Get
            Return ResourceManager.GetString("undoAlignDesc", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property undoLastAlign() As String
        Get
            Return ResourceManager.GetString("undoLastAlign", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property unselectAllDesc() As String
        Get
            Return ResourceManager.GetString("unselectAllDesc", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property unsupportedBrowser() As String
        Get
            Return ResourceManager.GetString("unsupportedBrowser", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property unsupportedBrowserMsg() As String
        Get
            Return ResourceManager.GetString("unsupportedBrowserMsg", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property useCounter() As String
        Get
            Return ResourceManager.GetString("useCounter", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property verticalAlignment() As String
        Get
            Return ResourceManager.GetString("verticalAlignment", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property verticalDistribution() As String
        Get
            Return ResourceManager.GetString("verticalDistribution", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property workHours() As String
        Get
            Return ResourceManager.GetString("workHours", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property zoom() As String
        Get
            Return ResourceManager.GetString("zoom", resourceCulture)
        End Get
    End Property
End Class
