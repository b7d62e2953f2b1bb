// Test helpers: a copy of a web root run by the stand-in host in its own application domain, and multipart bodies.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.VisualStudio.WebHost;

namespace MeltaNix.RenveRio.Tests
{
    public class Site
    {
        public readonly string Root;
        public readonly string Temp;
        private readonly Host host;

        /// <summary>Copies source to a new folder, with this test run's assemblies in bin and the given Web.config.</summary>
        public Site(string source, string webConfig)
        {
            Root = Path.Combine(Path.GetTempPath(), "renverio-test-" + Guid.NewGuid().ToString("N"));
            Temp = Path.Combine(Root, "temp") + "/";
            Copy(source, Root);
            Directory.CreateDirectory(Path.Combine(Root, "bin"));
            foreach (string dll in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.*"))
                File.Copy(dll, Path.Combine(Root, "bin", Path.GetFileName(dll)), true);
            File.WriteAllText(Path.Combine(Root, "Web.config"), webConfig.Replace("@TEMP@", Temp));
            host = Host.Create(Root);
        }

        private static void Copy(string from, string to)
        {
            Directory.CreateDirectory(to);
            foreach (string f in Directory.GetFiles(from)) File.Copy(f, Path.Combine(to, Path.GetFileName(f)), true);
            foreach (string d in Directory.GetDirectories(from)) Copy(d, Path.Combine(to, Path.GetFileName(d)));
        }

        /// <summary>A Web.config that loads the test-only module; @TEMP@ stands for the site's own temporary folder.</summary>
        public static string Config(string environment, string errors = "", string systemWeb = "")
        {
            string section = "<section name=\"{0}\" type=\"System.Configuration.DictionarySectionHandler, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089\" />";
            return "<?xml version=\"1.0\"?><configuration><configSections><sectionGroup name=\"MeltaNix.RenveRio\">" +
                string.Format(section, "Environment") + string.Format(section, "ErrorsProcessing") + "</sectionGroup></configSections>" +
                "<MeltaNix.RenveRio><Environment>" + Add("TemporaryPath", "@TEMP@") + environment + "</Environment><ErrorsProcessing>" + errors +
                "</ErrorsProcessing></MeltaNix.RenveRio><system.web><compilation debug=\"true\" />" + systemWeb +
                "<httpModules><add name=\"RenveRioModule\" type=\"MeltaNix.RenveRio.Tests.BehindTheCheckModule, MeltaNix.RenveRio.Tests\" />" +
                "</httpModules></system.web></configuration>";
        }

        public static string Add(string key, string value)
        {
            return "<add key=\"" + key + "\" value=\"" + value + "\" />";
        }

        public Response Get(string path) { return host.Process("GET", path, null, null); }

        /// <summary>Posts the body, or only its first <paramref name="sent"/> bytes.</summary>
        public Response Post(string path, Multipart body, int contentLength = -1, int sent = -1)
        {
            byte[] all = body.ToArray();
            if (sent >= 0) Array.Resize(ref all, sent);
            return host.Process("POST", path, body.ContentType, all, contentLength);
        }

        public Response PostForm(string path, string urlEncoded)
        {
            return host.Process("POST", path, "application/x-www-form-urlencoded", Encoding.UTF8.GetBytes(urlEncoded));
        }

        /// <summary>Runs a public static method of a test type inside the site's domain.</summary>
        public object Call(Type type, string method, params object[] args)
        {
            return host.Call(type.AssemblyQualifiedName, method, args);
        }

        /// <summary>The hidden fields of a page (view state and the like), for its postback, raised by eventTarget if given.</summary>
        public static Multipart Postback(Response page, string eventTarget = null)
        {
            Multipart m = new Multipart();
            foreach (Match h in Regex.Matches(page.Text, "<input type=\"hidden\" name=\"([^\"]+)\"[^>]* value=\"([^\"]*)\""))
                m.Field(h.Groups[1].Value, h.Groups[1].Value == "__EVENTTARGET" && eventTarget != null ? eventTarget : System.Web.HttpUtility.HtmlDecode(h.Groups[2].Value));
            return m;
        }
    }

    public class Multipart
    {
        public readonly string Boundary = "----RenveRioTest" + Guid.NewGuid().ToString("N");
        private readonly MemoryStream body = new MemoryStream();

        public string ContentType { get { return "multipart/form-data; boundary=" + Boundary; } }

        public Multipart Field(string name, string value)
        {
            Write("--" + Boundary + "\r\nContent-Disposition: form-data; name=\"" + name + "\"\r\n\r\n" + value + "\r\n");
            return this;
        }

        public Multipart File(string name, string fileName, string contentType, byte[] data)
        {
            Write("--" + Boundary + "\r\nContent-Disposition: form-data; name=\"" + name + "\"; filename=\"" + fileName +
                "\"\r\nContent-Type: " + contentType + "\r\n\r\n");
            body.Write(data, 0, data.Length);
            Write("\r\n");
            return this;
        }

        public byte[] ToArray()
        {
            MemoryStream all = new MemoryStream();
            body.WriteTo(all);
            byte[] end = Encoding.UTF8.GetBytes("--" + Boundary + "--\r\n");
            all.Write(end, 0, end.Length);
            return all.ToArray();
        }

        private void Write(string s)
        {
            byte[] b = Encoding.UTF8.GetBytes(s);
            body.Write(b, 0, b.Length);
        }

        /// <summary>Bytes that are not text, so that a fault in the split shows.</summary>
        public static byte[] Data(int length, int seed)
        {
            byte[] b = new byte[length];
            new Random(seed).NextBytes(b);
            for (int i = 0; i < b.Length; i += 2) b[i] = (byte)"-\r\n"[b[i] % 3];
            return b;
        }
    }
}
