<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.InicioProcesso" %>
<%@ Register TagPrefix="uc" TagName="LorvavexLoader" Src="~/WFContent/Modules/WFWorkflow/LorvavexLoader.ascx" %>
<asp:Label ID="lblnome" runat="server" />
<asp:PlaceHolder ID="phdescricao" runat="server" />
<asp:HyperLink ID="lnkprocesso" runat="server" />
<uc:LorvavexLoader ID="LorvavexLoader" runat="server" />
