<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.Expressions" %>
<asp:Literal ID="litTitle" runat="server" />
<asp:Label ID="lblDSName" runat="server" />
<asp:TextBox ID="txtDSName" runat="server" />
<asp:RegularExpressionValidator ID="vlAlias" runat="server" ControlToValidate="txtDSName" ValidationExpression=".*" />
<asp:TextBox ID="txtFormula" runat="server" TextMode="MultiLine" />
<asp:Label ID="lblValidation" runat="server" />
<asp:Literal ID="litDesc1" runat="server" />
<asp:Literal ID="litDesc2" runat="server" />
<asp:Literal ID="litDesc3" runat="server" />
<asp:Literal ID="litFields" runat="server" />
<asp:Label ID="lblgrp" runat="server" />
<asp:Label ID="lblstart" runat="server" />
<asp:Label ID="lblend" runat="server" />
<asp:Label ID="lblmath" runat="server" />
<asp:Label ID="lbladd" runat="server" />
<asp:Label ID="lblsub" runat="server" />
<asp:Label ID="lblmult" runat="server" />
<asp:Label ID="lbldiv" runat="server" />
<asp:Label ID="lblmod" runat="server" />
<asp:Label ID="lblcomp" runat="server" />
<asp:Label ID="lblless" runat="server" />
<asp:Label ID="lblgt" runat="server" />
<asp:Label ID="lbllesseq" runat="server" />
<asp:Label ID="lblgteq" runat="server" />
<asp:Label ID="lbleq" runat="server" />
<asp:Label ID="lbldiff" runat="server" />
<asp:Label ID="lbllogic" runat="server" />
<asp:Label ID="lbland" runat="server" />
<asp:Label ID="lblor" runat="server" />
<asp:Repeater ID="rptFields" runat="server"><ItemTemplate><span class="field"><%# Container.DataItem %></span> </ItemTemplate></asp:Repeater>
