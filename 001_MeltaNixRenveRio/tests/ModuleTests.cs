using System;
using System.Collections;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using Microsoft.VisualStudio.WebHost;
using Xunit;

namespace MeltaNix.RenveRio.Tests
{
    public class ModuleTests
    {
        static readonly Lazy<Site> small = new Lazy<Site>(() => new Site("site", Site.Config(Site.Add("ChunkSize", "100") + Site.Add("UploadTTL", "1"))));

        static Multipart TwoFiles()
        {
            return new Multipart().File("f1", "a.txt", "text/plain", Multipart.Data(300, 1))
                .File("f2", "b.png", "image/png", Multipart.Data(200, 2)).Field("comment", "c");
        }

        /// <summary>Gives the upload of that id its own environment before its post, as ChangeUploadEnvironment does.</summary>
        static Response Post(string id, Multipart m, params string[] settings)
        {
            for (int i = 0; i < settings.Length; i += 2)
                small.Value.Call(typeof(ModuleTests), nameof(Prepare), id, settings[i], settings[i + 1]);
            return small.Value.Post("Echo.aspx?UploadId=" + id, m);
        }

        public static void Prepare(string id, string property, string value)
        {
            PropertyInfo p = typeof(UploadEnvironment).GetProperty(property);
            p.SetValue(UploadsManager.GetUpload(id).Environment, Convert.ChangeType(value, p.PropertyType));
        }

        static void InSite(string method, params object[] args)
        {
            Assert.Equal("ok", small.Value.Call(typeof(ModuleTests), method, args));
        }

        [Fact]
        public void AMultipartBodyIsSplitIntoFilesAndFieldsAcrossChunks()
        {
            byte[] a = Multipart.Data(1000, 1), b = Multipart.Data(333, 2);
            Multipart m = new Multipart().Field("blank", "").Field("comment", "hello world").File("f1", @"C:\dir\a.txt", "text/plain", a)
                .File("empty", "", "application/octet-stream", new byte[0]).File("f2", "b.bin", "application/x-b", b).Field("last", "x");
            var r = small.Value.Post("Echo.aspx?UploadId=split", m);
            Assert.Equal(200, r.Status);
            Assert.StartsWith("comment=hello world;postback=False;", r.Text);
            InSite(nameof(CheckSplit), a, b, m.ToArray().Length);
        }

        public static string CheckSplit(byte[] a, byte[] b, int length)
        {
            Upload u = UploadsManager.GetUpload("split");
            Assert.Equal(2, u.UploadedFiles.Count);
            UploadedFile f1 = u.UploadedFiles["f1"], f2 = u.UploadedFiles["f2"];
            Assert.Equal(a, File.ReadAllBytes(f1.StoredFileName));
            Assert.Equal(b, File.ReadAllBytes(f2.StoredFileName));
            Assert.Equal(@"C:\dir\a.txt", f1.ClientFileName);
            Assert.Equal("a.txt", f1.QualifiedFileName);
            Assert.Equal("text/plain", f1.ContentType);
            Assert.Equal(1000, f1.ContentLength);
            Assert.Equal("hello world", u.FormElements["comment"]);
            Assert.Equal("x", u.FormElements["last"]);
            Assert.Equal(UploadState.Complete, u.Status.State);
            Assert.Equal(length, u.Status.UploadedBytes);
            Assert.Contains("\"State\": \"Complete\", ", u.GetStatusInJSON());
            Assert.Contains("\"PercentsDone\": 100, ", u.GetStatusInJSON());
            Assert.Contains("\"UploadedFilesCount\": 2, ", u.GetStatusInJSON());
            return "ok";
        }

        [Fact]
        public void EveryChunkEdgeFallsRightAndThePageSeesTheRebuiltForm()
        {
            for (int n = 1; n <= 240; n++)
            {
                Multipart m = new Multipart().Field("pre", new string('p', n % 41)).File("f", "x.bin", "application/x-x", Multipart.Data(n, n))
                    .Field("comment", "c" + n);
                string text = small.Value.Post("Echo.aspx?UploadId=edge" + n, m).Text;
                Assert.True(text.StartsWith("comment=c" + n + ";"), n + text);
            }
            InSite(nameof(CheckEdges));
        }

