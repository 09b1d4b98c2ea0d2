<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.LorvavexReportConfig" MasterPageFile="~/WFContent/Modules/ModuleConfig.Master" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<WFC:EditorManager ID="EditorManager1" runat="server" />
<asp:Label ID="lblFormSel" runat="server" AssociatedControlID="ddlForms" />
<asp:DropDownList ID="ddlForms" runat="server" AutoPostBack="true" />
<asp:Label ID="lblTitle" runat="server" AssociatedControlID="txtTitle" />
<asp:TextBox ID="txtTitle" runat="server" />
<asp:Label runat="server" AssociatedControlID="ddlReportMode" Text="Mode" />
<asp:DropDownList ID="ddlReportMode" runat="server">
<asp:ListItem Value="0" Text="List, records in a popup form" />
<asp:ListItem Value="1" Text="List, records in a form in the page" />
<asp:ListItem Value="2" Text="List, records in a form in a popup frame" />
<asp:ListItem Value="3" Text="List only" />
<asp:ListItem Value="4" Text="List and charts" />
<asp:ListItem Value="5" Text="Charts only" />
<asp:ListItem Value="6" Text="Charts with the list's filters" />
</asp:DropDownList>
<asp:CheckBox ID="chkListOnLoad" runat="server" Text="List when the page opens" />
<asp:Label runat="server" AssociatedControlID="txtPageSize" Text="Page size" />
<asp:TextBox ID="txtPageSize" runat="server" />
<asp:CompareValidator ID="cmpPageSize" runat="server" ControlToValidate="txtPageSize" Operator="DataTypeCheck" Type="Integer" Text="*" />
<asp:CheckBox ID="chkAllowViewDetail" runat="server" Text="Records may be viewed" />
<asp:CheckBox ID="chkAllowAddNewRecord" runat="server" Text="Records may be added" />
<asp:Label runat="server" AssociatedControlID="txtItemInsertText" Text="Add button's text" />
<asp:TextBox ID="txtItemInsertText" runat="server" />
<asp:CheckBox ID="chkAllowExportXLS" runat="server" />
<asp:CheckBox ID="chkAllowExportCSV" runat="server" />
<asp:Label runat="server" Text="May edit" /><wf:AccessList ID="lstCanEdit" runat="server" />
<asp:Label runat="server" Text="May delete" /><wf:AccessList ID="lstCanDelete" runat="server" />
<asp:Label runat="server" Text="May add" /><wf:AccessList ID="lstCanInsert" runat="server" />
<asp:Panel ID="pnlForm" runat="server" Visible="false">
<asp:Label ID="lblSections" runat="server" />
<asp:CheckBoxList ID="chkSections" runat="server" />
<table>
<tr><th>Field</th><th>Column</th><th>Title</th><th>Order</th><th>Format</th><th>Search</th></tr>
<asp:Repeater ID="rptFields" runat="server"><ItemTemplate><tr>
<td><asp:HiddenField ID="hidAlias" runat="server" /><asp:HiddenField ID="hidDBType" runat="server" /><asp:Label ID="lblField" runat="server" /></td>
<td><asp:CheckBox ID="chkShow" runat="server" /></td>
<td><asp:TextBox ID="txtFieldTitle" runat="server" /></td>
<td><asp:TextBox ID="txtFieldOrder" runat="server" /></td>
<td><asp:TextBox ID="txtFormat" runat="server" /></td>
<td><asp:DropDownList ID="ddlFilterType" runat="server"><asp:ListItem Value="NONE" Text="None" /><asp:ListItem Value="SEARCH" Text="Text" /><asp:ListItem Value="RANGE" Text="Range" /><asp:ListItem Value="VALUES" Text="Values" /></asp:DropDownList></td>
</tr></ItemTemplate></asp:Repeater>
</table>
<asp:Label ID="lblFilters" runat="server" />
<asp:DropDownList ID="ddlFilterField" runat="server" />
<asp:DropDownList ID="ddlOperation" runat="server"><asp:ListItem Value="==" /><asp:ListItem Value="!=" /><asp:ListItem Value="&gt;" /><asp:ListItem Value="&gt;=" /><asp:ListItem Value="&lt;" /><asp:ListItem Value="&lt;=" /></asp:DropDownList>
<asp:TextBox ID="txtFilterValue" runat="server" />
<asp:Button ID="btnAddFilter" runat="server" CausesValidation="false" />
<asp:GridView ID="grdFilters" runat="server" AutoGenerateColumns="false"><Columns>
<asp:BoundField DataField="Alias" /><asp:BoundField DataField="Operation" /><asp:BoundField DataField="Value" />
<asp:TemplateField><ItemTemplate><asp:LinkButton ID="lnkDelete" runat="server" CommandName="DeleteItem" CommandArgument='<%# Eval("Identifier") %>' CausesValidation="false" Text="Delete" /></ItemTemplate></asp:TemplateField>
</Columns></asp:GridView>
<asp:Label ID="lblOrders" runat="server" />
<asp:DropDownList ID="ddlOrderField" runat="server" />
<asp:CheckBox ID="chkAscending" runat="server" Checked="true" Text="Ascending" />
<asp:Button ID="btnAddOrder" runat="server" CausesValidation="false" />
<asp:GridView ID="grdOrders" runat="server" AutoGenerateColumns="false"><Columns>
<asp:BoundField DataField="Order" /><asp:BoundField DataField="Alias" /><asp:CheckBoxField DataField="Ascending" />
<asp:TemplateField><ItemTemplate><asp:LinkButton ID="lnkDelete" runat="server" CommandName="DeleteItem" CommandArgument='<%# Eval("Order") %>' CausesValidation="false" Text="Delete" /></ItemTemplate></asp:TemplateField>
</Columns></asp:GridView>
<asp:Label runat="server" AssociatedControlID="txtChartTitle" Text="Chart" />
<asp:TextBox ID="txtChartTitle" runat="server" />
<asp:DropDownList ID="ddlChartType" runat="server"><asp:ListItem Value="BAR" Text="Bars" /><asp:ListItem Value="COLUMN" Text="Columns" /><asp:ListItem Value="LINE" Text="Line" /><asp:ListItem Value="PIE" Text="Pie" /><asp:ListItem Value="DONUT" Text="Donut" /><asp:ListItem Value="TABLE" Text="Table" /><asp:ListItem Value="VALUE" Text="Value" /></asp:DropDownList>
<asp:Label runat="server" AssociatedControlID="txtChartWidth" Text="Width" />
<asp:TextBox ID="txtChartWidth" runat="server" />
<asp:Label runat="server" AssociatedControlID="txtChartHeight" Text="Height" />
<asp:TextBox ID="txtChartHeight" runat="server" />
<asp:Label runat="server" AssociatedControlID="txtChartCss" Text="CSS class" />
<asp:TextBox ID="txtChartCss" runat="server" />
<asp:DropDownList ID="ddlLegendType" runat="server"><asp:ListItem Value="BOTTOM" Text="Legend below" /><asp:ListItem Value="RIGHT" Text="Legend at the right" /><asp:ListItem Value="NONE" Text="No legend" /></asp:DropDownList>
<asp:CheckBox ID="chkAddPct" runat="server" Text="Percentages" />
<asp:Label runat="server" AssociatedControlID="ddlGroupBy" Text="Grouped by" />
<asp:DropDownList ID="ddlGroupBy" runat="server" />
<asp:DropDownList ID="ddlValuesSource" runat="server"><asp:ListItem Value="COUNT" Text="Count" /><asp:ListItem Value="SUM" Text="Sum" /><asp:ListItem Value="MAX" Text="Maximum" /><asp:ListItem Value="MIN" Text="Minimum" /><asp:ListItem Value="AVG" Text="Average" /></asp:DropDownList>
<asp:Label runat="server" AssociatedControlID="ddlValuesField" Text="of" />
<asp:DropDownList ID="ddlValuesField" runat="server" />
<asp:Button ID="btnAddChart" runat="server" CausesValidation="false" />
<asp:GridView ID="grdCharts" runat="server" AutoGenerateColumns="false"><Columns>
<asp:BoundField DataField="Title" /><asp:BoundField DataField="ChartType" /><asp:BoundField DataField="GroupByField" /><asp:BoundField DataField="ValuesSource" />
<asp:TemplateField><ItemTemplate><asp:LinkButton ID="lnkDelete" runat="server" CommandName="DeleteItem" CommandArgument='<%# Eval("Identifier") %>' CausesValidation="false" Text="Delete" /></ItemTemplate></asp:TemplateField>
</Columns></asp:GridView>
</asp:Panel>
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" onclick="CancelEdit();" />
</asp:Content>
