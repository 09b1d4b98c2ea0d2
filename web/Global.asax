<%@ Application Language="C#" Inherits="DrataVia.WFWorkflow.UI.Global_asax" %>
