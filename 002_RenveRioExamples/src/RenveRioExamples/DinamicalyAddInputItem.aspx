<%@ Page AutoEventWireup="false" Inherits="RenveRioExamples.DinamicalyAddInputItem" %>
<html>
<head><title>Dynamically add input items</title></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
<div id="inputs"><input type="file" name="file1" /></div>
<p><input type="button" value="Add a file" onclick="addInput()" /></p>
<p>Comment: <input type="text" name="comment" /></p>
<p><input type="submit" value="Upload" /></p>
<asp:Label id="lblResponse" runat="server" />
</form>
<script type="text/javascript">
function addInput() {
    var box = document.getElementById('inputs');
    var input = document.createElement('input');
    input.type = 'file';
    input.name = 'file' + (box.getElementsByTagName('input').length + 1);
    box.appendChild(document.createElement('br'));
    box.appendChild(input);
}
</script>
</body>
</html>
