/*
 * An ASP.NET HTTP module that intercepts multipart/form-data POST requests at BeginRequest and
 * either creates or reuses an Upload object keyed by an upload id, then starts it uploading.
 * Uploads live in a static Hashtable shared by every module instance and guarded by its SyncRoot,
 * and each is stamped with the creating module's ModuleId so cleanup removes only that module's
 * entries. Before starting, a request passes page-pattern filtering, the license check and a size
 * limit. Failures are logged, raise UploadError, and become redirects to configured error pages,
 * are recorded on the upload, or are rethrown.
 */
using System;
using System.Collections;
using System.Web;
using System.Web.SessionState;
using System.IO;
using System.Diagnostics;
using System.Text.RegularExpressions;
namespace MeltaNix.RenveRio
{
public sealed class RenveRioModule : IHttpModule
{
    /// <summary>
    /// Shared configuration; each new Upload gets an UploadEnvironment constructed from this one,
    /// and failures with no Upload log using this instance.
    /// </summary>
    public static UploadEnvironment CommonEnvironment = new UploadEnvironment();
    /// <summary>
    /// Static, so shared across module instances; keyed by upload id and only touched inside a lock
    /// on its SyncRoot.
    /// </summary>
    internal static Hashtable uploads = new Hashtable();
    /// <summary>
    /// Set from GetHashCode in the constructor and stamped on uploads via SetModuleId; Dispose and
    /// ClearUploads compare against it.
    /// </summary>
    internal int ModuleId;

    public event EventHandler UploadInit;
    public event EventHandler UploadError;

    /// <summary>
    /// Passes the Upload as sender; the null check skips raising when nothing is subscribed.
    /// </summary>
    internal void OnUploadInit(object upload, EventArgs e) 
    {
        if(UploadInit != null) 
            UploadInit(upload, e);
    }

    internal void OnUploadError(object upload, EventArgs e)
    {
        if(UploadError != null) 
            UploadError(upload, e);
    }

    /// <summary>
    /// Calls LoadUploadEnvironment on the shared static instance, so creating each module instance
    /// reloads it.
    /// </summary>
    internal RenveRioModule()
    {
        ModuleId = GetHashCode();
        CommonEnvironment.LoadUploadEnvironment();
    }

    /// <summary>
    /// Only BeginRequest is hooked, so upload handling runs before later pipeline stages see the
    /// request.
    /// </summary>
    public void Init(HttpApplication app)
    {
        app.BeginRequest += new EventHandler(Application_BeginRequest);
    }
    /// <summary>
    /// Uses the configured query-string parameter when both its name and value are non-empty;
    /// otherwise concatenates the context hash and timestamp ticks, e.g. hash 12345 and ticks 6380
    /// give "123456380".
    /// </summary>
    internal string GetUploadId(HttpApplication app)
    {
        HttpContext context = app.Context;
        if(CommonEnvironment.UploadIDParameter != null &&
            CommonEnvironment.UploadIDParameter != "" &&
            context.Request.QueryString[CommonEnvironment.UploadIDParameter] != null &&
            context.Request.QueryString[CommonEnvironment.UploadIDParameter] != "")
            return context.Request.QueryString[CommonEnvironment.UploadIDParameter];
        return context.GetHashCode().ToString() + context.Timestamp.Ticks.ToString();
    }
    
