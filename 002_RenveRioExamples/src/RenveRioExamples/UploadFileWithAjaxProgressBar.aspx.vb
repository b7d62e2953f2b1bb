Imports System
Imports MeltaNix.RenveRio
Namespace RenveRioExamples
Public Class UploadFileWithAjaxProgressBar
    Inherits System.Web.UI.Page
    Implements System.Web.UI.ICallbackEventHandler

    ''' <summary>
    ''' Upload id taken from the last callback argument and used by GetCallbackResult to look up the
    ''' upload.
    ''' </summary>
    Private callBackParam As String

    ''' <summary>
    ''' Set only when the callback argument is a "DELETE" request; for a plain upload id it stays
    ''' unset, so GetCallbackResult reports status instead of deleting.
    ''' </summary>
    Private asyncAction As String

    ''' <summary>
    ''' Page load event
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Builds the client script call that posts "arg" to RaiseCallbackEvent asynchronously and
        ' hands the string from GetCallbackResult to the client function OnResponseLoaded, with
        ' "context" passed through unchanged.
        Dim cbReference As String = Page.ClientScript.GetCallbackEventReference(Me, "arg", "OnResponseLoaded", "context", True)
        Dim cbScript As String = "function CallServer(arg, context){ " & cbReference & ";}"
        ' Registers the CallServer wrapper once under that key so page script can start a
        ' callback.
        Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "CallServer", cbScript, True)
    End Sub
    ''' <summary>
    ''' Parses "DELETE--sep--abc" into action "DELETE" and id "abc"; an argument containing the
    ''' separator with any other action or part count sets neither field, and one without the
    ''' separator is taken whole as the id.
    ''' </summary>
    Public Sub RaiseCallbackEvent(ByVal eventArgument As String) Implements System.Web.UI.ICallbackEventHandler.RaiseCallbackEvent
        If eventArgument.IndexOf("--sep--") <> -1 Then
            Dim vals As String() = eventArgument.Split(New String() {"--sep--"}, StringSplitOptions.None)
            If vals.Length = 2 AndAlso vals(0) = "DELETE" Then
                asyncAction = vals(0)
                callBackParam = vals(1)
            End If
        Else
            callBackParam = eventArgument
        End If
    End Sub

    Public Function GetCallbackResult() As String Implements System.Web.UI.ICallbackEventHandler.GetCallbackResult
        Dim u As MeltaNix.RenveRio.Upload = MeltaNix.RenveRio.UploadsManager.GetUpload(callBackParam)
        ' Only a failed upload gets special handling; in every other state the JSON status at the
        ' end is returned, even when a delete was requested.
        If u.Status.State = UploadState.Failed Then

            If asyncAction = "DELETE" Then
                If Not (u Is Nothing) Then
                    u.Dispose()
                End If
                Return "DELETED"
            Else
                If u.LastError IsNot Nothing Then
                    ' The client can split this reply on the same separator to get the error text.
                    Return "FAILED--sep--" + u.LastError.Message
                Else
                    Return "FAILED--sep--" + "Exception is thrown during upload."
                End If
            End If
        End If
        ' Progress polling from the client receives this JSON status string.
        Return u.GetStatusInJSON()

    End Function
    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        lblResponse.Text = ""

        ' The upload is identified by the UploadId query string parameter of the posting request.
        Dim uploadId As String = Request.QueryString("UploadId")

        ' Get associated Upload object instance (uploaded)
        Dim u As MeltaNix.RenveRio.Upload = MeltaNix.RenveRio.UploadsManager.GetUpload(uploadId)
        ' Server.MapPath("") resolves to the physical folder of the current page, so files land in
        ' its UploadedFiles subfolder.
        Dim uploadFolder As String = Server.MapPath("") + "\UploadedFiles\"

        ' Check for Upload object state
        If Not (u Is Nothing) AndAlso u.Status.State = MeltaNix.RenveRio.UploadState.Complete Then
            ' Working with files if any file were uploaded
            Dim i As Integer
            For i = 0 To u.UploadedFiles.Count - 1
                ' Get i-th file
                Dim uploadFile As MeltaNix.RenveRio.UploadedFile = u.UploadedFiles(i)

                ' Saves the file by default to your application Virtual path
                ' with replacing file if file with the same name is already saved there
                uploadFile.SaveAs(uploadFolder + uploadFile.QualifiedFileName, True)

                lblResponse.Text += "File uploaded successfully: <br />"
                lblResponse.Text += "File was saved as: " + Server.HtmlEncode(uploadFile.StoredFileName) + "<br />"
                ' Note: Be sure HTML-encoding file name while displaying it
                lblResponse.Text += "Client file name: " + Server.HtmlEncode(uploadFile.ClientFileName) + "<br />"
                lblResponse.Text += "Content type: " + Server.HtmlEncode(uploadFile.ContentType) + "<br />"
                lblResponse.Text += "File size: " + CStr(uploadFile.ContentLength) + "<br /><br />"
            Next
            ' A complete upload with no files skips the loop and only shows this message.
            If u.UploadedFiles.Count = 0 Then
                lblResponse.Text += "You doesn't selected any file."
            End If

        Else
            ' Output error message since the upload is not successful
            lblResponse.Text += "Upload is unsuccessful! <br />"
            ' Output any information about error if any
            If Not (u Is Nothing) AndAlso u.LastError IsNot Nothing Then
                ' State and error text are shown only when the upload was found and has a recorded
                ' error.
                lblResponse.Text += "Upload state: " + u.Status.State.ToString() + "<br />"
                lblResponse.Text += "An error was occurred: " + u.LastError.Message
            End If
        End If
    End Sub
End Class
End Namespace
