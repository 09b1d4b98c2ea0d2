<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.Window" %>
<iframe id="F<%= FrameName %>" name="D<%= FrameName %>" src="<%= HttpUtility.HtmlAttributeEncode(IEAddress) %>" width="<%= HttpUtility.HtmlAttributeEncode(Width) %>" height="<%= HttpUtility.HtmlAttributeEncode(Height) %>" frameborder="0"></iframe>
