Imports System.IO
Imports MeltaNix.RenveRio

Namespace RenveRioExamples
''' <summary>
''' Web form that reports on an upload after the form posts back; the page's normal markup is only
''' rendered on the first, non-postback request.
''' </summary>
Public Class UploadWithoutPageReload
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' On postback, looks up the upload named by the UploadId query value, saves each received file
    ''' into the UploadedFiles folder next to the page, writes a report and stops the response.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        If IsPostBack Then
            Dim UploadId As String = Request.QueryString("UploadId")
            Dim CurrentUpload As Upload = UploadsManager.GetUpload(UploadId)
            ' The trailing backslash survives Path.GetFullPath and makes the prefix check below
            ' reject sibling folders such as UploadedFilesX.
            Dim SaveToDir As String = Server.MapPath("") + "\UploadedFiles\"

            If Not CurrentUpload Is Nothing AndAlso CurrentUpload.Status.State = UploadState.Complete Then
                For i As Integer = 0 To CurrentUpload.UploadedFiles.Count - 1
                    Dim File As UploadedFile = CurrentUpload.UploadedFiles(i)
                    Dim BaseDir As String = Path.GetFullPath(SaveToDir)
                    ' Path.GetFileName keeps only the last segment of the client's name, so
                    ' "C:\docs\a.txt" becomes BaseDir + "a.txt".
                    Dim TargetPath As String = Path.GetFullPath(Path.Combine(BaseDir, Path.GetFileName(File.QualifiedFileName)))

                    ' Saves only when the resolved path starts with BaseDir (ignoring case) and is
                    ' longer than it; any other name is skipped without a message.
                    If TargetPath.Length > BaseDir.Length AndAlso String.Compare(TargetPath, 0, BaseDir, 0, BaseDir.Length, True) = 0 Then
                        File.SaveAs(TargetPath, True)
                        Response.Write("File uploaded successfully: <br />")
                        Response.Write("File was saved as: " + Server.HtmlEncode(File.StoredFileName) + "<br />")
                        Response.Write("Client file name: " + Server.HtmlEncode(File.ClientFileName) + "<br />")
                        Response.Write("Content type: " + Server.HtmlEncode(File.ContentType) + "<br />")
                        Response.Write("File size: " + CStr(File.ContentLength) + "<br /><br />")
                    End If
                Next
                ' Written once after the loop, even when no file was saved.
                Response.Write("Comment: " + Server.HtmlEncode(CurrentUpload.FormElements("comment")) + "<br /><br />")
                ' Counts received files, not saved ones, so a skipped file still avoids this
                ' message.
                If CurrentUpload.UploadedFiles.Count = 0 Then
                    Response.Write("You doesn't selected any file.")
                End If
            Else
                ' Reached when no upload matches the id or it has not reached Complete state;
                ' details appear only when LastError is set.
                Response.Write("Upload is unsuccessful! <br />")
                If Not CurrentUpload Is Nothing AndAlso Not CurrentUpload.LastError Is Nothing Then
                    Response.Write("Upload state: " + CurrentUpload.Status.State.ToString() + "<br />")
                    Response.Write("An error was occurred: " + CurrentUpload.LastError.Message)
                End If
            End If

            ' Ends the request here, so only the written report reaches the browser.
            Response.End()
        End If
    End Sub
End Class
End Namespace
