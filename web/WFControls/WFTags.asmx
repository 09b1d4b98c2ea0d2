<%@ WebService Language="C#" Class="DrataVia.ValdaRex.UI.WFTags1" %>
