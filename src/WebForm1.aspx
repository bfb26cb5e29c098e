<%@ Page AutoEventWireup="false" Codebehind="WebForm1.aspx.vb" Inherits="XLBulkUpload.WebForm1" %>
<!DOCTYPE html>
<html>
<head><title>Provider file upload</title></head>
<body>
  <form id="Form1" method="post" enctype="multipart/form-data" runat="server">
    <asp:Panel id="pnlUpload" runat="server">
      <asp:Literal id="litUploadFile" runat="server" Text="Provider file (CSV: IfProv, License): " />
      <input id="txtFileToUpload" type="file" runat="server" />
      <input id="btnUpLoad" type="submit" value="Upload" runat="server" />
    </asp:Panel>
    <asp:Panel id="pnlProcessing" runat="server" />
    <asp:Label id="lblError" runat="server" ForeColor="Red" />
  </form>
</body>
</html>
