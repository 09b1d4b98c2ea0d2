<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ProcessDesigner" %>
<asp:Literal ID="litTranslation" runat="server" />
<script type="text/javascript">
var Lorvavex = Lorvavex || {};
Lorvavex.services = '<%= ResolveUrl("~/LorvavexServices/") %>';
Lorvavex.api = '<%= ResolveUrl("~/api/lorvavex/") %>';
Lorvavex.inactiveMessage = '<%= HttpUtility.JavaScriptStringEncode(InactiveMessage) %>';
</script>
<div id="wfdDesigner" class="process-designer">
<div class="designer-toolbar">
<label for="wfdName"><%= DrataVia.WFWorkflow.UI.ProcessDesignerResources.name %></label> <input type="text" id="wfdName" />
<button type="button" id="wfdSave"><%= DrataVia.WFWorkflow.UI.ProcessDesignerResources.save %></button>
<button type="button" id="wfdActivate"><%= DrataVia.WFWorkflow.UI.ProcessDesignerResources.activateDeactivateProcess %></button>
<span id="wfdStatus"></span>
</div>
<div class="designer-toolbar">
<select id="wfdModule"></select> <input type="text" id="wfdTitle" />
<button type="button" id="wfdAdd"></button>
<select id="wfdFrom"></select> <select id="wfdTo"></select> <input type="text" id="wfdLinkTitle" />
<button type="button" id="wfdLink"></button>
<button type="button" id="wfdRemove"><%= DrataVia.WFWorkflow.UI.ProcessDesignerResources.remove %></button>
</div>
<div id="wfdDrawing" style="position:relative;width:100%;height:600px;overflow:auto;border:1px solid #ccc"><svg id="wfdLines" style="position:absolute;left:0;top:0;width:3000px;height:3000px"></svg></div>
<ul id="wfdLinkList"></ul>
</div>
<script type="text/javascript" src="<%= VersionResource("~/WFResources/Themes/js/wf-designer.js") %>"></script>
