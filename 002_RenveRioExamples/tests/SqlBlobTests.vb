' SaveLargFileToSQLBLOB.aspx behind the licence check, against the SQL Server stand-in.
Public Class SqlBlobTests
    <Fact>
    Public Sub AFileIsStoredInChunksAndDownloadedBackOrSavedWhenTheServerIsDown()
        Dim data As Byte() = Multipart.Data(20000, 9)
        Dim form As Response = Behind.Get("SaveLargFileToSQLBLOB.aspx")
        ' the link clicked before any upload: no row, nothing is sent
        Dim none As Response = Behind.Post("SaveLargFileToSQLBLOB.aspx", Site.Postback(form, "lnkButton"))
        Assert.Equal(200, none.Status)
        ' Clicking before any upload yields an empty body.
        Assert.Empty(none.Body)

        ' The upload goes to the database, so no copy may appear in UploadedFiles.
        Dim stored As Response = Behind.Post("SaveLargFileToSQLBLOB.aspx", Site.Postback(form).File("file1", "blob&.bin", "application/x-b", data).Field("Button1", "Upload"))
        Assert.Contains("File uploaded successfully and saved to a data base. Download", stored.Text)
        Assert.Contains(">blob&amp;.bin</a>", stored.Text)
        Assert.False(File.Exists(Path.Combine(Behind.Root, "UploadedFiles", "blob&.bin")))

        ' Posts the link back from the page after upload, so the download uses the state of that
        ' response; the header carries the raw name.
        Dim download As Response = Behind.Post("SaveLargFileToSQLBLOB.aspx", Site.Postback(stored, "lnkButton"))
        Assert.Equal("attachment; filename=""blob&.bin""", download.Headers("Content-Disposition"))
        Assert.Equal(data, download.Body)

        ' Stopped only after the download succeeds, so the steps above still have the server; the
        ' next upload must then fall back to disk.
        Sql.Stop()
        Dim page As String = Behind.Post("SaveLargFileToSQLBLOB.aspx", Site.Postback(form).File("file1", "down.bin", "application/x-b; name=""down""", data).Field("Button1", "Upload")).Text
        ' Only checks that the error label holds some text, since the database error message is
        ' not fixed.
        Assert.Matches("<span id=""lblSQLReadWriteError"">[^<]+</span>", page)
        Assert.Contains("Content type: application/x-b; name=&quot;down&quot;<br />", page)
        ' With the database unreachable, the page saves the file to UploadedFiles instead.
        Assert.Equal(data, File.ReadAllBytes(Path.Combine(Behind.Root, "UploadedFiles", "down.bin")))
    End Sub
End Class