    internal void Application_BeginRequest(object src, EventArgs e)
    {
        Upload  upl = null;
        HttpApplication app = (HttpApplication) src;
        // The raw worker request is handed to Upload and re-bound on reuse, so the body is read
        // from it rather than from HttpRequest.
        HttpWorkerRequest wr = GetCurrentWorkerRequest(app);
        try
        {
            string ct = wr.GetKnownRequestHeader(HttpWorkerRequest.HeaderContentType);
            // Anything but a multipart POST falls through to the return below and is left
            // untouched.
            if(ct != null && ct.ToLower().StartsWith("multipart/form-data") &&
                app.Context.Request.ServerVariables["REQUEST_METHOD"].ToLower() == "post")
            {
                string id = GetUploadId(app);
                // Purge, lookup and insert share one lock so two requests with the same id cannot
                // both create an entry.
                lock(uploads.SyncRoot)
                {
                    ClearUploads();
                    if(uploads[id] == null)
                    {
                        upl = new Upload(app, wr, new UploadEnvironment(CommonEnvironment), GetUploadId(app));
                        OnUploadInit(upl, new EventArgs());
                        // OnUploadInit fires before the page filter, so handlers see uploads that
                        // are then skipped; skipped ones are never stored.
                        if(IsUploadPage(upl.Environment, app) == false) return;
                        // Stored before the license check, so a license failure still leaves the
                        // entry in the table.
                        uploads.Add(upl._UploadId, upl);
                        if (!IsValidLicense(upl, app)) return;
                    }
                    else
                    { 
                        // A known id reuses the Upload and rebinds it to this request's worker
                        // request and application.
                        upl = (Upload) uploads[id];
                        OnUploadInit(upl, new EventArgs());
                        if(IsUploadPage(upl.Environment, app) == false) return;
                        if (!IsValidLicense(upl, app)) return;
                        upl.SetWorkerRequest(wr);
                        upl.SetApplication(app);
                    
                    }
                }
                upl.SetModuleId(ModuleId);

                long totalBytes = GetContentLength(wr);
                // MaxRequestLength is compared in kilobytes with integer division: 5,243,903 bytes
                // gives 5120 and passes a 5120 limit, 5,243,904 gives 5121 and is rejected. Status
                // is filled so readers see Rejected.
                if(totalBytes / 1024 > upl.Environment.MaxRequestLength) 
                {
                    upl.Status._State = UploadState.Rejected;
                    upl.Status._TotalBytes = totalBytes;
                    upl.Status._StartTime = DateTime.Now;
                    throw new RenveRioRequestLengthExceeded(totalBytes, upl.UploadID);
                }
            }
            else return;
            upl.StartUploading();
        }
        catch(Exception exc)
        {
            
            // Completing the request first makes the pipeline skip the remaining stages whatever
            // happens below.
            app.CompleteRequest();
            if(upl != null)
            {
                if(upl.Environment.WriteToSystemEventLog) 
                    EventLog.WriteEntry("MeltaNix.RenveRio", exc.Message, EventLogEntryType.Error);
                upl.Status._EndTime = DateTime.Now;
                // Worker classes are released before handlers run and before any redirect or
                // rethrow.
                upl.DisposeWorkerClasses();
                
                OnUploadError(upl, new EventArgs());
                    
                // True means a redirect was issued; the raw exception is then recorded instead of
                // a wrapped one.
                if(HandleError(upl, app, exc) == false)
                {
                    if(upl.Environment.ThrowErrorsImmediately)
                    {
                        if(exc is RenveRioException)
                        { 
                            upl._LastError = exc; 
                            throw exc; 
                        }
                        upl._LastError = new RenveRioException("The RenveRioModule had registered an exception: " + exc.Message, exc, upl.UploadID);
                        throw upl._LastError;
                    }
                    if(exc is RenveRioException) upl._LastError = exc;
                    else upl._LastError = new RenveRioException("The RenveRioModule had registered an exception: " + exc.Message, exc, upl.UploadID);
                        
                    // Without ThrowErrorsImmediately only length-exceeded errors propagate; others
                    // are recorded in _LastError and the completed request ends quietly.
                    if(exc is RenveRioRequestLengthExceeded)
                        throw upl._LastError;
                }
                else upl._LastError = exc;
            }
            else 
            {
                // No Upload exists yet, so the shared environment decides logging and the
                // exception is always rethrown.
                if(CommonEnvironment.WriteToSystemEventLog) 
                    EventLog.WriteEntry("MeltaNix.RenveRio", exc.Message, EventLogEntryType.Error);
                throw exc;
            }
        }
        
    }

