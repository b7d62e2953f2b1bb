using System;
using System.IO;
using System.Linq;
using System.Text;
using Xunit;

namespace MeltaNix.RenveRio.Tests
{
    public class ModuleTests
    {
        static readonly Lazy<Site> small = new Lazy<Site>(() => new Site("site", Site.Config(Site.Add("ChunkSize", "100"))));

        [Fact]
        public void AMultipartBodyIsSplitIntoFilesAndFieldsAcrossChunks()
        {
            byte[] a = Multipart.Data(1000, 1), b = Multipart.Data(333, 2);
            Multipart m = new Multipart().Field("comment", "hello world").File("f1", @"C:\dir\a.txt", "text/plain", a)
                .File("empty", "", "application/octet-stream", new byte[0]).File("f2", "b.bin", "application/x-b", b).Field("last", "x");
            var r = small.Value.Post("Echo.aspx?UploadId=split", m);
            Assert.Equal(200, r.Status);
            Assert.StartsWith("comment=hello world;postback=False;", r.Text);
            Assert.Equal("ok", small.Value.Call(typeof(ModuleTests), nameof(CheckSplit), (object)a, (object)b));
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
            Assert.Equal("ok", small.Value.Call(typeof(ModuleTests), nameof(CheckEdges)));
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

        public static string CheckSplit(byte[] a, byte[] b)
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
            Assert.Equal(100, u.Status.PercentsDone);
            Assert.Equal(2, u.Status.UploadedFilesCount);
            return "ok";
        }
    }
}
