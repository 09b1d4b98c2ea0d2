<%@ Control Language="C#" AutoEventWireup="false" Inherits="SELVILOR.Alvitix.Lorvavex.AlvitixOfflineForm" %>
