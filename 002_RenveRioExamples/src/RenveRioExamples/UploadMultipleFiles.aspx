<%@ Page AutoEventWireup="false" Inherits="RenveRioExamples.UploadMultipleFiles" %>
<html>
<head><title>Upload multiple files</title></head>
<body>
<form id="Form1" runat="server">
<p><input type="file" id="files" multiple="multiple" /> <input type="button" value="Upload" onclick="uploadAll()" /></p>
<ul id="answers"></ul>
</form>
<script type="text/javascript">
function uploadAll() {
    var files = document.getElementById('files').files;
    for (var i = 0; i < files.length; i++) {
        var data = new FormData();
        data.append('file', files[i]);
        var xhr = new XMLHttpRequest();
        xhr.open('POST', 'UploadMultipleFiles.aspx');
        xhr.onload = function () {
            var li = document.createElement('li');
            li.innerHTML = this.responseText;
            document.getElementById('answers').appendChild(li);
        };
        xhr.send(data);
    }
}
</script>
</body>
</html>
