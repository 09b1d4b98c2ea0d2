<%@ WebService Language="C#" Class="DrataVia.WFWorkflow.UI.LorvavexToolbox" %>
