<%@ Page AutoEventWireup="false" Inherits="RenveRioExamples.ChangeUploadEnvironment" %>
<html>
<head><title>Change the upload environment</title></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
<p>Images only (jpg, jpeg, gif, png), 10 MB at most.</p>
<p><input type="file" name="file1" /><br /><input type="file" name="file2" /></p>
<p><asp:Button id="Button1" runat="server" Text="Upload" /></p>
<asp:Label id="lblResponse" runat="server" />
</form>
<script type="text/javascript">
document.getElementById('Form1').action = 'ChangeUploadEnvironment.aspx?UploadId=<%= UploadIdentifier %>';
</script>
</body>
</html>
