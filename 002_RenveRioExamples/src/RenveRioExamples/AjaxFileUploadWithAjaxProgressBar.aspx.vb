Imports MeltaNix.RenveRio

Namespace RenveRioExamples
Partial Class AjaxFileUploadWithAjaxProgressBar : Inherits System.Web.UI.Page
    Implements System.Web.UI.ICallbackEventHandler

#Region "Service Methods"
    Private callBackParam As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Prepare and render a javascript function, which can be called from client JS
        Dim cbReference As String = Page.ClientScript.GetCallbackEventReference(Me, "arg", "OnResponseLoaded", "context", True)
        Dim cbScript As String = "function CallServer(arg, context){ " & cbReference & ";}"

        Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "CallServer", cbScript, True)
    End Sub

    'Callback method. Just retrieve uploads progress information in JSON format
    Public Function GetCallbackResult() As String Implements System.Web.UI.ICallbackEventHandler.GetCallbackResult
        Dim upload As Upload = UploadsManager.GetUpload(callBackParam)
        If upload IsNot Nothing Then
            If (upload.Status.State <> UploadState.Cancelled) Then
                Return upload.GetStatusInJSON
            Else
                Dim response As String
                If (upload.LastError Is Nothing) Then
                    response = "FAILED--sep--Exception is thrown during upload."
                Else
                    response = "FAILED--sep--" & upload.LastError.Message
                End If

                upload.CancelUpload(True)
                upload.Dispose()

                Return response
            End If
        End If

        Return ""
    End Function

    'RaiseCallbackEvent is executed before GetCallbackResult and actually just initialize a value
    'for callBackParam variable, which will be used into the GetCallbackResult method 
    Public Sub RaiseCallbackEvent(ByVal eventArgument As String) Implements System.Web.UI.ICallbackEventHandler.RaiseCallbackEvent
        callBackParam = eventArgument
    End Sub
#End Region

#Region "UploadButton Click"
    'This event handler is executed only when:
    '1. Click event on the Button1 is initiated by clicking on the Button1 with Id="uplButton" 
    '2. Client calling of __doPostBack('uplButton', ''); JS fucntion is performed

    Protected Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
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
    End Sub
#End Region
End Class
End Namespace
