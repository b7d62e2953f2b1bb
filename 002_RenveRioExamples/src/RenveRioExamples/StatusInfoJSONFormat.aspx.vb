Imports System
Namespace RenveRioExamples
Public Class StatusInfoJSONFormat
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
        Response.CacheControl = "No-cache"
        Response.Expires = -1

        Dim uploadId As String = Request.QueryString("UploadId")
        Dim u As MeltaNix.RenveRio.Upload = MeltaNix.RenveRio.UploadsManager.GetUpload(uploadId)
        ' Outputs JSON string with upload status information
        Response.Write(u.GetStatusInJSON())
    End Sub
End Class
End Namespace
