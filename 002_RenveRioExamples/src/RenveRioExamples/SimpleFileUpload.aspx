<%@ Page AutoEventWireup="false" Inherits="RenveRioExamples.SimpleFileUpload" %>
<html>
<head><title>Simple file upload</title></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
<p><input type="file" name="file1" /><br /><input type="file" name="file2" /></p>
<p>Comment: <input type="text" name="comment" /></p>
<p><input type="submit" value="Upload" /></p>
<asp:Label id="lblResponse" runat="server" />
</form>
</body>
</html>
