<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SeldaNia.UI.Download" %>
<!DOCTYPE html>
<html><head runat="server"></head><body><form runat="server">
<asp:DataGrid ID="GridExcel" runat="server" />
</form></body></html>
