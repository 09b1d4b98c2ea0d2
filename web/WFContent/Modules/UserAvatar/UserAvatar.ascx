<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.UserAvatar" %>
