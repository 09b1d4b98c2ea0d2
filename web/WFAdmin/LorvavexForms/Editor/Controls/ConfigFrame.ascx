<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.ConfigFrame" %>
<%@ Register TagPrefix="lfe" Namespace="Lorvavex.Forms.Engine.ServerControls" Assembly="Lorvavex.Forms.Engine" %>
<asp:Literal ID="ltitle" runat="server" />
<asp:Label ID="noselection" runat="server" />
<asp:Panel ID="pnlPagina" runat="server">
<asp:Label ID="lblApelido" runat="server" />
<asp:TextBox ID="txtApelido" runat="server" />
<asp:Label ID="lbltitulo" runat="server" />
<asp:TextBox ID="txtTitulo" runat="server" />
<asp:Panel ID="pnlSensibleData" runat="server">
<asp:Label ID="lblsensivel" runat="server" />
<asp:DropDownList ID="ddlSensivel" runat="server"><asp:ListItem Value="True" /><asp:ListItem Value="False" /></asp:DropDownList>
</asp:Panel>
<asp:Panel ID="pnlDefaultValue" runat="server">
<asp:Label ID="defValueLbl" runat="server" />
<lfe:FormsContextPicker ID="ctxDefaultValue" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlFormFields" runat="server">
<asp:Button ID="btnCampos" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlTooltip" runat="server">
<asp:Label ID="lblToolTip" runat="server" />
<asp:TextBox ID="txtToolTip" runat="server" />
</asp:Panel>
<asp:PlaceHolder ID="phTextBox" runat="server">
<asp:Panel ID="detMask" runat="server">
<asp:Label ID="lblMask" runat="server" />
<asp:TextBox ID="txtMask" runat="server" />
</asp:Panel>
<asp:Panel ID="detPlaceHolder" runat="server">
<asp:Label ID="lblPlaceHolder" runat="server" />
<asp:TextBox ID="txtPlaceHolder" runat="server" />
</asp:Panel>
<asp:Button ID="btnValidacao" runat="server" />
<asp:Label ID="lblTextMode" runat="server" />
<asp:DropDownList ID="ddlTextMode" runat="server"><asp:ListItem Value="SingleLine" /><asp:ListItem Value="MultiLine" /><asp:ListItem Value="Password" /></asp:DropDownList>
<div id="dettextrows" runat="server">
<asp:Label ID="lblRows" runat="server" />
<asp:TextBox ID="txtRows" runat="server" />
</div>
</asp:PlaceHolder>
<asp:PlaceHolder ID="phFileControls" runat="server">
<asp:Label ID="lblFileName" runat="server" />
<asp:TextBox ID="txtFileName" runat="server" />
<asp:Label ID="lblExtentions" runat="server" />
<asp:TextBox ID="txtExtensoes" runat="server" />
</asp:PlaceHolder>
<asp:Panel ID="pnlRepeatColumns" runat="server">
<asp:Label ID="lblRepeatColums" runat="server" />
<asp:TextBox ID="txtRepeatColums" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlRepeatDirection" runat="server">
<asp:Label ID="lblRepeatDirection" runat="server" />
<asp:DropDownList ID="ddlRepeatDirection" runat="server"><asp:ListItem Value="Horizontal" /><asp:ListItem Value="Vertical" /></asp:DropDownList>
</asp:Panel>
<asp:PlaceHolder ID="phItems" runat="server">
<asp:Button ID="btnCollection" runat="server" />
<asp:Label ID="lblOrderByText" runat="server" />
<asp:DropDownList ID="ddlSorted" runat="server"><asp:ListItem Value="True" /><asp:ListItem Value="False" /></asp:DropDownList>
<asp:Label ID="lblSelPor" runat="server" />
<asp:DropDownList ID="ddlSelectBy" runat="server"><asp:ListItem Value="Value" /><asp:ListItem Value="Text" /></asp:DropDownList>
</asp:PlaceHolder>
<asp:Panel ID="pnlDataSource" runat="server">
<asp:Button ID="btnDataSource" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlAutoComplete" runat="server">
<asp:Label ID="lblAutoComplete" runat="server" />
<asp:DropDownList ID="ddlAutoComplete" runat="server"><asp:ListItem Value="False" /><asp:ListItem Value="True" /></asp:DropDownList>
</asp:Panel>
<asp:PlaceHolder ID="phHtmlConfig" runat="server">
<asp:Label ID="lblControlMode" runat="server" />
<asp:DropDownList ID="ddlMsgBoardMode" runat="server"><asp:ListItem Value="NORMAL" /><asp:ListItem Value="ASC" /><asp:ListItem Value="DESC" /></asp:DropDownList>
<asp:Label ID="lblTemplateMsgBoard" runat="server" />
<asp:DropDownList ID="ddlTemplateMsgBoard" runat="server" />
<asp:Label ID="lblTemplateMsgBoardCont" runat="server" />
<asp:DropDownList ID="ddlTemplateMsgBoardCont" runat="server" />
</asp:PlaceHolder>
<asp:Panel ID="pnlDefaultVisibility" runat="server">
<asp:Label ID="lblDefaultVisibility" runat="server" />
<asp:DropDownList ID="ddlDefaultVisibility" runat="server"><asp:ListItem Value="True" /><asp:ListItem Value="False" /></asp:DropDownList>
</asp:Panel>
<asp:Panel ID="pnlDIVControls" runat="server">
<asp:Label ID="lblVisibilityMode" runat="server" />
<asp:DropDownList ID="ddlVisibilityMode" runat="server"><asp:ListItem Value="DIV" /><asp:ListItem Value="HIDDENDIV" /><asp:ListItem Value="FIELDSET" /><asp:ListItem Value="CONDITIONAL" /></asp:DropDownList>
<asp:Label ID="lblConditionalShow" runat="server" />
<lfe:FormsContextPicker ID="ctxConditionalShow" runat="server" />
</asp:Panel>
<asp:PlaceHolder ID="phContentControls" runat="server">
<asp:Label ID="lblHabilitado" runat="server" />
<asp:DropDownList ID="ddlEnabled" runat="server"><asp:ListItem Value="True" /><asp:ListItem Value="False" /></asp:DropDownList>
<asp:Label ID="lblDisableAfterEdit" runat="server" />
<asp:DropDownList ID="ddlDisableAfterEdit" runat="server"><asp:ListItem Value="True" /><asp:ListItem Value="False" /></asp:DropDownList>
<asp:Label ID="lblObrigatorio" runat="server" />
<asp:DropDownList ID="ddlObrigatorio" runat="server"><asp:ListItem Value="True" /><asp:ListItem Value="False" /></asp:DropDownList>
<asp:Label ID="lblObrigatorioMsg" runat="server" />
<asp:TextBox ID="txtObrigatorioMsg" runat="server" />
</asp:PlaceHolder>
<asp:PlaceHolder ID="pnlDBMaxLenght" runat="server">
<asp:Label ID="lblDBMaxLenght" runat="server" />
<asp:TextBox ID="txtDBMaxLenght" runat="server" />
</asp:PlaceHolder>
<asp:Panel ID="pnlSelectionMode" runat="server">
<asp:Label ID="lblSelectionMode" runat="server" />
<asp:DropDownList ID="ddlSelectionMode" runat="server"><asp:ListItem Value="Single" /><asp:ListItem Value="Multiple" /></asp:DropDownList>
</asp:Panel>
<asp:PlaceHolder ID="phFormChild" runat="server">
<asp:Label ID="lblChildMode" runat="server" />
<asp:DropDownList ID="ddlChildMode" runat="server"><asp:ListItem Value="POPUP" /><asp:ListItem Value="INLINETOP" /><asp:ListItem Value="INLINEOVER" /><asp:ListItem Value="GRID" /></asp:DropDownList>
<asp:Label ID="lblWindowWidth" runat="server" />
<asp:TextBox ID="txtWindowWidth" runat="server" />
<asp:Label ID="lblWindowHeight" runat="server" />
<asp:TextBox ID="txtWindowHeight" runat="server" />
<asp:Label ID="lblSaveParent" runat="server" />
<asp:DropDownList ID="ddlSaveParent" runat="server"><asp:ListItem Value="NO" /><asp:ListItem Value="YESNOVALIDATION" /><asp:ListItem Value="YESWITHVALIDATION" /></asp:DropDownList>
<asp:Label ID="lblAddText" runat="server" />
<asp:TextBox ID="txtAddText" runat="server" />
</asp:PlaceHolder>
<asp:Panel ID="pnlAcessar" runat="server">
<asp:Button ID="btnAcessa" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlEditar" runat="server">
<asp:Button ID="btnEdita" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlExcluir" runat="server">
<asp:Button ID="btnExclui" runat="server" />
</asp:Panel>
</asp:Panel>
<asp:HiddenField ID="txtHidden" runat="server" />
<asp:HiddenField ID="hidConfig" runat="server" />