    /// <summary>
    /// Picks the most specific configured page in the order length-exceeded, config, core, license,
    /// generic, then default; an empty setting falls through to the next. With no page it disposes
    /// the upload and returns false.
    /// </summary>
    internal bool HandleError(Upload u, HttpApplication app, Exception ex)
    {
        string path = app.Request.CurrentExecutionFilePath;
        if(ex is RenveRioException) 
        {
            if(ex is RenveRioRequestLengthExceeded)
            {
                if (u.Environment._RenveRioRequestLengthExceeded != "")
                {
                    Redirect(app, CompileRedirectPage(u.Environment._RenveRioRequestLengthExceeded, path, u));
                    return true;
                }
            }
            if(ex is RenveRioConfigException)
            {
                if(u.Environment._RenveRioConfigException != "")
                {
                    Redirect(app, CompileRedirectPage(u.Environment._RenveRioConfigException, path, u));
                    return true;
                }
                
            }
            if(ex is RenveRioCoreException)
            {
                if(u.Environment._RenveRioCoreException != "")
                {
                    Redirect(app, CompileRedirectPage(u.Environment._RenveRioCoreException, path, u));
                    return true;
                }

            }
            if(ex is RenveRioLicenseException)
            {
                if(u.Environment._RenveRioLicenseException != "")
                {
                    Redirect(app, CompileRedirectPage(u.Environment._RenveRioLicenseException, path, u));
                    return true;
                }

            }
            if(u.Environment._RenveRioException != "") 
            {
                Redirect(app, CompileRedirectPage(u.Environment._RenveRioException, path, u));
                return true;
            }
        }
        if(u.Environment._DefaultExceptionRedirect != "") 
        {
            Redirect(app, CompileRedirectPage(u.Environment._DefaultExceptionRedirect, path, u));
            return true;
        }
        u.Dispose();
        return false;
    }
    
    /// <summary>
    /// Passing false to Redirect leaves the response running; BeginRequest has already called
    /// CompleteRequest.
    /// </summary>
    internal void Redirect(HttpApplication app, string url)
    {
	    app.Response.ClearContent();                 
	    app.Response.StatusCode = 302;
	    app.Response.StatusDescription = "Found";
	    app.Response.Redirect(url, false);
    }
    
    /// <summary>
    /// Strips one leading "~" and then one "/", e.g. "~/err.aspx" with path "/app/up.aspx",
    /// parameter "uid" and id "42" yields "err.aspx?renverioerrorpath=/app/up.aspx&amp;uid=42".
    /// </summary>
    internal string CompileRedirectPage(string page, string error_path, Upload upl)
    {
        if(page.StartsWith("~")) page = page.Remove(0, 1);
        if(page.StartsWith("/")) page = page.Remove(0, 1);
        string url = page;
        if(url.IndexOf("?") == -1) url += "?renverioerrorpath=" + error_path;
        else url += "&renverioerrorpath=" + error_path;
        if(upl != null) 
            url += "&" + upl.Environment.UploadIDParameter+ "=" +upl.UploadID;
        
        return url;
    }
    

    /// <summary>
    /// Never returns false; failures throw RenveRioLicenseException, which BeginRequest's catch
    /// routes through HandleError. A days value of zero means the trial has expired.
    /// </summary>
    internal bool IsValidLicense(Upload upload, HttpApplication app)
    {
        if(!License._isValidSerial)
            throw new RenveRioLicenseException("RenveRio is not registered. The valid serial key is not specified, the current value is \"" + License.SerialKey + "\"", upload.UploadID);  
        if(License.days == 0)
            throw new RenveRioLicenseException("The trial period for specified serial key is expired, the current value is \"" + License.SerialKey + "\"", upload.UploadID);
        return true;
    }

    /// <summary>
    /// Fetches the worker request by querying HttpContext.Current as an IServiceProvider.
    /// </summary>
    internal static HttpWorkerRequest GetCurrentWorkerRequest(HttpApplication app)
    {
        return (HttpWorkerRequest) ((IServiceProvider) HttpContext.Current).GetService(typeof(HttpWorkerRequest));
    }
        

