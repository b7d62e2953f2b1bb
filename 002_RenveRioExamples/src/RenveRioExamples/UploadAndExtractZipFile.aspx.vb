Imports System
Imports ICSharpCode.SharpZipLib.Zip

Namespace RenveRioExamples
Public Class UploadAndExtractZipFile

    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblResponse.Text = ""

        ' Get associated Upload object instance (uploaded)
        Dim u As MeltaNix.RenveRio.Upload = MeltaNix.RenveRio.UploadsManager.GetUpload()

        Dim uploadFolder As String = Server.MapPath("") + "\UploadedFiles\"

        ' Check for Upload object state
        If Not (u Is Nothing) AndAlso u.Status.State = MeltaNix.RenveRio.UploadState.Complete Then
            ' Working with files if any file were uploaded
            Dim i As Integer
            For i = 0 To u.UploadedFiles.Count - 1
                ' Get i-th file
                Dim uploadFile As MeltaNix.RenveRio.UploadedFile = u.UploadedFiles(i)

                ' Check if User selected unziping file option
                If ckbUnZip.Checked Then
                    ' Create new FastZip sharpzip instance
                    Dim uzip As New FastZip()
                    Try

                        uzip.ExtractZip(uploadFile.StoredFileName, uploadFolder, "")
                        lblResponse.Text += "File <b>" + Server.HtmlEncode(uploadFile.QualifiedFileName) + "</b> was uploaded and extracted successfully"
                    Catch ex As Exception
                        lblResponse.Text += "File is extracted unsuccessfully!"
                    End Try
                Else
                    ' Saves the file by default to your application Virtual path
                    ' with replacing file if file with the same name is already saved there
                    uploadFile.SaveAs(uploadFolder + uploadFile.QualifiedFileName, True)

                    lblResponse.Text += "File uploaded successfully: <br />"
                    lblResponse.Text += "File was saved as: " + Server.HtmlEncode(uploadFile.StoredFileName) + "<br />"
                    ' Note: Be sure HTML-encoding file name while displaying it
                    lblResponse.Text += "Client file name: " + Server.HtmlEncode(uploadFile.ClientFileName) + "<br />"
                    lblResponse.Text += "Content type: " + Server.HtmlEncode(uploadFile.ContentType) + "<br />"
                    lblResponse.Text += "File size: " + CStr(uploadFile.ContentLength) + "<br /><br />"
                End If
            Next
        Else
            ' Output error message since the upload is not successful
            lblResponse.Text += "Upload is unsuccessful! <br />"
            ' Outputs additional information on error if any
            If Not (u Is Nothing) AndAlso u.LastError IsNot Nothing Then
                lblResponse.Text += "Upload state: " + u.Status.State.ToString() + "<br />"
                lblResponse.Text += "An error was occurred: " + u.LastError.Message
            End If
        End If
    End Sub

End Class
End Namespace
