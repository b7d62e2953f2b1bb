<%@ Page AutoEventWireup="false" Inherits="RenveRioExamples.SaveLargFileToSQLBLOB" %>
<html>
<head><title>Save a large file to a SQL BLOB</title></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
<p><input type="file" name="file1" /></p>
<p><asp:Button id="Button1" runat="server" Text="Upload" /></p>
<asp:Label id="lblResponse" runat="server" /><asp:LinkButton id="lnkButton" runat="server" />
<p><asp:Label id="lblSQLReadWriteError" runat="server" /></p>
</form>
</body>
</html>
