<%@ Page AutoEventWireup="false" Inherits="RenveRioExamples.ExampleExceptionHandler" %>
<html>
<head><title>Upload error</title></head>
<body>
<form id="Form1" runat="server">
<asp:Label id="lblResponse" runat="server" />
<p><asp:HyperLink id="hlReturn" runat="server" Enabled="false" Text="Return" /></p>
</form>
</body>
</html>