        public static string CheckEdges()
        {
            for (int n = 1; n <= 240; n++)
            {
                Upload u = UploadsManager.GetUpload("edge" + n);
                Assert.Equal(Multipart.Data(n, n), File.ReadAllBytes(u.UploadedFiles["f"].StoredFileName));
                Assert.Equal(n % 41 == 0 ? null : new string('p', n % 41), u.FormElements["pre"]);
                Assert.Equal("c" + n, u.FormElements["comment"]);
            }
            return "ok";
        }

        [Fact]
        public void RefusedExtensionsAreRejectedAndSaveDirectlyToKeepsTheNames()
        {
            string direct = Path.Combine(small.Value.Root, "direct") + "/";
            Multipart m = TwoFiles().File("f3", "c.apng", "image/apng", Multipart.Data(50, 3));
            Assert.StartsWith("comment=c;", Post("ext", m, "AllowedFileExtentions", "png,jp*", "SaveDirectlyTo", direct).Text);
            InSite(nameof(CheckExtensions), direct);
        }

        public static string CheckExtensions(string direct)
        {
            Upload u = UploadsManager.GetUpload("ext");
            Assert.Equal(1, u.UploadedFiles.Count);
            Assert.Equal(2, u.RejectedFiles.Count);
            Assert.Equal("a.txt", u.RejectedFiles["f1"].ClientFileName);
            Assert.Equal("c.apng", u.RejectedFiles["f3"].ClientFileName);
            Assert.Equal(Multipart.Data(200, 2), File.ReadAllBytes(direct + "b.png"));
            Assert.Equal(new[] { direct + "b.png" }, Directory.GetFiles(direct));
            return "ok";
        }

        [Fact]
        public void ErrorsGoToTheirOwnPagesOrAreThrown()
        {
            Multipart big = new Multipart().File("f", "big.bin", "application/x-b", Multipart.Data(2000, 3));
            Response r = Post("long", big, "MaxRequestLength", "1", "RenveRioRequestLengthExceededRedirect", "~/TooLong.aspx");
            Assert.Equal(302, r.Status);
            Assert.EndsWith("TooLong.aspx?renverioerrorpath=/Echo.aspx&UploadId=long", r.Headers["Location"]);
            Assert.Equal("Rejected", small.Value.Call(typeof(ModuleTests), nameof(State), "long"));

            r = Post("default", big, "MaxRequestLength", "1", "DefaultExceptionRedirect", "Oops.aspx?a=b");
            Assert.EndsWith("Oops.aspx?a=b&renverioerrorpath=/Echo.aspx&UploadId=default", r.Headers["Location"]);
            r = Post("long-thrown", big, "MaxRequestLength", "1", "ThrowErrorsImmediately", "False");
            Assert.Equal(500, r.Status);
            Assert.Contains("Maximum request length exceeded", r.Text);

            r = Post("core", TwoFiles(), "SaveDirectlyTo", "/proc/renverio/", "RenveRioCoreExceptionRedirect", "Core.aspx");
            Assert.EndsWith("Core.aspx?renverioerrorpath=/Echo.aspx&UploadId=core", r.Headers["Location"]);
            r = Post("core-thrown", TwoFiles(), "SaveDirectlyTo", "/proc/renverio/");
            Assert.Equal(500, r.Status);
            Assert.Contains("cannot be created", r.Text);
            Assert.Equal(200, Post("core-kept", TwoFiles(), "SaveDirectlyTo", "/proc/renverio/", "ThrowErrorsImmediately", "False").Status);
        }

        public static string State(string id) { return UploadsManager.GetUpload(id).Status.State.ToString(); }

        [Fact]
        public void ProcessPagesAndIgnorePagesDecideWhichPagesAreTaken()
        {
            Assert.StartsWith("comment=c;", Post("ignored", TwoFiles(), "IgnorePages", "Echo.aspx").Text);
            Assert.Equal("Initializing", small.Value.Call(typeof(ModuleTests), nameof(State), "ignored"));
            Post("other", TwoFiles(), "ProcessPages", "Other.aspx");
            Assert.Equal("Initializing", small.Value.Call(typeof(ModuleTests), nameof(State), "other"));
            Post("taken", TwoFiles(), "ProcessPages", "Other.aspx,Ec?o.aspx", "IgnorePages", "Other.aspx");
            Assert.Equal("Complete", small.Value.Call(typeof(ModuleTests), nameof(State), "taken"));
        }

