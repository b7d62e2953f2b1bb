// Stand-in for the Visual Studio development server (Microsoft.VisualStudio.WebHost), one of the two hosts that
// Upload.SaveRequest hands the rebuilt request body to, and which cannot be had on this machine. It is not that
// server: it runs one request at a time in process, through ApplicationHost and HttpRuntime.ProcessRequest, for tests.
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Web;
using System.Web.Hosting;

namespace Microsoft.VisualStudio.WebHost
{
    /// <summary>Lives in the web application's domain; made by Create, it runs requests there.</summary>
    public class Host : MarshalByRefObject
    {
        /// <summary>The assembly of this type must be in the bin folder of physicalDir.</summary>
        public static Host Create(string physicalDir)
        {
            return (Host)ApplicationHost.CreateApplicationHost(typeof(Host), "/", physicalDir);
        }

        public override object InitializeLifetimeService() { return null; }

        /// <summary>Runs one request; pathAndQuery is relative to the application, as "Page.aspx?a=b".</summary>
        public Response Process(string method, string pathAndQuery, string contentType, byte[] body, int contentLength = -1)
        {
            string page = pathAndQuery, query = "";
            int q = pathAndQuery.IndexOf('?');
            if (q >= 0) { page = pathAndQuery.Substring(0, q); query = pathAndQuery.Substring(q + 1); }
            Request wr = new Request(page, query, method, contentType, body ?? new byte[0], contentLength);
            HttpRuntime.ProcessRequest(wr);
            wr.Done.WaitOne(TimeSpan.FromSeconds(60));
            return wr.Result;
        }

        /// <summary>Calls a public static method of a type loaded in the application's domain.</summary>
        public object Call(string typeName, string method, params object[] args)
        {
            try { return Type.GetType(typeName, true).GetMethod(method).Invoke(null, args); }
            catch (TargetInvocationException e) { throw new Exception(e.InnerException.ToString()); }
        }
    }

    [Serializable]
    public class Response
    {
        public int Status;
        public Dictionary<string, string> Headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        public byte[] Body = new byte[0];
        public string Text { get { return Encoding.UTF8.GetString(Body); } }
    }

    /// <summary>
    /// The worker request whose name and fields Upload.SaveRequest sets: the content length and the preloaded
    /// body are answered from _contentLength, _preloadedContent and _preloadedContentLength; nothing is preloaded
    /// at first, so the body is read in pieces through ReadEntityBody.
    /// </summary>
    public class Request : SimpleWorkerRequest
    {
        private int _contentLength;
        private byte[] _preloadedContent;
        private int _preloadedContentLength;
        private readonly byte[] body;
        private int bodyPos;
        private readonly string page, verb, contentType;
        private readonly MemoryStream output = new MemoryStream();
        private bool closed;
        internal readonly ManualResetEvent Done = new ManualResetEvent(false);
        internal readonly Response Result = new Response();

        /// <summary>contentLength is the length that the request declares; -1 for the length of body.</summary>
        public Request(string page, string query, string verb, string contentType, byte[] body, int contentLength)
            : base(page, query, TextWriter.Null)
        {
            this.page = page;
            this.verb = verb;
            this.contentType = contentType;
            this.body = body;
            _contentLength = contentLength < 0 ? body.Length : contentLength;
        }

        public override string GetHttpVerbName() { return verb; }

        // A page may be in a folder ("UploadedFiles/a.aspx"): the whole of it is the file, with no path info.
        public override string GetUriPath() { return "/" + page; }
        public override string GetFilePath() { return "/" + page; }
        public override string GetPathInfo() { return ""; }
        public override string GetFilePathTranslated() { return Path.Combine(GetAppPathTranslated(), page); }

        public override string GetKnownRequestHeader(int index)
        {
            if (index == HeaderContentLength) return _contentLength > 0 || verb == "POST" ? _contentLength.ToString() : null;
            if (index == HeaderContentType) return contentType;
            if (index == HeaderUserAgent) return "Stubs.WebHost";
            return base.GetKnownRequestHeader(index);
        }

        public override byte[] GetPreloadedEntityBody()
        {
            if (_preloadedContent == null || _preloadedContentLength == 0) return null;
            byte[] b = new byte[_preloadedContentLength];
            Buffer.BlockCopy(_preloadedContent, 0, b, 0, _preloadedContentLength);
            return b;
        }

        public override bool IsEntireEntityBodyIsPreloaded() { return _preloadedContent != null && _preloadedContentLength == _contentLength; }

        public override int GetTotalEntityBodyLength() { return _contentLength; }

        public override int ReadEntityBody(byte[] buffer, int size)
        {
            int n = Math.Min(size, body.Length - bodyPos);
            Buffer.BlockCopy(body, bodyPos, buffer, 0, n);
            bodyPos += n;
            return n;
        }

        public override void SendStatus(int statusCode, string statusDescription) { Result.Status = statusCode; }
        public override void SendKnownResponseHeader(int index, string value) { Result.Headers[GetKnownResponseHeaderName(index)] = value; }
        public override void SendUnknownResponseHeader(string name, string value) { Result.Headers[name] = value; }
        public override void SendResponseFromMemory(byte[] data, int length) { if (!closed) output.Write(data, 0, length); }

        /// <summary>What is sent after the connection was closed does not reach the client.</summary>
        public override void CloseConnection() { closed = true; }
        public override void SendResponseFromFile(string filename, long offset, long length)
        {
            using (FileStream f = File.OpenRead(filename))
            {
                f.Seek(offset, SeekOrigin.Begin);
                byte[] b = new byte[length < 0 ? f.Length - offset : length];
                SendResponseFromMemory(b, f.Read(b, 0, b.Length));
            }
        }

        public override void EndOfRequest()
        {
            Result.Body = output.ToArray();
            Done.Set();
        }
    }
}
