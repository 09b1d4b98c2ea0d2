<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.Window" %>
<iframe id="F<%: FrameName %>" name="D<%: FrameName %>" src="<%: IEAddress %>" width="<%: Width %>" height="<%: Height %>" frameborder="0"></iframe>