        [Fact]
        public void SettingsComeFromTheSectionsAndABadValueIsAConfigError()
        {
            string environment = Site.Add("ChunkSize", "2048") + Site.Add("SaveDirectlyTo", "/srv/up") + Site.Add("UploadIDParameter", "uid") +
                Site.Add("AllowedFileExtentions", "jpg") + Site.Add("BandwidthLimitation", "100") + Site.Add("ExecutionTimeout", "30");
            string errors = Site.Add("ThrowErrorsImmediately", "false") + Site.Add("RenveRioLicenseExceptionRedirect", "L.aspx") +
                Site.Add("RenveRioConfigExceptionRedirect", "C.aspx") + Site.Add("RenveRioExceptionRedirect", "R.aspx");
            Site settings = new Site("site", Site.Config(environment, errors, "<httpRuntime maxRequestLength=\"2048\" />"));
            Assert.Equal(200, settings.Get("Echo.aspx").Status);
            Assert.Equal("2048 /srv/up\\ uid jpg 100 30 False L.aspx C.aspx R.aspx 2048", settings.Call(typeof(ModuleTests), nameof(Common)));

            Site invalid = new Site("site", Site.Config(Site.Add("ChunkSize", "abc")));
            Response r = invalid.Get("Echo.aspx");
            Assert.Equal(500, r.Status);
            Assert.Contains("Invalid value of the &quot;ChunkSize&quot; parameter", r.Text);
            // without a key of its own, httpRuntime's executionTimeout (a TimeSpan, 110 s by default) in seconds
            small.Value.Get("Echo.aspx");
            Assert.Equal("110", ((string)small.Value.Call(typeof(ModuleTests), nameof(Common))).Split(' ')[5]);
        }

        public static string Common()
        {
            UploadEnvironment e = RenveRioModule.CommonEnvironment;
            return string.Join(" ", e.ChunkSize, e.SaveDirectlyTo, e.UploadIDParameter, e.AllowedFileExtentions, e.BandwidthLimitation, e.ExecutionTimeout,
                e.ThrowErrorsImmediately, e.RenveRioLicenseExceptionRedirect, e.RenveRioConfigExceptionRedirect, e.RenveRioExceptionRedirect, e.MaxRequestLength);
        }

        [Fact]
        public void UploadsManagerFindsTheUploadsAndMakesNewOnes()
        {
            string text = small.Value.Post("Echo.aspx", TwoFiles()).Text;
            string id = text.Substring(text.IndexOf("upload=") + 7).Trim();
            Assert.NotEqual("none", id);
            InSite(nameof(CheckManager), id);
        }

        public static string CheckManager(string id)
        {
            Upload done = UploadsManager.GetUpload(id);
            Assert.Equal(UploadState.Complete, done.Status.State);
            Assert.Equal(2, done.UploadedFiles.Count);
            Assert.DoesNotContain("fresh", UploadsManager.AllUploadIDs);
            Upload fresh = UploadsManager.GetUpload("fresh");
            Assert.Same(fresh, UploadsManager.GetUpload("fresh"));
            Assert.Equal(UploadState.Initializing, fresh.Status.State);
            Assert.Contains("fresh", UploadsManager.AllUploadIDs);
            Assert.Contains(id, UploadsManager.AllUploadIDs);
            Assert.Equal(UploadsManager.AllUploadIDs.Length, UploadsManager.UploadsCount);
            Assert.Equal(UploadsManager.UploadsCount, UploadsManager.GetUploads().Count);
            IList complete = UploadsManager.GetUploads(UploadState.Complete);
            Assert.True(complete.Contains(done));
            Assert.False(complete.Contains(fresh));
            Assert.True(UploadsManager.GetUploads(UploadState.Initializing).Contains(fresh));
            return "ok";
        }

