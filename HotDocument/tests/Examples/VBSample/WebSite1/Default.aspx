<%@ Page Language="VB" AutoEventWireup="false" CodeFile="Default.aspx.vb" Inherits="_Default" %>
<html><body><form id="form1" runat="server"><asp:Label ID="lblHello" runat="server" /></form></body></html>
