' Serves the form editor: a POST to UpdateConfig carries a Params body whose action selects a
' layout update, a field-property update or an alias check, and a GET to Test returns fixed text.
' Each branch loads the form's FormularioConfig by decrypted id, changes the layout or one control
' property, and saves it back. Validation messages are returned as the body of a 200 response,
' with "OK" meaning success. Any exception is logged as a warning and answered with status 500.
Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports DrataVia.Api
Imports System.Linq.Expressions
Imports System.Net.Http.Formatting
Imports DrataVia.Monitoring
Imports DrataVia.Library
Imports Lorvavex.Forms
Imports Lorvavex.Forms.Objects
Imports System.Runtime.CompilerServices
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Structs
Imports System.Web.UI.WebControls
Imports Lorvavex.Forms.Management
Imports EngineCompiler = Lorvavex.Forms.Engine.FormsCompiler
Imports EngineConfig = Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Engine.Configuration
Imports DrataVia.AccessManagement
Imports Lorvavex.Forms.Engine.FormsCompiler
#Disable Warning CA1707    ' Remover caracteres de sublinhado
Public Class FormsEditorController
    Inherits WFApiController

    <HttpPost()>
    Public Function UpdateConfig(execParams As Params) As HttpResponseMessage
        Try
            ' formId arrives as an encrypted string, and DecNumber turns it into the numeric id
            ' every helper below works with.
            Dim formId As Integer = DrataVia.Library.Encryption.DecNumber(execParams.formId)
            Dim clt As String = "OK"
            ' Action names match case-insensitively, and an unknown action changes nothing and
            ' still answers OK.
            If (execParams.action.Equals("layoutUpdate", StringComparison.OrdinalIgnoreCase)) Then
                UpdateLayout(execParams.paramName, execParams.paramValue, formId, execParams.controlName)
            ElseIf (execParams.action.Equals("fieldUpdate", StringComparison.OrdinalIgnoreCase)) Then
                clt = UpdateControlConfig(execParams.controlName, formId, execParams.paramName, execParams.paramValue)
            ElseIf (execParams.action.Equals("checkAlias", StringComparison.OrdinalIgnoreCase)) Then
                clt = IsAliasOK(execParams.controlName, formId, execParams.paramName, execParams.paramValue)
            End If
            ' Helpers return Nothing on success or when they skip the request, so an empty result
            ' becomes "OK" and any other text is an error message for the editor.
            If (String.IsNullOrWhiteSpace(clt)) Then
                clt = "OK"
            End If
            Return Me.Request.CreateResponse(HttpStatusCode.OK, clt)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "FormsEditorController.UpdateConfig", ex.ToString(), EventCodes.FormsEditorException, Nothing)
            Return Me.Request.CreateResponse(HttpStatusCode.InternalServerError, "API OK !")
        End Try
    End Function
    Private Sub UpdateLayout(paramName As String, paramValue As String, formId As Integer, currentControl As String)
        ' The first layout is saved directly. Later calls save only when the incoming layout
        ' differs, and when a control is named they first rebuild the control hierarchy and sync
        ' deleted controls.
        Dim fc As FormularioConfig = FormConfigManager.GetInfo(formId)
        If (String.IsNullOrWhiteSpace(fc.FormLayout)) Then
            fc.FormLayout = paramValue
            FormConfigManager.Save(fc)
        Else
            ' Differing hash codes mean the text differs, so an unchanged layout causes no save.
            If (fc.FormLayout.GetHashCode() <> paramValue.GetHashCode()) Then
                fc.FormLayout = paramValue
                If (Not String.IsNullOrWhiteSpace(currentControl)) Then
                    ConfigurationManager.UpdateControlsHierarchy(fc)
                    ConfigurationManager.SyncDeletedControls(fc, currentControl)
                End If
                FormConfigManager.Save(fc)
            End If
        End If
    End Sub
    Private Function UpdateControlConfig(currentControl As String, formId As Integer, paramName As String, paramValue As String) As String
        ' A missing property name or a zero form id is ignored and reported as OK.
        If (String.IsNullOrWhiteSpace(paramName) OrElse formId = 0) Then
            Return Nothing
        End If
        Dim fc As FormularioConfig = FormConfigManager.GetInfo(formId)
        ' The same fields collection is searched, edited in place and serialized back, so the
        ' change to config reaches fc.Configuration.
        Dim fields As IEnumerable(Of ControlConfig) = ConfigurationManager.GetFieldsConfiguration(fc, False)
        ' Identifier is compared with the default case-sensitive Equals, while aliases below are
        ' compared ignoring case.
        Dim config As ControlConfig = (From c As ControlConfig In fields Where c.Identifier.Equals(currentControl)
                                       Select c).FirstOrDefault
        ' Only the alias property is validated: it must not belong to another control and must not
        ' be a protected database name, and the first failure's message is returned without
        ' saving.
        If (paramName.Equals("apelido", StringComparison.OrdinalIgnoreCase)) Then
            If (Not IsAliasUnique(currentControl, paramValue, fields)) Then
                Return MngGlossary.GetText("erraliasunique")
            End If
            If (DatabaseTools.IsProtectedName(paramValue)) Then
                Return MngGlossary.GetText("erraliasinvalid")
            End If
        End If
        config.SetPropertyValue(paramName, paramValue)
        fc.Configuration = ConfigurationManager.SerializeControlsConfig(fields)
        FormConfigManager.Save(fc)
        Return Nothing
    End Function

    Private Function IsAliasOK(currentControl As String, formId As Integer, paramName As String, paramValue As String) As String
        If (String.IsNullOrWhiteSpace(paramName) OrElse formId = 0) Then
            Return Nothing
        End If
        Dim fc As FormularioConfig = FormConfigManager.GetInfo(formId)
        Dim fields As IEnumerable(Of ControlConfig) = ConfigurationManager.GetFieldsConfiguration(fc, False)
        Dim config As ControlConfig = (From c As ControlConfig In fields Where c.Identifier.Equals(currentControl)
                                       Select c).FirstOrDefault
        ' Unlike UpdateControlConfig, the alias checks run whatever paramName names before the
        ' value is stored.
        If (Not IsAliasUnique(currentControl, paramValue, fields)) Then
            Return MngGlossary.GetText("erraliasunique")
        End If
        If (DatabaseTools.IsProtectedName(paramValue)) Then
            Return MngGlossary.GetText("erraliasinvalid")
        End If
        config.SetPropertyValue(paramName, paramValue)
        fc.Configuration = ConfigurationManager.SerializeControlsConfig(fields)
        FormConfigManager.Save(fc)
        Return Nothing
    End Function
    ''' <summary>
    ''' A protected name is rejected first. Otherwise the first control whose alias matches ignoring
    ''' case decides the result: the alias counts as unique only if that control is currentControl,
    ''' or if no control matches.
    ''' </summary>
    Private Function IsAliasUnique(currentControl As String, testAlias As String, allConfigs As IEnumerable(Of ControlConfig)) As Boolean
        If (DatabaseTools.IsProtectedName(testAlias)) Then
            Return False
        End If
        Dim c As ControlConfig = (From cx As ControlConfig In allConfigs Where cx.Apelido IsNot Nothing AndAlso cx.Apelido.Equals(testAlias, StringComparison.InvariantCultureIgnoreCase)
                                   Select cx).FirstOrDefault
        If (c IsNot Nothing) Then
            ' Example: if control "txt2" already holds alias "Nome", testing "nome" for "txt1"
            ' returns False, while testing it for "txt2" returns True.
            Return c.Identifier.Equals(currentControl, StringComparison.InvariantCultureIgnoreCase)
        End If
        Return True
    End Function
    Private Structure ExecReturn
        Public Property IsSuccess As Boolean
        Public Property Message As String
    End Structure
    <Serializable()>
    Public Class Params
        Public Property action As String
        Public Property formId As String
        Public Property paramName As String
        Public Property paramValue As String
        Public Property controlName As String
    End Class
    <HttpGet()>
    Public Function Test() As HttpResponseMessage
        Return Me.Request.CreateResponse(HttpStatusCode.OK, "API OK !")
    End Function

End Class
#Enable Warning CA1707    ' Remover caracteres de sublinhado
