<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ProcessosFavoritos" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="uc" TagName="LorvavexLoader" Src="~/WFContent/Modules/WFWorkflow/LorvavexLoader.ascx" %>
<asp:HyperLink ID="lnkEditar" runat="server" />
<asp:Label ID="lblTitle" runat="server" />
<asp:Repeater ID="repLinks" runat="server" />
<asp:LinkButton ID="lnkRefresh" runat="server" />
<uc:LorvavexLoader ID="LorvavexLoader" runat="server" />
<wf:WindowManager ID="FavWindowManager" runat="server" />
<telerik:RadWindow ID="WFListFav" runat="server" />
