<%@ WebHandler Language="C#" Class="DrataVia.ValdaRex.BaseModules.UI.NewsHandler" %>
