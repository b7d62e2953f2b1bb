Imports System
Namespace RenveRioExamples
Public Class UploadMultipleFiles
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        If (Request.HttpMethod.ToLower() = "post") AndAlso (Request.ContentType.IndexOf("multipart/form-data") <> -1) Then
            Response.ClearContent()
            ' Get associated Upload object instance (uploaded)
            Dim u As MeltaNix.RenveRio.Upload = MeltaNix.RenveRio.UploadsManager.GetUpload()

            Dim uploadFolder As String = Server.MapPath("") + "\UploadedFiles\"

            ' Check for Upload object state
            If Not (u Is Nothing) AndAlso u.Status.State = MeltaNix.RenveRio.UploadState.Complete Then
                ' Working with files if any file were uploaded
                If u.UploadedFiles.Count > 0 Then
                    Dim i As Integer
                    Dim uploadFile As MeltaNix.RenveRio.UploadedFile = u.UploadedFiles(i)

                    ' Saves the file by default to your application Virtual path
                    ' with replacing file if file with the same name is already saved there
                    uploadFile.SaveAs(uploadFolder + uploadFile.QualifiedFileName, True)

                    Response.Write(String.Format("The file {0} has been saved.", Server.HtmlEncode(uploadFile.QualifiedFileName)))
                End If
                If u.UploadedFiles.Count = 0 Then
                    Response.Write("You have not selected any file.")
                End If
            Else
                ' Output error message since the upload is not successful
                Response.Write("Upload is unsuccessful! <br />")
                ' Output any information about error if any
                If Not (u Is Nothing) AndAlso u.LastError IsNot Nothing Then
                    Response.Write("Upload state: " + u.Status.State.ToString() + "<br />")
                    Response.Write("An error was occurred: " + u.LastError.Message)
                End If
            End If

            Response.[End]()
        End If
    End Sub

End Class
End Namespace
