<%@ Page AutoEventWireup="false" Inherits="RenveRioExamples.UploadWithoutPageReload" %>
<html>
<head><title>Upload without page reload</title><script type="text/javascript" src="upload.js"></script></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data" onsubmit="return startUpload('UploadWithoutPageReload.aspx', null, false);">
<p><input type="file" name="file1" /><br /><input type="file" name="file2" /></p>
<p>Comment: <input type="text" name="comment" /></p>
<p><input type="submit" value="Upload" /></p>
</form>
<div id="result"></div>
<iframe id="uploadFrame" name="uploadFrame" style="display:none"></iframe>
</body>
</html>
