// Posts the page's form into the hidden frame under a new UploadId; the progress pages poll CallServer(id) meanwhile.
var uploadId, poller;
function startUpload(page, resultId, poll) {
    uploadId = new Date().getTime().toString() + Math.floor(Math.random() * 1000000);
    var form = document.forms[0];
    form.action = page + '?UploadId=' + uploadId;
    form.target = 'uploadFrame';
    document.getElementById('uploadFrame').onload = function () {
        clearInterval(poller);
        if (poll) CallServer(uploadId, '');
        var doc = this.contentWindow.document, label = doc.getElementById(resultId);
        document.getElementById('result').innerHTML = (label || doc.body).innerHTML;
    };
    if (poll) poller = setInterval(function () { CallServer(uploadId, ''); }, 500);
    return true;
}
function OnResponseLoaded(result) {
    var progress = document.getElementById('progress');
    if (result.indexOf('FAILED--sep--') == 0) { clearInterval(poller); progress.innerHTML = result.substring(13); return; }
    if (result == '') return;
    var status = eval('(' + result + ')');
    progress.innerHTML = status.State + ': ' + status.PercentsDone + '% (' + status.UploadedBytes + ' of ' + status.TotalBytes + ' bytes)';
}
