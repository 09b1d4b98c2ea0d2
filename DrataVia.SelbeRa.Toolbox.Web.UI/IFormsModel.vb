' Declares the contract for a form model that raises three save events carrying
' SubjectVOEventArgs, keeps XML data sources in a Hashtable, renders itself through an
' HtmlTextWriter, and lets callers bind data and add, test and clear list items of its named
' controls.
Option Strict Off
Option Explicit On

Imports System.Web.UI

Imports DrataVia.ValdaRex.PortalCore
Public Interface IFormsModel

    Event OnAfterSave(ByVal sender As Object, ByVal e As SubjectVOEventArgs)
    
    Event OnBeforeSave(ByVal sender As Object, ByVal e As SubjectVOEventArgs)
	
    Event OnSaving(ByVal sender As Object, ByVal e As SubjectVOEventArgs)

    Property XmlDataSources() As Hashtable
		
    Property IsReadOnly As Boolean
    Property GUID As String
    Property CodigoAutomatico As Integer
    Property IsFormsContext As Boolean
    Property HasWorkflowCheckedXmlSource As Boolean
    Property IsWorkFlowForm As Boolean
    Property isFormsPostBack As Boolean
    Sub Refresh()

    Sub RenderControl(ByVal Writer As HtmlTextWriter)

    Sub DataBind()

    Sub ControlsClear()

    ''' <summary>
    ''' ControlItemsAdd and ControlItemExists take the same name, value and text arguments, so a
    ''' caller can test for an item before adding it.
    ''' </summary>
    Sub ControlItemsAdd(ByVal controlName As String, ByVal itemValue As String, ByVal itemText As String)
    Sub ControlItemsClear()
    Property FormID As Integer
    Function GetToXml(ByVal pstrRootName As String, ByVal pstrApelido As String, ByVal pintCodigoAutomatico As Integer) As String
    Property IsStepMessage As Boolean


    Function ControlItemExists(ByVal controlName As String, ByVal itemValue As String, ByVal itemText As String) As Boolean
End Interface
