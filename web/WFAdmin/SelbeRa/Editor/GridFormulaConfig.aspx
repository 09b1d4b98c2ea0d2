<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.GridFormulaConfig" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:Literal ID="litTitle" runat="server" />
<asp:Literal ID="litDesc1" runat="server" />
<asp:TextBox ID="txtFormula" runat="server" />
<asp:Label ID="lblValidation" runat="server" />
<asp:Literal ID="litDesc2" runat="server" />
<asp:Literal ID="litDesc3" runat="server" />
<asp:Literal ID="litAdd" runat="server" />
<asp:Literal ID="litSub" runat="server" />
<asp:Literal ID="litMult" runat="server" />
<asp:Literal ID="litDiv" runat="server" />
<asp:Literal ID="litMod" runat="server" />
<asp:Literal ID="litGrp" runat="server" />
<asp:Repeater ID="rptFields" runat="server" />
<asp:Button ID="btnSave" runat="server" />
<asp:Button ID="btnCancel" runat="server" />
</form>
</body>
</html>
