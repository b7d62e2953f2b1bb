<%@ Page AutoEventWireup="false" Inherits="RenveRioExamples._Default" %>
<html>
<head><title>RenveRio examples</title></head>
<body>
<form id="Form1" runat="server">
<h1>RenveRio examples</h1>
<ul>
<li><a href="SimpleFileUpload.aspx">Simple file upload</a></li>
<li><a href="UploadMultipleFiles.aspx">Upload multiple files</a></li>
<li><a href="DinamicalyAddInputItem.aspx">Dynamically add input items</a></li>
<li><a href="UploadFileWithAjaxProgressBar.aspx">Upload a file with an AJAX progress bar</a></li>
<li><a href="AjaxFileUploadWithAjaxProgressBar.aspx">AJAX file upload with an AJAX progress bar</a></li>
<li><a href="ChangeUploadEnvironment.aspx">Change the upload environment</a></li>
<li><a href="UploadWithoutPageReload.aspx">Upload without page reload</a></li>
<li><a href="UploadAndExtractZipFile.aspx">Upload and extract a zip file</a></li>
<li><a href="SaveLargFileToSQLBLOB.aspx">Save a large file to a SQL BLOB</a></li>
<li><a href="StatusInfoJSONFormat.aspx?UploadId=example">Status of an upload as JSON</a></li>
</ul>
</form>
</body>
</html>
