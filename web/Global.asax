<%@ Application Language="C#" Inherits="DrataVia.ValdaRex.UI.Global_asax" %>
