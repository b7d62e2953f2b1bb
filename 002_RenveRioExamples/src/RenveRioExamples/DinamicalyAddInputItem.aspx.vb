Imports MeltaNix.RenveRio

Namespace RenveRioExamples
Partial Class DinamicalyAddInputItem : Inherits System.Web.UI.Page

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
        'If this page is reloaded as result of PostBack event
        If (IsPostBack) Then
            lblResponse.Text = ""

            'Here you obtain first AnyQuery upload or if not exist First PostBack upload
            Dim upload As Upload = UploadsManager.GetUpload()

            Dim path As String = (Server.MapPath("") & "\UploadedFiles\")

            If upload IsNot Nothing AndAlso (upload.Status.State = UploadState.Complete) Then
                For i As Integer = 0 To upload.UploadedFiles.Count - 1
                    Dim file As UploadedFile = upload.UploadedFiles(i)
                    file.SaveAs(path & file.QualifiedFileName, True)

                    lblResponse.Text += "File uploaded successfully: <br />"
                    lblResponse.Text += "File was saved as: " & Server.HtmlEncode(file.StoredFileName) & "<br />"
                    lblResponse.Text += "Client file name: " & Server.HtmlEncode(file.ClientFileName) & "<br />"
                    lblResponse.Text += "Content type: " & Server.HtmlEncode(file.ContentType) & "<br />"
                    lblResponse.Text += "File size: " & file.ContentLength & "<br /><br />"
                Next

                lblResponse.Text += "Comment: " & Server.HtmlEncode(upload.FormElements("comment")) & "<br /><br />"

                If upload.UploadedFiles.Count = 0 Then
                    lblResponse.Text += "You doesn't selected any file."
                End If
            Else
                lblResponse.Text += "Upload is unsuccessful! <br />"

                If upload IsNot Nothing AndAlso upload.LastError IsNot Nothing Then
                    lblResponse.Text += "Upload state: " & upload.Status.State.ToString & "<br />"
                    lblResponse.Text += "An error was occurred: " & upload.LastError.Message
                End If
            End If
        End If
    End Sub
End Class
End Namespace