    /// <summary>
    /// Both settings empty means every page qualifies. Otherwise the file name plus query string,
    /// e.g. "upload.aspx?id=5", must match a ProcessPages pattern and no IgnorePages pattern.
    /// Patterns are comma-separated, converted to case-insensitive regexes and unanchored, so they
    /// match anywhere and a "." matches any character. A null ProcessPages rejects every page,
    /// while an empty one splits into a single empty pattern that matches everything.
    /// </summary>
    internal bool IsUploadPage(UploadEnvironment env, HttpApplication app)
    {
        if(env.ProcessPages != null && env.ProcessPages == "" && env.IgnorePages != null && env.IgnorePages == "") return true;    
        char[] separator = new char[1]; separator[0]=',';
        string[] processPages=null; string[] ignorePages=null;
        
        if(env.ProcessPages != null)   processPages = env.ProcessPages.Split(separator);
        if(env.IgnorePages !=null && env.IgnorePages != "") ignorePages = env.IgnorePages.Split(separator);
        
        string s = Path.GetFileName(app.Request.Path);
        for(int i=0;i<app.Request.QueryString.Count; i++)
        {
            if(i == 0) s = s + "?" + app.Request.QueryString.GetKey(i) + "=" + app.Request.QueryString[i];
            else s = s + "&" + app.Request.QueryString.GetKey(i) + "=" + app.Request.QueryString[i];
        }

        bool match = false;
        if(processPages != null)
            foreach(string st in processPages) 
            {
                string pattern = st;
                pattern = pattern.Replace("+", @"(.+?)");
                pattern = pattern.Replace("?", @"(.??)");
                pattern = pattern.Replace("*", @"(.*?)");
                if(Regex.IsMatch(s, pattern, RegexOptions.IgnoreCase))
                {
                    match = true;
                    break;
                }
            }

        if(match)
        {
            if(ignorePages != null)
                foreach(string st in ignorePages) 
                {
                    string pattern = st;
                    pattern = pattern.Replace("+", @"(.+?)");
                    pattern = pattern.Replace("?", @"(.??)");
                    pattern = pattern.Replace("*", @"(.*?)");
                    if(Regex.IsMatch(s, pattern, RegexOptions.IgnoreCase)) return false;
                }
            return true;
        }
        return false;
    }
    
    /// <summary>
    /// Keys are copied first because a Hashtable cannot be modified while it is being enumerated.
    /// </summary>
    public void Dispose()
    {
        lock(uploads.SyncRoot)
        {
            object[] ids=new object[uploads.Keys.Count];
            uploads.Keys.CopyTo(ids,0);

            for(int i=0; i<ids.Length; i++)
            {
                //only the uploads of this module; other modules may still be uploading
                if(((Upload)uploads[ids[i]])._ModuleId == ModuleId)
                    uploads.Remove(ids[i]);
            }
        }
    }
    /// <summary>
    /// The finalizer takes the same shared lock through Dispose.
    /// </summary>
    ~RenveRioModule()
    {
        Dispose();
    }
    
    /// <summary>
    /// A missing header yields 0; a malformed value makes Int64.Parse throw, which BeginRequest's
    /// catch handles.
    /// </summary>
    internal long GetContentLength(HttpWorkerRequest wr)
    { 
        string value = wr.GetKnownRequestHeader(HttpWorkerRequest.HeaderContentLength);
        if(value != null) return Int64.Parse(value);
        return 0;
    }
    
    
    /// <summary>
    /// Removes this module's uploads whose EndTime is older than UploadTTL minutes, e.g. TTL 30 and
    /// ended 31 minutes ago; a TTL of zero or less keeps the entry. Re-entering the lock already
    /// held in BeginRequest is allowed because Monitor locks are reentrant.
    /// </summary>
    internal void ClearUploads()
    {
        Upload upl;
        lock(uploads.SyncRoot)
        {
            object[] ids=new object[uploads.Keys.Count];
            uploads.Keys.CopyTo(ids,0);

            for(int i=0; i<ids.Length; i++)
            {
                upl = (Upload)uploads[ids[i]];
                if(upl.Environment.UploadTTL > 0)
                {
                    if(DateTime.Now.Subtract(upl.Status.EndTime).TotalMinutes > upl.Environment.UploadTTL && upl._ModuleId == ModuleId)
                        uploads.Remove(ids[i]);
                }
            }
        }
    }
}
}
