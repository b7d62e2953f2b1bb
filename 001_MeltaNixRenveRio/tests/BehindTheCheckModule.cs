// Test-only: does what RenveRioModule.Application_BeginRequest does after its licence check, through the module's
// own members, so that the tests reach what lies behind the check. Never loaded by the product or the start script.
using System;
using System.Web;

namespace MeltaNix.RenveRio.Tests
{
    public class BehindTheCheckModule : IHttpModule
    {
        private readonly RenveRioModule module = new RenveRioModule();

        public void Init(HttpApplication app)
        {
            app.BeginRequest += BeginRequest;
        }

        private void BeginRequest(object src, EventArgs e)
        {
            HttpApplication app = (HttpApplication)src;
            HttpWorkerRequest wr = RenveRioModule.GetCurrentWorkerRequest(app);
            Upload upl = null;
            try
            {
                string ct = wr.GetKnownRequestHeader(HttpWorkerRequest.HeaderContentType);
                if (ct == null || !ct.ToLower().StartsWith("multipart/form-data") ||
                    app.Context.Request.ServerVariables["REQUEST_METHOD"].ToLower() != "post") return;
                string id = module.GetUploadId(app);
                lock (RenveRioModule.uploads.SyncRoot)
                {
                    module.ClearUploads();
                    upl = (Upload)RenveRioModule.uploads[id];
                    if (upl == null)
                    {
                        upl = new Upload(app, wr, new UploadEnvironment(RenveRioModule.CommonEnvironment), id);
                        module.OnUploadInit(upl, new EventArgs());
                        if (!module.IsUploadPage(upl.Environment, app)) return;
                        RenveRioModule.uploads.Add(upl._UploadId, upl);
                    }
                    else
                    {
                        module.OnUploadInit(upl, new EventArgs());
                        if (!module.IsUploadPage(upl.Environment, app)) return;
                        upl.SetWorkerRequest(wr);
                        upl.SetApplication(app);
                    }
                }
                upl.SetModuleId(module.ModuleId);
                long totalBytes = module.GetContentLength(wr);
                if (totalBytes / 1024 > upl.Environment.MaxRequestLength)
                {
                    upl.Status._State = UploadState.Rejected;
                    upl.Status._TotalBytes = totalBytes;
                    upl.Status._StartTime = DateTime.Now;
                    throw new RenveRioRequestLengthExceeded(totalBytes, upl.UploadID);
                }
                upl.StartUploading();
            }
            catch (Exception exc)
            {
                app.CompleteRequest();
                if (upl == null) throw;
                upl.Status._EndTime = DateTime.Now;
                upl.DisposeWorkerClasses();
                module.OnUploadError(upl, new EventArgs());
                if (module.HandleError(upl, app, exc)) { upl._LastError = exc; return; }
                upl._LastError = exc is RenveRioException ? exc
                    : new RenveRioException("The RenveRioModule had registered an exception: " + exc.Message, exc, upl.UploadID);
                if (upl.Environment.ThrowErrorsImmediately || exc is RenveRioRequestLengthExceeded) throw upl._LastError;
            }
        }

        public void Dispose() { }
    }
}
