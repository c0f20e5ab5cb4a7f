<%@ Page Language="C#" AutoEventWireup="false" Inherits="VB.MultiAFFormJVM" %>
<html>
<head><title>ActiveFile: MultiAFFormJVM</title></head>
<body>
  <form id="Form1" runat="server">
    <asp:Panel id="Panel1" runat="server">
      <asp:HyperLink id="HyperLink1" runat="server" NavigateUrl="MultiAFFormJVM.aspx?action=uploadDir::root">Root folder</asp:HyperLink>
      <asp:HyperLink id="Hlinkdir" runat="server" NavigateUrl="MultiAFFormJVM.aspx">Current folder</asp:HyperLink>
      <a href="MultiAFFormJVM.aspx?action=zip::root">Zip this folder</a>
      <asp:DataGrid id="DataGrid1" runat="server" AutoGenerateColumns="false">
        <Columns>
          <asp:HyperLinkColumn HeaderText="Name" DataTextField="FName" DataNavigateUrlField="HLink" DataNavigateUrlFormatString="?action={0}" />
          <asp:BoundColumn HeaderText="Type" DataField="FType" />
          <asp:BoundColumn HeaderText="Size" DataField="FSize" />
          <asp:BoundColumn HeaderText="Date" DataField="FDate" />
        </Columns>
      </asp:DataGrid>
    </asp:Panel>
  </form>
  <form method="post" enctype="multipart/form-data" action="Upload.aspx">
    <input type="file" name="FILE" /> <input type="submit" value="Upload to this folder" />
  </form>
</body>
</html>
