<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.ConfigFrame" %>
<h4><asp:Literal ID="ltitle" runat="server" /></h4>
<asp:Label ID="noselection" runat="server" />
<asp:HiddenField ID="txtHidden" runat="server" />
<asp:Panel ID="pnlPagina" runat="server">
<asp:PlaceHolder ID="pnlGeral" runat="server">
<p><asp:Label ID="lblApelido" runat="server" /> <asp:TextBox ID="txtApelido" runat="server" /></p>
<p><asp:Label ID="lblToolTip" runat="server" /> <asp:TextBox ID="txtToolTip" runat="server" /></p>
</asp:PlaceHolder>
<asp:Panel ID="pnlSensibleData" runat="server"><p><asp:Label ID="lblsensivel" runat="server" /> <asp:DropDownList ID="ddlSensivel" runat="server"><asp:ListItem Value="True" /><asp:ListItem Value="False" Selected="true" /></asp:DropDownList></p></asp:Panel>
<asp:Panel ID="pnlTituloForm" runat="server"><p><asp:Button ID="btnCampos" runat="server" /></p></asp:Panel>
<asp:Panel ID="pnOpenChildInline" runat="server"><p><asp:Label ID="lblOpenChildInline" runat="server" /> <asp:DropDownList ID="ddlOpenChildInline" runat="server"><asp:ListItem Value="True" /><asp:ListItem Value="False" Selected="true" /></asp:DropDownList></p></asp:Panel>
<asp:PlaceHolder ID="pnlSubSize" runat="server">
<p><asp:Label ID="lblWindowWidth" runat="server" /> <asp:TextBox ID="txtWindowWidth" runat="server" /></p>
<p><asp:Label ID="lblWindowHeight" runat="server" /> <asp:TextBox ID="txtWindowHeight" runat="server" /></p>
<p><asp:Label ID="lblSaveParent" runat="server" /> <asp:DropDownList ID="ddlSaveParent" runat="server"><asp:ListItem Value="True" /><asp:ListItem Value="False" Selected="true" /></asp:DropDownList></p>
</asp:PlaceHolder>
<asp:Panel ID="pnlMask" runat="server"><p><asp:Label ID="lblMask" runat="server" /> <asp:TextBox ID="txtMask" runat="server" /></p></asp:Panel>
<asp:Panel ID="pnlPlaceHolder" runat="server"><p><asp:Label ID="lblPlaceHolder" runat="server" /> <asp:TextBox ID="txtPlaceHolder" runat="server" /></p></asp:Panel>
<asp:Panel ID="pnlFileName" runat="server"><p><asp:Label ID="lblFileName" runat="server" /> <asp:TextBox ID="txtFileName" runat="server" /></p></asp:Panel>
<asp:PlaceHolder ID="pnlRadioCheck" runat="server">
<p><asp:Label ID="lblRepeatColums" runat="server" /> <asp:TextBox ID="txtNumColunas" runat="server" /></p>
<asp:PlaceHolder ID="pnlRepeatDirection" runat="server"><p><asp:Label ID="lblRepeatDirection" runat="server" /> <asp:DropDownList ID="dplRepeatDirection" runat="server"><asp:ListItem Value="Horizontal" /><asp:ListItem Value="Vertical" Selected="true" /></asp:DropDownList></p></asp:PlaceHolder>
<p><asp:Label ID="lblRepeatLayout" runat="server" /></p>
</asp:PlaceHolder>
<asp:Panel ID="pnlItems" runat="server">
<p><asp:Button ID="btnCollection" runat="server" /></p>
<p><asp:Label ID="lblOrderByText" runat="server" /> <asp:DropDownList ID="ddlOrderByText" runat="server"><asp:ListItem Value="True" /><asp:ListItem Value="False" Selected="true" /></asp:DropDownList></p>
<p><asp:Label ID="lblSelPor" runat="server" /> <asp:DropDownList ID="dplSelPor" runat="server"><asp:ListItem Value="Text" /><asp:ListItem Value="Value" Selected="true" /></asp:DropDownList></p>
</asp:Panel>
<asp:Panel ID="pnlText" runat="server"><p><asp:Label ID="lblText" runat="server" /> <asp:TextBox ID="txtText" runat="server" /></p></asp:Panel>
<asp:PlaceHolder ID="pnlHtmlConfig" runat="server">
<p><asp:Label ID="lblControlMode" runat="server" /> <asp:DropDownList ID="ddlControlMode" runat="server"><asp:ListItem Value="NORMAL" Text="Normal" Selected="true" /><asp:ListItem Value="ASC" /><asp:ListItem Value="DESC" /></asp:DropDownList></p>
<p><asp:Label ID="lblTemplateMsgBoard" runat="server" /> <asp:DropDownList ID="ddlTemplateMsgBoard" runat="server" Enabled="false" /></p>
<p><asp:Label ID="lblTemplateMsgBoardCont" runat="server" /> <asp:DropDownList ID="ddlTemplateMsgBoardCont" runat="server" Enabled="false" /></p>
</asp:PlaceHolder>
<asp:Panel ID="pnlDefaultVisibility" runat="server"><p><asp:Label ID="lblDefaultVisibility" runat="server" /> <asp:DropDownList ID="ddlDefaultVisibility" runat="server"><asp:ListItem Value="True" Selected="true" /><asp:ListItem Value="False" /></asp:DropDownList></p></asp:Panel>
<asp:Panel ID="pnlMaxLenght" runat="server"><p><asp:Label ID="lblMaxLenght" runat="server" /> <asp:TextBox ID="txtMaxLenght" runat="server" /></p></asp:Panel>
<asp:PlaceHolder ID="pnlHabilitado" runat="server"><p><asp:Label ID="lblHabilitado" runat="server" /> <asp:DropDownList ID="dplEnable" runat="server"><asp:ListItem Value="True" Selected="true" /><asp:ListItem Value="False" /></asp:DropDownList></p></asp:PlaceHolder>
<asp:Panel ID="pnlReadOnly" runat="server"><p><asp:Label ID="lblReadOnly" runat="server" /> <asp:DropDownList ID="dplReadOnly" runat="server"><asp:ListItem Value="True" /><asp:ListItem Value="False" Selected="true" /></asp:DropDownList></p></asp:Panel>
<asp:Panel ID="pnlDisableAfterEdit" runat="server"><p><asp:Label ID="lblDisableAfterEdit" runat="server" /> <asp:DropDownList ID="dplDisableAfterEdit" runat="server"><asp:ListItem Value="True" /><asp:ListItem Value="False" Selected="true" /></asp:DropDownList></p></asp:Panel>
<asp:Panel ID="pnlObrigatorio" runat="server">
<p><asp:Label ID="lblObrigatorio" runat="server" /> <asp:DropDownList ID="dplObrigatorio" runat="server"><asp:ListItem Value="True" /><asp:ListItem Value="False" Selected="true" /></asp:DropDownList></p>
<p><asp:Label ID="lblObrigatorioMsg" runat="server" /> <asp:TextBox ID="txtObrigatorioMsg" runat="server" /></p>
</asp:Panel>
<asp:Panel ID="pnlDataSource" runat="server"><p><asp:Button ID="btnDataSource" runat="server" /></p></asp:Panel>
<asp:Panel ID="pnlExtentions" runat="server"><p><asp:Label ID="lblExtentions" runat="server" /> <asp:TextBox ID="txtExtentions" runat="server" /></p></asp:Panel>
<asp:Panel ID="pnlRows" runat="server"><p><asp:Label ID="lblRows" runat="server" /> <asp:TextBox ID="txtRows" runat="server" /></p></asp:Panel>
<asp:Panel ID="pnlSelectionMode" runat="server"><p><asp:Label ID="lblSelectionMode" runat="server" /> <asp:DropDownList ID="dplSelectionMode" runat="server"><asp:ListItem Value="Single" Selected="true" /><asp:ListItem Value="Multiple" /></asp:DropDownList></p></asp:Panel>
<asp:PlaceHolder ID="pnlTextBox" runat="server">
<p><asp:Button ID="btnValidacao" runat="server" /></p>
<p><asp:Label ID="lblValidacaoMsg" runat="server" /> <asp:TextBox ID="txtValidacaoMsg" runat="server" /></p>
<p><asp:Label ID="lblTextMode" runat="server" /> <asp:DropDownList ID="dplTextMode" runat="server"><asp:ListItem Value="SingleLine" Selected="true" /><asp:ListItem Value="MultiLine" /><asp:ListItem Value="Password" /></asp:DropDownList></p>
</asp:PlaceHolder>
<asp:Panel ID="pnlFormGrid" runat="server">
<p><asp:Label ID="lblCanInsert" runat="server" /> <asp:DropDownList ID="ddlGridCanInsert" runat="server"><asp:ListItem Value="True" Selected="true" /><asp:ListItem Value="False" /></asp:DropDownList></p>
<p><asp:Label ID="lblCanUpdate" runat="server" /> <asp:DropDownList ID="ddlGridCanUpdate" runat="server"><asp:ListItem Value="True" Selected="true" /><asp:ListItem Value="False" /></asp:DropDownList></p>
<p><asp:Label ID="lblCanDelete" runat="server" /> <asp:DropDownList ID="ddlGridCanDelete" runat="server"><asp:ListItem Value="True" /><asp:ListItem Value="False" Selected="true" /></asp:DropDownList></p>
</asp:Panel>
<asp:Panel ID="pnlAcessar" runat="server"><p><asp:Button ID="btnAcessa" runat="server" /></p></asp:Panel>
<asp:Panel ID="pnlEditar" runat="server"><p><asp:Button ID="btnEdita" runat="server" /></p></asp:Panel>
<asp:Panel ID="pnlExcluir" runat="server"><p><asp:Button ID="btnExclui" runat="server" /></p></asp:Panel>
<asp:Panel ID="pnlFormGridFormula" runat="server"><p><asp:Button ID="btnGridFormula" runat="server" /></p></asp:Panel>
</asp:Panel>
