<%@ WebService Language="C#" Class="DrataVia.SelbeRa.UI.FormPicker1" %>
