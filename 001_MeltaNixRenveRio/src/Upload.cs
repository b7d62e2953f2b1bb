/*
 * Holds the state of one upload: collected form fields, accepted and rejected files, the status,
 * and the reader, parser and writer helpers, each of which receives this object. It is built
 * either from a live application and worker request, or manually by ID. In the manual case it
 * registers itself in RenveRioModule.uploads and gets its worker request and application later
 * through SetWorkerRequest and SetApplication. StartUploading runs the parser and moves Status
 * through Uploading to Complete, Cancelled or Failed. CancelUpload and Dispose tear it down from
 * outside, and GetStatusInJSON renders the status for a polling client.
 */
using System;
using System.Web;
using System.Reflection;

namespace MeltaNix.RenveRio
{
    public class Upload
    {
        internal UploadedFileCollection     _UploadedFiles;
        internal RejectedFileCollection     _RejectedFiles;
        internal Form                       _Form;
        internal DataWriter                 _Writer;
        internal RequestReader              _Reader;
        internal RequestParser              _Parser;
        internal HttpWorkerRequest          _WorkerRequest;
        internal HttpApplication            _App;
        internal UploadEnvironment          _Environment = null;
        internal UploadStatus               _Status = null;
        internal String                     _UploadId;
        internal int                        _ModuleId;
        internal bool                       _UploadComplete = false;
        internal Exception                  _LastError = null;

        // *************************** INITIALIZE UPLOAD CLASS *****************************
        internal Upload(HttpApplication app, HttpWorkerRequest wr, UploadEnvironment env, string id)
        {
            _App = app;
            _WorkerRequest = wr;
            _Environment = env;

            _Form = new Form();
            _UploadedFiles = new UploadedFileCollection();
            _RejectedFiles = new RejectedFileCollection();

            // The reader must exist before Status is filled, because Status takes its total byte
            // count from the reader's content length.
            _Reader = new RequestReader(this);
            _Parser = new RequestParser(this);
            _Writer = new DataWriter(this);

            _Status = new UploadStatus(id);
            _Status._TotalBytes = _Reader.contentLength;
            // Needs _App to carry a current request context, since the client's agent, address and
            // host name are read from it.
            _Status._UserAgent = _App.Context.Request.UserAgent;
            _Status._UserHostAdress = _App.Context.Request.UserHostAddress;
            _Status._UserHostName = _App.Context.Request.UserHostName;
            _Status._State = UploadState.Initializing;

            _UploadId = id;
        }


    // *************************** SECONDARY INITIALIZATION: MANUAL UPLOAD *****************************
        internal Upload(string UploadId)
        {
            // Construction runs under the shared registry's lock, and the upload is added to
            // RenveRioModule.uploads only as the last step.
            lock(RenveRioModule.uploads.SyncRoot)
            {
                _UploadId = UploadId;

                _Environment = new UploadEnvironment(RenveRioModule.CommonEnvironment);

                _Form = new Form();
                _UploadedFiles = new UploadedFileCollection();
                _RejectedFiles = new RejectedFileCollection();

                _Reader = new RequestReader(this);
                _Parser = new RequestParser(this);
                _Writer = new DataWriter(this);

                // Status starts without client details here, and SetApplication fills them in once
                // the application is known.
                _Status = new UploadStatus(_UploadId);

                RenveRioModule.uploads.Add(_UploadId, this);
            }
        }

        internal void SetWorkerRequest(HttpWorkerRequest wr)
        {
            _WorkerRequest = wr;
        }

        internal void SetApplication(HttpApplication app)
        {
            _App = app;

            Status._UserAgent = _App.Context.Request.UserAgent;
            Status._UserHostAdress = _App.Context.Request.UserHostAddress;
            Status._UserHostName = _App.Context.Request.UserHostName;
        }

    // *************************** SECONDARY INITIALIZATION END *****************************

