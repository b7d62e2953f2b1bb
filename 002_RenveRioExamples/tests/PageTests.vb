Imports ICSharpCode.SharpZipLib.Zip

' The pages' own work after an upload, behind the licence check (the test-only module in place of RenveRioModule).
Public Class PageTests
    ''' <summary>
    ''' Ends in CRLF, so comparing the saved bytes also checks that line endings come through
    ''' unchanged.
    ''' </summary>
    Private Shared ReadOnly Text1 As Byte() = Encoding.UTF8.GetBytes("first file" & vbCrLf)
    Private Shared ReadOnly Data2 As Byte() = Multipart.Data(40000, 7)

    ''' <summary>
    ''' File.ReadAllBytes throws when the file is absent, so a page that did not save fails here
    ''' rather than comparing empty data.
    ''' </summary>
    Private Shared Function Saved(name As String) As Byte()
        Return File.ReadAllBytes(Path.Combine(Behind.Root, "UploadedFiles", name))
    End Function

    ' A file name with "&" and a content type with quotes, which the pages write HTML-encoded.
    Private Const Quoted As String = "text/plain; charset=""utf-8"""

    ''' <summary>
    ''' Appends to the Multipart it is given, so it can extend a form started by Site.Postback. The
    ''' prefix keeps each test's names apart in the shared UploadedFiles folder: "simple" gives
    ''' simple&amp;1.txt, simple2.bin and "simple comment".
    ''' </summary>
    Private Shared Function TwoFiles(m As Multipart, prefix As String) As Multipart
        Return m.File("file1", prefix & "&1.txt", Quoted, Text1).File("file2", prefix & "2.bin", "application/x-b", Data2).Field("comment", prefix & " comment")
    End Function

    Private Shared Sub AssertListed(page As String, prefix As String)
        Assert.Contains("Client file name: " & prefix & "&amp;1.txt", page)
        Assert.Contains("Client file name: " & prefix & "2.bin", page)
        Assert.Contains("Content type: text/plain; charset=&quot;utf-8&quot;<br />", page)
        ' "&amp;1.txt" does not contain "&1.txt" as a substring, so this proves the raw name never
        ' reaches the HTML while the encoded one does.
        Assert.DoesNotContain("&1.txt", page)
        ' The file is stored under the raw client name, not the HTML-encoded one shown on the
        ' page.
        Assert.Equal(Text1, Saved(prefix & "&1.txt"))
        Assert.Equal(Data2, Saved(prefix & "2.bin"))
    End Sub

    <Fact>
    Public Sub SimpleFileUploadSavesAndListsTheFiles()
        Dim page As String = Behind.Post("SimpleFileUpload.aspx", TwoFiles(New Multipart(), "simple")).Text
        AssertListed(page, "simple")
        Assert.Contains("Comment: simple comment", page)
    End Sub

    <Fact>
    Public Sub DinamicalyAddInputItemUploadsOnPostback()
        ' The multipart starts from the page fetched by GET, so the postback carries that page's
        ' form state before the files are added.
        Dim m As Multipart = TwoFiles(Site.Postback(Behind.Get("DinamicalyAddInputItem.aspx")), "dynamic")
        Dim page As String = Behind.Post("DinamicalyAddInputItem.aspx", m).Text
        AssertListed(page, "dynamic")
        Assert.Contains("Comment: dynamic comment", page)
    End Sub

    <Fact>
    Public Sub UploadMultipleFilesAnswersEachFile()
        Dim r As Response = Behind.Post("UploadMultipleFiles.aspx", New Multipart().File("file", "each&.txt", "text/plain", Text1))
        Assert.Equal("The file each&amp;.txt has been saved.", r.Text)
        Assert.Equal(Text1, Saved("each&.txt"))
        ' A part with an empty file name counts as no selection and gets the message below instead
        ' of a save.
        r = Behind.Post("UploadMultipleFiles.aspx", New Multipart().File("file", "", "application/octet-stream", New Byte() {}))
        Assert.Equal("You have not selected any file.", r.Text)
    End Sub

    <Theory>
    <InlineData("UploadFileWithAjaxProgressBar")>
    <InlineData("AjaxFileUploadWithAjaxProgressBar")>
    Public Sub ProgressPagesListTheFilesAndCallServerAnswersComplete(name As String)
        ' Each theory case gets its own id so the two pages never read each other's upload status.
        Dim id As String = name & "-id"
        Dim m As Multipart = TwoFiles(Site.Postback(Behind.Get(name & ".aspx")), name).Field("Button1", "Upload")
        AssertListed(Behind.Post(name & ".aspx?UploadId=" & id, m).Text, name)
        ' The same callback that reports Initializing on the live site reports Complete here,
        ' because the id names an upload that has finished.
        Dim r As Response = Behind.PostForm(name & ".aspx", "__VIEWSTATE=&__CALLBACKID=__Page&__CALLBACKPARAM=" & id)
        Assert.Contains("{ ""UploadID"": """ & id & """, ""State"": ""Complete""", r.Text)
    End Sub

    <Fact>
    Public Sub AjaxFileUploadReportsACancelledUpload()
        Dim m As Multipart = TwoFiles(Site.Postback(Behind.Get("AjaxFileUploadWithAjaxProgressBar.aspx")), "cancelled").Field("Button1", "Upload")
        ' The extra argument is 100 more than the encoded body's length; the callback that follows
        ' then reports this id as FAILED.
        Behind.Post("AjaxFileUploadWithAjaxProgressBar.aspx?UploadId=cancelled", m, m.ToArray().Length + 100)
        Dim r As Response = Behind.PostForm("AjaxFileUploadWithAjaxProgressBar.aspx", "__VIEWSTATE=&__CALLBACKID=__Page&__CALLBACKPARAM=cancelled")
        Assert.Contains("FAILED--sep--Exception is thrown during upload.", r.Text)
    End Sub

    <Fact>
    Public Sub ChangeUploadEnvironmentTakesImagesOnlyAndSendsTooLongUploadsToTheHandler()
        Dim form As Response = Behind.Get("ChangeUploadEnvironment.aspx")
        Dim marker As String = "ChangeUploadEnvironment.aspx?UploadId="
        ' Takes the 36 characters after the marker as the id that the form's own action uses, so
        ' the post below matches the page's upload.
        Dim id As String = form.Text.Substring(form.Text.IndexOf(marker) + marker.Length, 36)
        Dim m As Multipart = Site.Postback(form).File("file1", "picture.png", "image/png; name=""picture""", Data2) _
            .File("file2", "notes.txt", Quoted, Text1).Field("Button1", "Upload")
        Dim page As String = Behind.Post(marker & id, m).Text
        Assert.Contains("Client file name: picture.png<br />Content type: image/png; name=&quot;picture&quot;", page)
        Assert.Contains("File was rejected by application policy: <br />Client file name: notes.txt<br />Content type: text/plain; charset=&quot;utf-8&quot;", page)
        Assert.Equal(Data2, Saved("picture.png"))
        ' The rejected text file is listed on the page but never written to disk.
        Assert.False(File.Exists(Path.Combine(Behind.Root, "UploadedFiles", "notes.txt")))

        form = Behind.Get("ChangeUploadEnvironment.aspx")
        id = form.Text.Substring(form.Text.IndexOf(marker) + marker.Length, 36)
        ' A VB array bound of 10485760 gives 10,485,761 zero bytes, big enough for the request to
        ' be refused as too long.
        m = Site.Postback(form).File("file1", "huge.png", "image/png", New Byte(10485760) {}).Field("Button1", "Upload")
        Dim r As Response = Behind.Post(marker & id, m)
        Assert.Equal(302, r.Status)
        ' The Location starts with "/", which is trimmed so Behind.Get receives a relative path.
        Dim handler As String = Behind.Get(r.Headers("Location").TrimStart("/"c)).Text
        Assert.Contains("Maximum request length exceeded", handler)
        Assert.Contains("href=""ChangeUploadEnvironment.aspx""", handler)
    End Sub

    <Fact>
    Public Sub ExampleExceptionHandlerGivesNoLinkToAForeignPage()
        Dim page As String = Behind.Get("ExampleExceptionHandler.aspx?renverioerrorpath=http://elsewhere.example/&UploadId=foreign").Text
        Assert.Contains("An exception occurred on <b>http://elsewhere.example/</b>", page)
        ' The foreign address is shown as text, but no return link of any kind is written.
        Assert.DoesNotContain("href=", page)
    End Sub

    <Fact>
    Public Sub UploadWithoutPageReloadWritesTheResultOnly()
        Dim m As Multipart = TwoFiles(Site.Postback(Behind.Get("UploadWithoutPageReload.aspx")), "noreload")
        Dim page As String = Behind.Post("UploadWithoutPageReload.aspx?UploadId=noreload", m).Text
        Assert.StartsWith("File uploaded successfully: <br />", page)
        AssertListed(page, "noreload")
        Assert.EndsWith("Comment: noreload comment<br /><br />", page)

        ' an uploaded page is served as it was sent, not run
        Dim source As Byte() = Encoding.UTF8.GetBytes("<%= 6 * 7 %>")
        m = Site.Postback(Behind.Get("UploadWithoutPageReload.aspx")).File("file1", "run.aspx", "text/plain", source)
        Behind.Post("UploadWithoutPageReload.aspx?UploadId=noreload-page", m)
        ' Stored byte for byte, as sent.
        Assert.Equal(source, Saved("run.aspx"))
        Assert.Equal(source, Behind.Get("UploadedFiles/run.aspx").Body)
    End Sub

    <Fact>
    Public Sub UploadAndExtractZipFileExtractsOrSavesTheZip()
        Dim zipped As New MemoryStream()
        Using zip As New ZipOutputStream(zipped)
            ' Disposing the ZipOutputStream at End Using finishes the archive; IsStreamOwner =
            ' False keeps the MemoryStream open so ToArray can be reused below.
            zip.IsStreamOwner = False
            zip.PutNextEntry(New ZipEntry("inner.txt"))
            zip.Write(Text1, 0, Text1.Length)
        End Using
        Dim form As Response = Behind.Get("UploadAndExtractZipFile.aspx")
        ' "on" is what a checked checkbox posts, which selects extraction instead of saving the
        ' zip.
        Dim m As Multipart = Site.Postback(form).File("file1", "a&b.zip", "application/zip", zipped.ToArray()).Field("ckbUnZip", "on").Field("Button1", "Upload")
        Assert.Contains("File <b>a&amp;b.zip</b> was uploaded and extracted successfully", Behind.Post("UploadAndExtractZipFile.aspx", m).Text)
        Assert.Equal(Text1, Saved("inner.txt"))
        ' Must come before the second post, which does save archive.zip.
        Assert.False(File.Exists(Path.Combine(Behind.Root, "UploadedFiles", "archive.zip")))
        ' Without the ckbUnZip field the box counts as unchecked, so the archive is saved whole.
        m = Site.Postback(form).File("file1", "archive.zip", "application/zip; name=""archive""", zipped.ToArray()).Field("Button1", "Upload")
        Assert.Contains("Client file name: archive.zip<br />Content type: application/zip; name=&quot;archive&quot;", Behind.Post("UploadAndExtractZipFile.aspx", m).Text)
        Assert.Equal(zipped.ToArray(), Saved("archive.zip"))
    End Sub
End Class