        [Fact]
        public void UploadTTLClearsOldUploads()
        {
            Post("old", TwoFiles());
            InSite(nameof(Age), "old");
            Post("new", TwoFiles());
            Assert.Equal(false, small.Value.Call(typeof(ModuleTests), nameof(Held), "old"));
            Assert.Equal(true, small.Value.Call(typeof(ModuleTests), nameof(Held), "new"));
        }

        public static string Age(string id)
        {
            UploadsManager.GetUpload(id).Status._EndTime = DateTime.Now.AddHours(-2);
            return "ok";
        }

        public static bool Held(string id) { return Array.IndexOf(UploadsManager.AllUploadIDs, id) >= 0; }

        [Fact]
        public void UploadedFilesAreSavedCopiedAndReadAndDisposeDeletesThem()
        {
            Post("files", TwoFiles());
            InSite(nameof(CheckFiles), Path.Combine(small.Value.Root, "saved"));
        }

        public static string CheckFiles(string dir)
        {
            Directory.CreateDirectory(dir);
            Upload u = UploadsManager.GetUpload("files");
            UploadedFile f1 = u.UploadedFiles["f1"], f2 = u.UploadedFiles["f2"];
            string temp2 = f2.StoredFileName, target = Path.Combine(dir, "a.txt"), copy = Path.Combine(dir, "copy.txt");
            Assert.Equal(Multipart.Data(300, 1), new BinaryReader(f1.InputStream).ReadBytes(1000));
            File.WriteAllText(target, "old");
            Assert.Throws<RenveRioException>(() => f1.SaveAs(target));
            Assert.Equal("old", File.ReadAllText(target));
            f1.SaveAs(target, true);
            Assert.Equal(target, f1.StoredFileName);
            Assert.Equal(".txt", f1.FileExtention);
            Assert.Equal(Multipart.Data(300, 1), File.ReadAllBytes(target));
            f1.CopyTo(copy);
            Assert.Equal(Multipart.Data(300, 1), File.ReadAllBytes(copy));
            Assert.True(File.Exists(target));
            Assert.Throws<RenveRioException>(() => f1.CopyTo(copy));
            u.Dispose();
            Assert.False(File.Exists(temp2));
            Assert.True(File.Exists(target));
            Assert.False(Held("files"));
            return "ok";
        }

        [Fact]
        public void ABodyThatEndsEarlyCancelsTheUploadAndCancelUploadDeletesItsFiles()
        {
            Multipart m = TwoFiles();
            small.Value.Post("Echo.aspx?UploadId=cut", m, m.ToArray().Length + 500);
            InSite(nameof(CheckCancelled));
            // cut in the middle of a chunk of the first file: its file holds only bytes that were sent
            string[] before = Directory.GetFiles(small.Value.Temp);
            small.Value.Post("Echo.aspx?UploadId=cut-in-file", m, m.ToArray().Length, 330);
            string[] partial = Array.FindAll(Directory.GetFiles(small.Value.Temp), f => Array.IndexOf(before, f) < 0);
            byte[] got = File.ReadAllBytes(Assert.Single(partial));
            Assert.Equal(Multipart.Data(300, 1).Take(got.Length), got);
        }

        public static string CheckCancelled()
        {
            Upload u = UploadsManager.GetUpload("cut");
            Assert.Equal(UploadState.Cancelled, u.Status.State);
            string stored = u.UploadedFiles["f1"].StoredFileName;
            Assert.True(File.Exists(stored));
            u.CancelUpload(true);
            Assert.False(File.Exists(stored));
            return "ok";
        }

        [Fact]
        public void BandwidthLimitationSlowsTheUploadAndExecutionTimeoutEndsIt()
        {
            Multipart m = new Multipart().File("f", "slow.bin", "application/x-b", Multipart.Data(3000, 4));
            Stopwatch watch = Stopwatch.StartNew();
            Assert.Equal(200, Post("slow", m, "BandwidthLimitation", "2000").Status);
            Assert.InRange(watch.ElapsedMilliseconds, 700, 10000);
            Assert.Equal("Complete", small.Value.Call(typeof(ModuleTests), nameof(State), "slow"));
            Response r = Post("timeout", m, "BandwidthLimitation", "1000", "ExecutionTimeout", "1");
            Assert.Equal(500, r.Status);
            Assert.Contains("Execution for current request is timed out", r.Text);
        }
    }
}
