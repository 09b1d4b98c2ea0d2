<%@ WebHandler Language="C#" Class="DrataVia.WFWorkflow.Services.StartItem" %>
