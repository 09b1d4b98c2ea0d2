<%@ WebService Language="C#" Class="DrataVia.SelbeRa.Toolbox.Web.UI.SelbeRaFormulas" %>
