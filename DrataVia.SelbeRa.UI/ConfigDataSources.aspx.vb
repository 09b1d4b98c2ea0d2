' Declares, for a partial ASP.NET page class, the server controls of a web-request section and a
' formula section, plus the per-request fields that the rest of the class works with. Each section
' pairs a parameter repeater with output-field labels and OK, test and cancel buttons.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Collections.Generic
Imports Newtonsoft.Json.Linq
Imports System.Web.UI
Imports DrataVia.Objects.DataObjects
Imports DrataVia.Objects.DataObjects.Structs
Imports DrataVia.SelbeRa.Engine
Imports Newtonsoft.Json

Namespace DrataVia.SelbeRa.UI
Partial Public Class ConfigDataSources
    Inherits System.Web.UI.Page

    
#Region "(A) Controls"

#Region "(A.1) SQL"

#End Region

#Region "(A.2) XML"
#End Region

#Region "(A.3) FORMS"

#End Region

#Region "(A.4) REST"

#End Region

#Region "(A.5) WEB"

    ''' <summary>
    ''' WithEvents lets handler methods elsewhere in the class attach to these controls through
    ''' Handles clauses. ASP.NET assigns each protected field from the markup control with the same
    ''' ID.
    ''' </summary>
    Protected WithEvents parametrosWeb1 As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents lblTestParamsWeb As System.Web.UI.WebControls.Literal
    Protected WithEvents lstParamWeb As System.Web.UI.WebControls.Repeater

    Protected WithEvents ParametrosSaidaWeb As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents lblParamSaidaWeb As System.Web.UI.WebControls.Literal
    Protected WithEvents lblCamposWeb As System.Web.UI.WebControls.Label
    Protected WithEvents btnTestWeb As System.Web.UI.WebControls.Button

    Protected WithEvents btnOkWeb As System.Web.UI.WebControls.Button
    Protected WithEvents btnCancelWeb As System.Web.UI.WebControls.Button
    Protected WithEvents lblFormatWeb As System.Web.UI.WebControls.Label
#End Region

#Region "(A.6) FORMULA"
    Protected WithEvents pnlFormula As System.Web.UI.WebControls.Panel

    Protected WithEvents lblSubTitleFORMULA As System.Web.UI.WebControls.Literal
    Protected WithEvents lblFormulaMetodos As System.Web.UI.WebControls.Label
    Protected WithEvents ddlFormulaMetodos As System.Web.UI.WebControls.DropDownList

    Protected WithEvents lblFormulaParams As System.Web.UI.WebControls.Label
    Protected WithEvents rptFormulaParams As System.Web.UI.WebControls.Repeater

    ''' <summary>
    ''' Typed as HtmlTableRow, so the markup must declare each of these as a tr element with
    ''' runat="server".
    ''' </summary>
    Protected WithEvents ParametrosSaidaFormula1 As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lblParamSaidaFormula As System.Web.UI.WebControls.Literal

    Protected WithEvents ParametrosSaidaFormula2 As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lblCamposFormula As System.Web.UI.WebControls.Label

    Protected WithEvents btnFormulaOK As System.Web.UI.WebControls.Button
    Protected WithEvents btnFormulaTest As System.Web.UI.WebControls.Button
    Protected WithEvents btnFormulaCancel As System.Web.UI.WebControls.Button
    Protected WithEvents lblFormatFormula As System.Web.UI.WebControls.Label

#End Region

#End Region

#Region "(B) Variables"
    ''' <summary>
    ''' Dim at class level makes private instance fields. A new page instance serves each request,
    ''' so these values are lost between postbacks unless they are stored elsewhere.
    ''' </summary>
    Dim strNomeProc, strParametros, strContexto, strTeste As String
    Dim strProcNaoExiste, strDefault As String
    Dim strSourceType As String
    Dim strMsgArquivo, strMsgArquivo1 As String
    Dim dttReturnValues As DataTable



    Private service As DrataVia.Library.WebServices
    ''' <summary>
    ''' Const is implicitly Shared. The value is the standard MIME type for HTML form-encoded
    ''' request bodies.
    ''' </summary>
    Const FORM_URLENCODED_CONTENTTYPE As String = "application/x-www-form-urlencoded"

#End Region

#Region "(C) Fields"
    ''' <summary>
    ''' Starts as False on every request, like the other instance fields.
    ''' </summary>
    Private _Tested As Boolean
    Private _AttachmentFormat As String

#End Region

#Region "(D) Private Fields"

#End Region

End Class
End Namespace
