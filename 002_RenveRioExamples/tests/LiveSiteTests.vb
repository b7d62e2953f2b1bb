''' <summary>
''' Checks the site as its own Web.config sets it up, reached through Live. Every example page must
''' answer 200 and contain a marker from its form. A posted upload is refused with a redirect to the
''' exception page, which explains why, and no file is left behind. Both the status page and the
''' progress page's callback report an upload id that was never used as Initializing JSON.
''' </summary>
Public Class LiveSiteTests
    <Theory>
    <InlineData("Default.aspx", "SimpleFileUpload.aspx")>
    <InlineData("SimpleFileUpload.aspx", "id=""lblResponse""")>
    <InlineData("UploadMultipleFiles.aspx", "id=""Form1""")>
    <InlineData("DinamicalyAddInputItem.aspx", "id=""lblResponse""")>
    <InlineData("ExampleExceptionHandler.aspx?UploadId=none", "id=""hlReturn""")>
    <InlineData("UploadFileWithAjaxProgressBar.aspx", "function CallServer")>
    <InlineData("AjaxFileUploadWithAjaxProgressBar.aspx", "name=""Button1""")>
    <InlineData("ChangeUploadEnvironment.aspx", "ChangeUploadEnvironment.aspx?UploadId=")>
    <InlineData("UploadWithoutPageReload.aspx", "uploadFrame")>
    <InlineData("UploadAndExtractZipFile.aspx", "id=""ckbUnZip""")>
    <InlineData("SaveLargFileToSQLBLOB.aspx", "id=""lblSQLReadWriteError""")>
    Public Sub EveryPageAnswersWithItsControls(page As String, control As String)
        Dim r As Response = Live.Get(page)
        Assert.Equal(200, r.Status)
        ' Contains, not equality, so only the marker's presence counts; Default.aspx passes
        ' because it links to SimpleFileUpload.aspx.
        Assert.Contains(control, r.Text)
    End Sub

    <Fact>
    Public Sub AnUploadIsRefusedByTheLicenceAndTheErrorPageSaysWhy()
        Dim m As Multipart = New Multipart().File("file1", "a.txt", "text/plain", Encoding.UTF8.GetBytes("hello")).Field("comment", "hi")
        Dim r As Response = Live.Post("SimpleFileUpload.aspx", m)
        Assert.Equal(302, r.Status)
        Dim location As String = r.Headers("Location")
        Assert.Contains("ExampleExceptionHandler.aspx?renverioerrorpath=/SimpleFileUpload.aspx&UploadId=", location)
        ' Cuts the Location down to start at the page name, so whatever comes before it in the
        ' header is dropped before Live.Get.
        Dim page As String = Live.Get(location.Substring(location.IndexOf("ExampleExceptionHandler.aspx"))).Text
        Assert.Contains("RenveRio is not registered", page)
        Assert.Contains("href=""SimpleFileUpload.aspx""", page)
        ' Directory.GetFiles throws if UploadedFiles is missing, so this also needs that folder to
        ' exist under Live.Root.
        Assert.Empty(Directory.GetFiles(Path.Combine(Live.Root, "UploadedFiles"), "a.txt"))
    End Sub

    <Fact>
    Public Sub StatusInfoAnswersTheUploadsStatusAsJson()
        Dim r As Response = Live.Get("StatusInfoJSONFormat.aspx?UploadId=status-1")
        Assert.Equal(200, r.Status)
        Assert.StartsWith("{ ""UploadID"": ""status-1"", ""State"": ""Initializing""", r.Text)
        Assert.Equal(500, Live.Get("StatusInfoJSONFormat.aspx").Status)
    End Sub

    <Fact>
    Public Sub CallServerAnswersTheStatusAsJson()
        ' __CALLBACKID=__Page makes ASP.NET handle the post as a client callback to the page, and
        ' __CALLBACKPARAM carries the upload id that the JSON echoes.
        Dim r As Response = Live.PostForm("UploadFileWithAjaxProgressBar.aspx", "__VIEWSTATE=&__CALLBACKID=__Page&__CALLBACKPARAM=callback-1")
        Assert.Equal(200, r.Status)
        Assert.Contains("{ ""UploadID"": ""callback-1"", ""State"": ""Initializing""", r.Text)
    End Sub
End Class