        internal void SetModuleId(int id)
        {
            _ModuleId = id;
        }
        // *************************** START UPLOADING *****************************
        internal void StartUploading()
        {
            _Status._StartTime = DateTime.Now;

            // The content length is read again at start and copied to Status, so TotalBytes
            // matches the length the reader uses for this run.
            _Reader.SetContentLength();
            _Status._TotalBytes = _Reader.contentLength;

            _Status._State = UploadState.Uploading;
            try
            {
                _Parser.Parse();
                _Status._EndTime = DateTime.Now;
                // Helpers are released only after a successful parse. On failure this line is
                // skipped and the helpers stay assigned.
                DisposeWorkerClasses();
                // CancelUpload may set Cancelled while Parse runs, and that state is kept instead
                // of being overwritten with Complete.
                if (_Status._State != UploadState.Cancelled)
                    _Status._State = UploadState.Complete;
            }
            catch(Exception e)
            {
                // Failed is recorded before the exception propagates to the caller.
                _Status._State = UploadState.Failed;

                throw e;
            }
        }

        internal void DisposeWorkerClasses()
        {
            if (_Reader != null)    _Reader.Dispose();
            if (_Parser != null)    _Parser.Dispose();
            if (_Writer != null)    _Writer.Dispose();

            // Nulling the references lets CancelUpload skip helpers that no longer exist, and
            // dropping _WorkerRequest keeps it from closing a finished connection.
            _Parser = null;
            _Reader = null;
            _Writer = null;
            _WorkerRequest = null;
        }

        // *************************** END START UPLOAD *****************************
        // *************************** CANCEL UPLOAD *****************************
        public void CancelUpload(bool DeleteFiles)
        {
            // the worker classes are gone once the upload has ended
            if (_WorkerRequest != null) _WorkerRequest.CloseConnection();
            if (_Parser != null) _Parser.StopParsing();
            if (_Writer != null) _Writer.StopWriting(true);
            
            // Set after the helpers are stopped, so StartUploading leaves this state in place when
            // Parse returns.
            Status._State = UploadState.Cancelled;

            // With DeleteFiles, each uploaded file entry is disposed; otherwise the files already
            // received stay in UploadedFiles.
            if (DeleteFiles)
            {
                for(int i=0; i < UploadedFiles.Count; i++)
                    UploadedFiles[i].Dispose();
            }
        }
        // *************************** MANUAL DISPOSE *****************************
        public void Dispose()
        {
            lock (RenveRioModule.uploads.SyncRoot)
            {
                // The presence check lets a second call, such as one from the finalizer, skip the
                // removal.
                if (RenveRioModule.uploads[UploadID] != null)
                    RenveRioModule.uploads.Remove(UploadID);
            }

            UploadedFiles.Dispose();
        }

        // *************************** DESTRUCTOR *****************************
        ~Upload()
        {
            // The finalizer takes the shared registry lock through Dispose.
            Dispose();
        }

        // *************************** PUBLIC INTERFACE ****************************
        public UploadEnvironment Environment { get { return _Environment; } set { _Environment = value; } }
        public UploadedFileCollection UploadedFiles { get { return _UploadedFiles; } }
        public RejectedFileCollection RejectedFiles { get { return _RejectedFiles; } }
        public UploadStatus Status { get { return _Status; } }
        public Form FormElements { get { return _Form; } }
        public string UploadID { get { return _UploadId; } }
        public Exception LastError { get { return _LastError; } }

// *************************** ACCESSORS ********************************
        internal void UpdateStatus()
        {
            // Reads straight from the parser and reader, so it works only while the helpers exist,
            // between construction and DisposeWorkerClasses.
            Status._CurrentFileName = _Parser.clientFilename;
            
            Status._UploadedBytes = _Reader.contentPosition;
            Status._TotalBytes = _Reader.contentLength;
            Status._UploadedFilesCount = UploadedFiles.Count;
        }

