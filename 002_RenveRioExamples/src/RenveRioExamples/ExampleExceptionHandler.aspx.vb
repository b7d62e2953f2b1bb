Imports MeltaNix.RenveRio

Namespace RenveRioExamples
Partial Class ExampleExceptionHandler : Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim returnPath As String = Request.QueryString("renverioerrorpath")

        If (returnPath IsNot Nothing) Then
            ' With ApplicationPath "/app", "/app/x.aspx" loses five characters and becomes
            ' "x.aspx"; a root "/" application is excluded here so only its single leading slash
            ' is dropped.
            If (returnPath.StartsWith(Request.ApplicationPath) AndAlso Request.ApplicationPath <> "/") Then
                returnPath = returnPath.Remove(0, Request.ApplicationPath.Length + 1)
            ElseIf (returnPath.StartsWith("/")) Then
                returnPath = returnPath.Remove(0, 1)
            End If

            ' The return link is enabled only for a relative path.
            If IsLocalPath(returnPath) Then
                hlReturn.Enabled = True
                hlReturn.NavigateUrl = returnPath
            End If
        End If

        Dim upload As Upload = UploadsManager.GetUpload(Request.QueryString("UploadId"))
        ' returnPath may be Nothing here; it is encoded because it comes from the query string.
        lblResponse.Text = "An exception occurred on <b>" & Server.HtmlEncode(returnPath) & "</b><br />"

        If upload IsNot Nothing AndAlso (upload.LastError IsNot Nothing) Then
            lblResponse.Text += upload.LastError.Message

            upload.Dispose()
        End If
    End Sub

    Private Shared Function IsLocalPath(ByVal url As String) As Boolean
        Dim start As Integer = 0
        ' Leading spaces and control characters are skipped before the first real character is
        ' checked.
        While start < url.Length AndAlso url(start) <= " "c
            start += 1
        End While
        ' A leading "/" or "\" is rejected, which also covers "//host".
        If start < url.Length AndAlso (url(start) = "/"c OrElse url(start) = "\"c) Then Return False

        Dim colon As Integer = url.IndexOf(":"c)
        If colon < 0 Then Return True

        Dim separator As Integer = url.IndexOfAny(New Char() {"/"c, "?"c, "#"c})
        Return separator >= 0 AndAlso separator < colon
    End Function
End Class
End Namespace
