<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.SocialMessage" %>
<%@ Register TagPrefix="vrc" Namespace="DrataVia.ValdaRex.Controls" Assembly="DrataVia.ValdaRex.Controls" %>
<vrc:UserAvatar ID="avatar" runat="server" />
<asp:Literal ID="lTitle" runat="server" />
<asp:Label ID="lSubject" runat="server" />
<asp:Literal ID="lMessage" runat="server" />
<asp:Literal ID="lTime" runat="server" />
<asp:Literal ID="timeDiff" runat="server" />
<asp:HiddenField ID="readField" runat="server" />
<asp:LinkButton ID="lnkLike" runat="server" />
<asp:LinkButton ID="lnkComments" runat="server" />
<asp:LinkButton ID="lnkUnread" runat="server" />
<asp:LinkButton ID="lnkFlagged" runat="server" />
<asp:LinkButton ID="lnkRemove" runat="server" />
<asp:PlaceHolder ID="phComments" runat="server" />
<asp:PlaceHolder ID="phLoadAll" runat="server" />
<asp:LinkButton ID="lnkLoadPrevious" runat="server" />
<asp:Repeater ID="rptComments" runat="server" />
<asp:TextBox ID="txtComment" runat="server" />
<asp:Button ID="bntComment" runat="server" />
