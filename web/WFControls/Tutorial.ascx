<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.Tutorial" %>
