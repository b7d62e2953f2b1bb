Imports MeltaNix.RenveRio

Namespace RenveRioExamples
Partial Class ChangeUploadEnvironment : Inherits System.Web.UI.Page

    ' Use UploadIdentifier field to set and get different properties for a specified Upload object.
    Public UploadIdentifier As String = ""

#Region " Web Form Designer Generated Code "

    'CODEGEN: This method call is required by the Web Form Designer
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Generate the new Id, which will be passed to method, to get or create a new Upload 
        UploadIdentifier = Guid.NewGuid.ToString()

        ' get Upload object for current uploadId 
        Dim upload As Upload = UploadsManager.GetUpload(UploadIdentifier)

        ' Here the properties of the uploaded object are set 
        ' up to a smaller value than the default.

        ' Be sure not to set the MaxChunkLength value more than MaxRequestLength value. 
        ' Value for MaxRequestLength is always set in KB

        ' Set max request length value to 10Mb
        upload.Environment.MaxRequestLength = 10240

        upload.Environment.AllowedFileExtentions = "jpg,jpeg,gif,png"

        ' ThrowErrorsImmediately value is set to false. And therefore all exception information is
        ' saved in Upload object but the exception will not be thrown immediately. 
        upload.Environment.ThrowErrorsImmediately = False

        ' When a file won't be uploaded because of policy restrictions the Upload.onFileRejected event is 
        ' thrown. This event allow you to store the file somewhere e.g. into the database.
        ' A RejectionReason enumeration object defines the reason why file won't be uploaded

        ' AtribiuteNotAllowed item means - file extention is excluded by default config or by your settings
        ' In current example file extentions are specified were obtained from Environment object

        ' UploadAtributeNotAllowed item means - file can not be uploaded because this extention of file is
        ' not allowed and excluded by server policy.

        ' FileSizeExceeded item means - current file size is greater than allowed and was rejected.
        ' Be sure you set value of uploadContainer.Environment.MaxChunkLength more than zero and less than MaxRequestLength,
        ' otherwise this error will not be raised and rejected files will be missing.

        ' If uploadContainer.Environment.MaxChunkLength > uploadContainer.Environment.MaxRequestLength then both parameters will be set to 
        ' value of MaxRequestLength. And you will always have the FileSizeExceeded and RejectionReason.UploadRequestLengthExceeded exceptions

        ' Set URL to redirect client, when upload request exceeded MaxRequestLength value 
        upload.Environment.RenveRioRequestLengthExceededRedirect = "ExampleExceptionHandler.aspx"

    End Sub

#Region "UploadButton Click"

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        lblResponse.Text = ""

        'When you use a post-back button to load your page, you must obtain access to the upload 
        'in a fashion that is different than the earlier page load example
        'The safest approach is to query the request, if a query id is available

        'For performance reasons, AJAX Upload is modified to specifiy an explicit id in the query
        'If an id is not available AnyQuery requests are processed only if PostBack occurs.
        'This approach reduce the overload for all other requests

        'Also, you can call UploadsManager.GetUpload() without parameters. In this case
        'you will obtain a first valid AnyQuery Upload or if the method is called when PostBack 
        'occurs a first PostBack Upload

        Dim queryString As String = Request.QueryString("UploadId")
        Dim upload As Upload = UploadsManager.GetUpload(queryString)

        Dim path As String = (Server.MapPath("") & "\UploadedFiles\")

        If ((upload IsNot Nothing) AndAlso (upload.Status.State = UploadState.Complete)) Then
            For i As Integer = 0 To upload.UploadedFiles.Count - 1
                Dim file As UploadedFile = upload.UploadedFiles(i)
                file.SaveAs(path & file.QualifiedFileName, True)

                lblResponse.Text += "File uploaded successfully: <br />"
                lblResponse.Text += "File was saved as: " & Server.HtmlEncode(file.StoredFileName) & "<br />"
                lblResponse.Text += "Client file name: " & Server.HtmlEncode(file.ClientFileName) & "<br />"
                lblResponse.Text += "Content type: " & Server.HtmlEncode(file.ContentType) & "<br />"
                lblResponse.Text += "File size: " & file.ContentLength & "<br /><br />"
            Next

            For i As Integer = 0 To upload.RejectedFiles.Count - 1
                Dim rfile As RejectedFile = upload.RejectedFiles(i)

                lblResponse.Text += "File was rejected by application policy: <br />"
                lblResponse.Text += "Client file name: " & Server.HtmlEncode(rfile.ClientFileName) & "<br />"
                lblResponse.Text += "Content type: " & Server.HtmlEncode(rfile.ContentType) & "<br /><br />"
            Next

            If upload.UploadedFiles.Count = 0 AndAlso upload.RejectedFiles.Count = 0 Then
                lblResponse.Text += "You doesn't selected any file."
            End If
        Else
            lblResponse.Text += "Upload is unsuccessful! <br />"

            If upload IsNot Nothing AndAlso upload.LastError IsNot Nothing Then
                lblResponse.Text += "Upload state: " & upload.Status.State.ToString & "<br />"
                lblResponse.Text += "An error was occurred: " & upload.LastError.Message
            End If
        End If
    End Sub
#End Region
End Class
End Namespace