        internal void SaveRequest(byte [] request)
        {
           BindingFlags f = BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.IgnoreCase;

           Type t = _WorkerRequest.GetType();

           int l = request.Length;

           // Walks up from the worker request's runtime type to the first base that is one of two
           // known host classes. Any other host leaves the request untouched.
           while (t != null && t.FullName != "System.Web.Hosting.ISAPIWorkerRequest" && t.FullName != "Microsoft.VisualStudio.WebHost.Request")
                t = t.BaseType;

           if (t == null)
                return;

            // Overwrites the host's private content fields so the buffered body equals request. A
            // 5,000-byte array sets both available and total length to 5000 and marks the
            // preloaded content as already read.
            if (t != null && t.FullName == "System.Web.Hosting.ISAPIWorkerRequest")
            {
                t.GetField("_contentAvailLength", f).SetValue(_WorkerRequest, l);
                t.GetField("_contentTotalLength", f).SetValue(_WorkerRequest, l);
                t.GetField("_preloadedContent", f).SetValue(_WorkerRequest, request);
                t.GetField("_preloadedContentRead", f).SetValue(_WorkerRequest, true);
            }

            // The development host keeps its body in differently named fields, so the same length
            // and array go into those.
            if (t != null && t.FullName == "Microsoft.VisualStudio.WebHost.Request")
            {
                t.GetField("_contentLength", f).SetValue(_WorkerRequest, l);
                t.GetField("_preloadedContent", f).SetValue(_WorkerRequest, request);
                t.GetField("_preloadedContentLength", f).SetValue(_WorkerRequest, l);
            }


            // The request object's own cached length is updated too, and a missing field there is
            // ignored instead of failing the call.
            t = _App.Request.GetType();
 
            try { t.GetField("_contentLength", f).SetValue(_App.Request, l); } catch { }
        }

        public string GetStatusInJSON()
        {
            // Times are sent as milliseconds since the Unix epoch, so a start two seconds after
            // the epoch becomes new Date(2000).
            DateTime Time1970 = new DateTime(1970, 1, 1);

            string s;

            // Text fields go through JavaScriptStringEncode so quotes and control characters
            // cannot break the literal. Numbers and the State name are inserted as they are.
            s = "{ ";
            s += string.Format("\"UploadID\": \"{0}\", ", HttpUtility.JavaScriptStringEncode(Status.UploadID));
            s += string.Format("\"State\": \"{0}\", ", Status.State.ToString());
            s += string.Format("\"UserAgent\": \"{0}\", ", HttpUtility.JavaScriptStringEncode(Status.UserAgent));
            s += string.Format("\"CurrentFileName\": \"{0}\", ", HttpUtility.JavaScriptStringEncode(Status.CurrentFileName));
            s += string.Format("\"PercentsDone\": {0}, ", Status.PercentsDone);
            s += string.Format("\"ElapsedTime\": {0}, ", Status.ElapsedTime);
            s += string.Format("\"RemainingTime\": {0}, ", Status.RemainingTime);
            s += string.Format("\"CurrentFileUploadedBytes\": {0}, ", Status.CurrentFileUploadedBytes);
            s += string.Format("\"UploadedFilesCount\": {0}, ", Status.UploadedFilesCount);
            s += string.Format("\"UploadedBytes\": {0}, ", Status.UploadedBytes);
            s += string.Format("\"TotalBytes\": {0}, ", Status.TotalBytes);
            s += string.Format("\"BytesPerSecondAvg\": {0}, ", Status.BytesPerSecondAvg);
            s += string.Format("\"BytesPerSecond\": {0}, ", Status.BytesPerSecond);

            // DateTime.MinValue marks a time not yet set and gives null. The new Date(...) form
            // makes the result a JavaScript object literal meant for evaluation, not strict JSON.
            if (_Status._StartTime != DateTime.MinValue)
                s += String.Format("\"StartTime\": new Date({0}), ", Math.Round((Status.StartTime.ToUniversalTime() - Time1970).TotalMilliseconds));
            else
                s += "\"StartTime\": null, ";

            // EndTime is the last member, so it carries no trailing comma before the closing
            // brace.
            if (_Status._EndTime != DateTime.MinValue)
                s += String.Format("\"EndTime\": new Date({0})", Math.Round((Status.EndTime.ToUniversalTime() - Time1970).TotalMilliseconds));
            else
                s += "\"EndTime\": null";


            s += "}";
            return s;
        }
    }
}
