' Copies of the built web root, run by the stand-in host: one with the site's own Web.config (the live module,
' refused by the licence check) and one whose Web.config loads the test-only module in its place.
Public Module Sites
    Public ReadOnly WebRoot As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/RenveRioExamples"))

    Private ReadOnly liveSite As New Lazy(Of Site)(Function() New Site(WebRoot, File.ReadAllText(Path.Combine(WebRoot, "Web.config"))))

    ' The SQL Server stand-in that the behind site's connection string points at.
    Public ReadOnly Sql As New Stubs.SqlServer(0, "renverio", "renverio", Path.Combine(WebRoot, "App_Data", "UploadedFiles.sql"))

    Private ReadOnly behindSite As New Lazy(Of Site)(
        Function()
            Sql.Start()
            Return New Site(WebRoot, File.ReadAllText(Path.Combine(WebRoot, "Web.config")) _
                .Replace("MeltaNix.RenveRio.RenveRioModule, MeltaNix.RenveRio", "MeltaNix.RenveRio.Tests.BehindTheCheckModule, MeltaNix.RenveRio.Tests") _
                .Replace("/tmp/RenveRioUploads", "@TEMP@").Replace("127.0.0.1,14330", "127.0.0.1," & Sql.Port))
        End Function)

    Public ReadOnly Property Live As Site
        Get
            Return liveSite.Value
        End Get
    End Property

    Public ReadOnly Property Behind As Site
        Get
            Return behindSite.Value
        End Get
    End Property
End Module
