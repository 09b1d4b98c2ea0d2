<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.SocialMessage" %>
<%@ Register TagPrefix="vrc" Namespace="DrataVia.ValdaRex.Controls" Assembly="DrataVia.ValdaRex.Controls" %>
<div class="social-message">
<vrc:UserAvatar ID="avatar" runat="server" />
<div class="social-header"><asp:Literal ID="lTitle" runat="server" /> <asp:Label ID="lSubject" runat="server" CssClass="social-subject" /></div>
<div class="social-body"><asp:Literal ID="lMessage" runat="server" /></div>
<div class="social-time"><asp:Literal ID="lTime" runat="server" /> <asp:Literal ID="timeDiff" runat="server" /></div>
<asp:HiddenField ID="readField" runat="server" />
<div class="social-actions">
<asp:LinkButton ID="lnkLike" runat="server" OnClick="Like_Click" />
<asp:LinkButton ID="lnkComments" runat="server" OnClick="Comments_Click" />
<asp:LinkButton ID="lnkUnread" runat="server" OnClick="Unread_Click" />
<asp:LinkButton ID="lnkFlagged" runat="server" OnClick="Flag_Click" />
<asp:LinkButton ID="lnkRemove" runat="server" OnClick="Remove_Click" />
</div>
<asp:PlaceHolder ID="phComments" runat="server" Visible="false">
<asp:PlaceHolder ID="phLoadAll" runat="server" Visible="false"><asp:LinkButton ID="lnkLoadPrevious" runat="server" OnClick="LoadPrevious_Click" /></asp:PlaceHolder>
<asp:Repeater ID="rptComments" runat="server"><ItemTemplate><div class="social-comment">
<vrc:UserAvatar ID="msgCommentAvatar" runat="server" />
<asp:Literal ID="msgComment" runat="server" />
<asp:LinkButton ID="lnkRemoveComment" runat="server" OnClick="RemoveComment_Click" />
</div></ItemTemplate></asp:Repeater>
<div class="social-reply"><asp:TextBox ID="txtComment" runat="server" TextMode="MultiLine" /> <asp:Button ID="bntComment" runat="server" OnClick="Comment_Click" /></div>
</asp:PlaceHolder>
</div>
