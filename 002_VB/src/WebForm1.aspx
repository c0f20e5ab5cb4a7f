<%@ Page Language="C#" AutoEventWireup="false" Inherits="VB.WebForm1" %>
<html>
<head><title>WebForm1</title></head>
<body><form id="Form1" runat="server"></form></body>
</html>
