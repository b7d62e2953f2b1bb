<%@ Page AutoEventWireup="false" Inherits="RenveRioExamples.AjaxFileUploadWithAjaxProgressBar" %>
<html>
<head><title>AjaxFileUploadWithAjaxProgressBar</title><script type="text/javascript" src="upload.js"></script></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
<p><input type="file" name="file1" /><br /><input type="file" name="file2" /></p>
<p><asp:Button id="Button1" runat="server" Text="Upload" OnClientClick="return startUpload('AjaxFileUploadWithAjaxProgressBar.aspx', 'lblResponse', true);" /></p>
<div id="progress"></div>
<asp:Label id="lblResponse" runat="server" />
</form>
<div id="result"></div>
<iframe id="uploadFrame" name="uploadFrame" style="display:none"></iframe>
</body>
</html>
