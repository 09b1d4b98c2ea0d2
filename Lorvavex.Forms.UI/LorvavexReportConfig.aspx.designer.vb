Option Strict On
Option Explicit On


Partial Public Class LorvavexReportConfig

    '''<summary>EditorManager1 control.</summary>
    Protected WithEvents EditorManager1 As Global.DrataVia.ValdaRex.Controls.Content.EditorManager

    '''<summary>lblFormSel control.</summary>
    Protected WithEvents lblFormSel As Global.System.Web.UI.WebControls.Label

    '''<summary>ddlForms control.</summary>
    Protected WithEvents ddlForms As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>lblTitle control.</summary>
    Protected WithEvents lblTitle As Global.System.Web.UI.WebControls.Label

    '''<summary>txtTitle control.</summary>
    Protected WithEvents txtTitle As Global.System.Web.UI.WebControls.TextBox

    '''<summary>ddlReportMode control.</summary>
    Protected WithEvents ddlReportMode As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>chkListOnLoad control.</summary>
    Protected WithEvents chkListOnLoad As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>txtPageSize control.</summary>
    Protected WithEvents txtPageSize As Global.System.Web.UI.WebControls.TextBox

    '''<summary>cmpPageSize control.</summary>
    Protected WithEvents cmpPageSize As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>chkAllowViewDetail control.</summary>
    Protected WithEvents chkAllowViewDetail As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>chkAllowAddNewRecord control.</summary>
    Protected WithEvents chkAllowAddNewRecord As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>txtItemInsertText control.</summary>
    Protected WithEvents txtItemInsertText As Global.System.Web.UI.WebControls.TextBox

    '''<summary>chkAllowExportXLS control.</summary>
    Protected WithEvents chkAllowExportXLS As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>chkAllowExportCSV control.</summary>
    Protected WithEvents chkAllowExportCSV As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>lstCanEdit control.</summary>
    Protected WithEvents lstCanEdit As Global.DrataVia.ServerControls.AccessList

    '''<summary>lstCanDelete control.</summary>
    Protected WithEvents lstCanDelete As Global.DrataVia.ServerControls.AccessList

    '''<summary>lstCanInsert control.</summary>
    Protected WithEvents lstCanInsert As Global.DrataVia.ServerControls.AccessList

    '''<summary>pnlForm control.</summary>
    Protected WithEvents pnlForm As Global.System.Web.UI.WebControls.Panel

    '''<summary>lblSections control.</summary>
    Protected WithEvents lblSections As Global.System.Web.UI.WebControls.Label

    '''<summary>chkSections control.</summary>
    Protected WithEvents chkSections As Global.System.Web.UI.WebControls.CheckBoxList

    '''<summary>rptFields control.</summary>
    Protected WithEvents rptFields As Global.System.Web.UI.WebControls.Repeater

    '''<summary>lblFilters control.</summary>
    Protected WithEvents lblFilters As Global.System.Web.UI.WebControls.Label

    '''<summary>ddlFilterField control.</summary>
    Protected WithEvents ddlFilterField As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>ddlOperation control.</summary>
    Protected WithEvents ddlOperation As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>txtFilterValue control.</summary>
    Protected WithEvents txtFilterValue As Global.System.Web.UI.WebControls.TextBox

    '''<summary>btnAddFilter control.</summary>
    Protected WithEvents btnAddFilter As Global.System.Web.UI.WebControls.Button

    '''<summary>grdFilters control.</summary>
    Protected WithEvents grdFilters As Global.System.Web.UI.WebControls.GridView

    '''<summary>lblOrders control.</summary>
    Protected WithEvents lblOrders As Global.System.Web.UI.WebControls.Label

    '''<summary>ddlOrderField control.</summary>
    Protected WithEvents ddlOrderField As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>chkAscending control.</summary>
    Protected WithEvents chkAscending As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>btnAddOrder control.</summary>
    Protected WithEvents btnAddOrder As Global.System.Web.UI.WebControls.Button

    '''<summary>grdOrders control.</summary>
    Protected WithEvents grdOrders As Global.System.Web.UI.WebControls.GridView

    '''<summary>txtChartTitle control.</summary>
    Protected WithEvents txtChartTitle As Global.System.Web.UI.WebControls.TextBox

    '''<summary>ddlChartType control.</summary>
    Protected WithEvents ddlChartType As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>txtChartWidth control.</summary>
    Protected WithEvents txtChartWidth As Global.System.Web.UI.WebControls.TextBox

    '''<summary>txtChartHeight control.</summary>
    Protected WithEvents txtChartHeight As Global.System.Web.UI.WebControls.TextBox

    '''<summary>txtChartCss control.</summary>
    Protected WithEvents txtChartCss As Global.System.Web.UI.WebControls.TextBox

    '''<summary>ddlLegendType control.</summary>
    Protected WithEvents ddlLegendType As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>chkAddPct control.</summary>
    Protected WithEvents chkAddPct As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>ddlGroupBy control.</summary>
    Protected WithEvents ddlGroupBy As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>ddlValuesSource control.</summary>
    Protected WithEvents ddlValuesSource As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>ddlValuesField control.</summary>
    Protected WithEvents ddlValuesField As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>btnAddChart control.</summary>
    Protected WithEvents btnAddChart As Global.System.Web.UI.WebControls.Button

    '''<summary>grdCharts control.</summary>
    Protected WithEvents grdCharts As Global.System.Web.UI.WebControls.GridView

    '''<summary>btnok control.</summary>
    Protected WithEvents btnok As Global.System.Web.UI.WebControls.Button

    '''<summary>btncancel control.</summary>
    Protected WithEvents btncancel As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
