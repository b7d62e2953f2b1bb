<%@ Page AutoEventWireup="false" Inherits="RenveRioExamples.UploadAndExtractZipFile" %>
<html>
<head><title>Upload and extract a zip file</title></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
<p><input type="file" name="file1" /></p>
<p><asp:CheckBox id="ckbUnZip" runat="server" Text="Extract the zip file" /></p>
<p><asp:Button id="Button1" runat="server" Text="Upload" /></p>
<asp:Label id="lblResponse" runat="server" />
</form>
</body>
</html>
