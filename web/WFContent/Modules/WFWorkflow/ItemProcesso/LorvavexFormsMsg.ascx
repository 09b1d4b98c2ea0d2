<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.LorvavexFormsMsg" %>
<%@ Register TagPrefix="lfe" Namespace="Lorvavex.Forms.Engine.ServerControls" Assembly="Lorvavex.Forms.Engine" %>
<lfe:FormLoader ID="LorvavexFormContainer" runat="server" />
