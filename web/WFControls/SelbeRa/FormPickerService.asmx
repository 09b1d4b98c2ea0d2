<%@ WebService Language="C#" Class="DrataVia.SelbeRa.UI.FormPickerService" %>
