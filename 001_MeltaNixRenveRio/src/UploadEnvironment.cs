using System;
using System.Collections;
using System.Configuration;
using System.Web;
using System.Reflection;

namespace MeltaNix.RenveRio {
	/// <summary>
	/// Contains some of the basic paramters for the upload process. All properties
	/// in this class have a default values (see details in a flag <b>Execution order</b> 
	/// of the description of the every property).<br/>
	/// Parameters could be changed through
	/// a manner of "Execution order" priority that is specified in the headers below.
	/// </summary>
	public class UploadEnvironment {
		#region Fields
		/// <summary>
		/// Every field keeps its default unless LoadUploadEnvironment or a property setter
		/// overwrites it.
		/// </summary>
		internal bool  _useRenveRioModule=true;
		internal bool  _enableProgressInfo=true;
		internal bool  _throwErrorsImmediately=true;
		internal bool  _writeToSystemEventLog=false;
		internal int   _chunkSize=16384; // 16 Kb chunk by default
		internal int   _bandwidthLimitation=-1;
		internal int   _failedUploadTTL=-1;
		/// <summary>
		/// A value of -1 means not loaded yet; LoadUploadEnvironment always replaces it with either
		/// the config value or the httpRuntime value.
		/// </summary>
		internal long  _maxRequestLength=-1;
		internal long  _executionTimeout=-1;
		/// <summary>
		/// This value is copied by the copy constructor but is never read or written anywhere in
		/// this class.
		/// </summary>
		internal long  _strongMaxRequestLength=2097152;
		internal string _temporaryPath=@"c:\Temp\";
		internal string _saveDirectlyTo="";
		internal string _uploadId="UploadId";
		internal string _processPages="*";
		internal string _ignorePages="";
		internal string _serialNumber="";
		internal string _allowedFileExtentions="";
		internal string _RenveRioRequestLengthExceeded="";
		internal string _RenveRioException="";
		internal string _RenveRioCoreException="";
		internal string _RenveRioConfigException="";
		internal string _RenveRioLicenseException="";
		internal string _DefaultExceptionRedirect="";
		/// <summary>
		/// These two hold the raw httpRuntime values and serve as fallbacks when the RenveRio
		/// section leaves a limit out.
		/// </summary>
		internal long  _httpRuntimeMaxRequestLength=0;
		internal long  _httpRuntimeExecutionTimeout=0;
		#endregion

		#region Constructors
		/// <summary>
		/// Creates the UploadEnvironment instance with default values.
		/// </summary>
		public UploadEnvironment() { }

		/// <summary>
		/// Initializes a new instance of the UploadEnvironment class using specified one.
		/// </summary>
		public UploadEnvironment(UploadEnvironment environment) {
			// Every field is copied by value here; a field added to the class must also be added
			// to this list or the copy will silently keep its default.
			if(environment==null) {
				throw new ArgumentNullException("environment");
			}
			// copy all variables
			_useRenveRioModule=environment._useRenveRioModule;
			_enableProgressInfo=environment._enableProgressInfo;
			_throwErrorsImmediately=environment._throwErrorsImmediately;
			_chunkSize=environment._chunkSize;
			_bandwidthLimitation=environment._bandwidthLimitation;
			_failedUploadTTL=environment._failedUploadTTL;
			_maxRequestLength=environment._maxRequestLength;
			_strongMaxRequestLength=environment._strongMaxRequestLength;
			_temporaryPath=environment._temporaryPath;
			_saveDirectlyTo=environment._saveDirectlyTo;
			_uploadId=environment._uploadId;
			_processPages=environment._processPages;
			_ignorePages=environment._ignorePages;
			_serialNumber=environment._serialNumber;
			_allowedFileExtentions=environment._allowedFileExtentions;
			_httpRuntimeMaxRequestLength=environment._httpRuntimeMaxRequestLength;
			_httpRuntimeExecutionTimeout=environment._httpRuntimeExecutionTimeout;
			_executionTimeout=environment._executionTimeout;
			_RenveRioRequestLengthExceeded=environment._RenveRioRequestLengthExceeded;
			_RenveRioException = environment._RenveRioException;
			_RenveRioCoreException = environment._RenveRioCoreException;
			_RenveRioConfigException = environment._RenveRioConfigException;
			_DefaultExceptionRedirect=environment._DefaultExceptionRedirect;
			_RenveRioLicenseException = environment._RenveRioLicenseException;
			_writeToSystemEventLog=environment._writeToSystemEventLog;
		}
		#endregion

		#region Loading Config
		internal void LoadUploadEnvironment() {

			// The httpRuntime values are read first so they can stand in for MaxRequestLength and
			// ExecutionTimeout when the section or the key is missing.
			_httpRuntimeMaxRequestLength=GetHttpRuntimeMaxRequestLength();
			_httpRuntimeExecutionTimeout=GetExecutionTimeout();

			System.Collections.IDictionary environment;
			environment = (System.Collections.IDictionary)ConfigurationSettings.GetConfig("MeltaNix.RenveRio/Environment");

			if(environment==null) {
				// With no Environment section at all, every key keeps its default and the
				// ErrorsProcessing section is still read.
				_executionTimeout=_httpRuntimeExecutionTimeout;
				_maxRequestLength=_httpRuntimeMaxRequestLength;
				environment=new System.Collections.Hashtable();
			}

			
			if(environment["TemporaryPath"]!=null) {
				try {
					// An empty string fails on the index check below and is reported as a config
					// error, so an empty TemporaryPath can never be loaded.
					_temporaryPath=(string)environment["TemporaryPath"];
					if(_temporaryPath[_temporaryPath.Length-1]!='\\') {
						_temporaryPath+='\\';
					}	
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"TemporaryPath\" parameter");
				}
			}

			if(environment["ChunkSize"]!=null) {
				try {
					// This bypasses the ChunkSize setter, so a configured value outside 1..65536
					// is accepted without any range check.
					_chunkSize=int.Parse((string)environment["ChunkSize"]);
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"ChunkSize\" parameter");
				}
			}

			if(environment["UseRenveRioModule"]!=null) {
				try {
					_useRenveRioModule=bool.Parse((string)environment["UseRenveRioModule"]);
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"UseRenveRioModule\" parameter");
				}
			}

			if(environment["SaveDirectlyTo"]!=null) {
				try {
					// the setter appends the trailing backslash and keeps "" (no direct saving)
					SaveDirectlyTo=(string)environment["SaveDirectlyTo"];
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"SaveDirectlyTo\" parameter");
				}
			}

			if(environment["EnableProgressInfo"]!=null) {
				try {
					_enableProgressInfo=bool.Parse((string)environment["EnableProgressInfo"]);
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"EnableProgressInfo\" parameter");
				}
			}

			if(environment["SerialKey"]!=null) {
				// The SerialKey is not wrapped in a try block, so a bad value surfaces through
				// License rather than as an RenveRioConfigException.
				License.SerialKey=(string)environment["SerialKey"];
			}

			if(environment["UploadIDParameter"]!=null) {
				try {
					_uploadId=(string)environment["UploadIDParameter"];
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"UploadIDParameter\" parameter");
				}
			}

			if(environment["ProcessPages"]!=null) {
				try {
					_processPages=(string)environment["ProcessPages"];
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"ProcessPages\" parameter");
				}
			}

			if(environment["IgnorePages"]!=null) {
				try {
					_ignorePages=(string)environment["IgnorePages"];
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"IgnorePages\" parameter");
				}
			}

			if(environment["AllowedFileExtentions"]!=null) {
				try {
					_allowedFileExtentions=(string)environment["AllowedFileExtentions"];
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"AllowedFileExtentions\" parameter");
				}
			}

			if(environment["BandwidthLimitation"]!=null) {
				try {
					_bandwidthLimitation=int.Parse((string)environment["BandwidthLimitation"]);
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"BandwidthLimitation\" parameter");
				}
			}

			if(environment["MaxRequestLength"]!=null) {
				try {
					// This skips the setter's range check, so zero or negative values are accepted
					// when they come from config.
					_maxRequestLength=long.Parse((string)environment["MaxRequestLength"]);
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"MaxRequestLength\" parameter");
				}
			} else {
				// This falls back to httpRuntime, which may itself be 4096 if reading the runtime
				// setting failed.
				_maxRequestLength=_httpRuntimeMaxRequestLength;
			}

			if(environment["ExecutionTimeout"]!=null) {
				try {
					_executionTimeout=long.Parse((string)environment["ExecutionTimeout"]);
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"ExecutionTimeout\" parameter");
				}
			}else {
				
				// If reading httpRuntime failed, the timeout becomes -1.
				_executionTimeout=_httpRuntimeExecutionTimeout;
			}

			if(environment["UploadTTL"]!=null) {
				try {
					_failedUploadTTL=int.Parse((string)environment["UploadTTL"]);
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"UploadTTL\" parameter");
				}
			}

		
			environment = (System.Collections.IDictionary)ConfigurationSettings.GetConfig("MeltaNix.RenveRio/ErrorsProcessing");
			// The error-handling keys live in their own section, which is optional even when the
			// Environment section exists.
			if(environment==null) return;

			if(environment["ThrowErrorsImmediately"]!=null) {
				try {
					_throwErrorsImmediately=bool.Parse((string)environment["ThrowErrorsImmediately"]);
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"ThrowErrorsImmediately\" parameter");
				}
			}
			if(environment["RenveRioRequestLengthExceededRedirect"]!=null) {
				try {
					_RenveRioRequestLengthExceeded=(string)environment["RenveRioRequestLengthExceededRedirect"];
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"RenveRioRequestLengthExceededRedirect\" parameter");
				}
			}
			if(environment["RenveRioCoreExceptionRedirect"]!=null) {
				try {					
					_RenveRioCoreException=(string)environment["RenveRioCoreExceptionRedirect"];
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"RenveRioCoreExceptionRedirect\" parameter");
				}
			}
			if(environment["RenveRioLicenseExceptionRedirect"]!=null) {
				try {
					_RenveRioLicenseException=(string)environment["RenveRioLicenseExceptionRedirect"];
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"RenveRioLicenseExceptionRedirect\" parameter");
				}
			}
			if(environment["RenveRioConfigExceptionRedirect"]!=null) {
				try {
					_RenveRioConfigException=(string)environment["RenveRioConfigExceptionRedirect"];
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"RenveRioConfigExceptionRedirect\" parameter");
				}
			}
			if(environment["RenveRioExceptionRedirect"]!=null) {
				try {
					_RenveRioException=(string)environment["RenveRioExceptionRedirect"];
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"RenveRioExceptionRedirect\" parameter");
				}
			}
			if(environment["DefaultExceptionRedirect"]!=null) {
				try {
					_DefaultExceptionRedirect=(string)environment["DefaultExceptionRedirect"];
				}
				catch (Exception) {
					// The message quotes a key name that differs from the key that was actually
					// read.
					throw new RenveRioConfigException("Invalid value of the \"DefaultExceptionRedirectRedirect\" parameter");
				}
			}
			if(environment["WriteToSystemEventLog"]!=null) {
				try {
					_writeToSystemEventLog=bool.Parse((string)environment["WriteToSystemEventLog"]);
				}
				catch (Exception) {
					throw new RenveRioConfigException("Invalid value of the \"WriteToSystemEventLog\" parameter");
				}
			}
		}

		internal long GetHttpRuntimeMaxRequestLength() {
			object httpRuntimeSection=null;
			Type httpRuntimeType=null;
			PropertyInfo httpMaxRequestLengthPropertyInfo;
			BindingFlags flags=BindingFlags.Instance | BindingFlags.Public | 
				BindingFlags.NonPublic;

			try {
				
				// Reflection is used because the type of the httpRuntime section, and the casing
				// of its property name, differ between framework versions, so both
				// "maxRequestLength" and "MaxRequestLength" are tried.
				httpRuntimeSection =  HttpContext.Current.GetConfig("system.web/httpRuntime");
				httpRuntimeType = httpRuntimeSection.GetType();
				httpMaxRequestLengthPropertyInfo = httpRuntimeType.GetProperty("maxRequestLength",flags);
			
				if(httpMaxRequestLengthPropertyInfo==null) {
					httpMaxRequestLengthPropertyInfo = httpRuntimeType.GetProperty("MaxRequestLength",flags);
				}

				if(httpMaxRequestLengthPropertyInfo==null) {
					// 4096 is returned both when the property is missing and when any step throws,
					// including a null HttpContext.Current.
					return 4096;
				}
				long maxlength = long.Parse(httpMaxRequestLengthPropertyInfo.GetValue(httpRuntimeSection,null).ToString());
				// 1.1 used code only
				if(System.Environment.Version.Major < 2) return maxlength/1024;
				return maxlength;
			}catch {
				return 4096;
			}
		}

		internal long GetExecutionTimeout() {
			object httpRuntimeSection=null;
			Type httpRuntimeType=null;
			PropertyInfo httpExecutionTimeoutPropertyInfo;
			BindingFlags flags=BindingFlags.Instance | BindingFlags.Public | 
				BindingFlags.NonPublic;

			try {
				
				httpRuntimeSection =  HttpContext.Current.GetConfig("system.web/httpRuntime");
				httpRuntimeType = httpRuntimeSection.GetType();
				httpExecutionTimeoutPropertyInfo = httpRuntimeType.GetProperty("executionTimeout",flags);

				if(httpExecutionTimeoutPropertyInfo==null) {
					httpExecutionTimeoutPropertyInfo = httpRuntimeType.GetProperty("ExecutionTimeout",flags);
				}

				// If neither property name exists, the null PropertyInfo throws here and the catch
				// returns -1. From 2.0 on the value is a TimeSpan, taken in seconds.
				object timeout = httpExecutionTimeoutPropertyInfo.GetValue(httpRuntimeSection,null);
				if(timeout is TimeSpan) return (long)((TimeSpan)timeout).TotalSeconds;
				return long.Parse(timeout.ToString()); 
			}catch {
				return -1;
			}
		}
		#endregion

		#region Public Properties
		/// <summary>
		/// Specifies the parameter name which usually contains Upload ID and manages via URL.<br/>
		/// You can receive real UploadID value by the parameter name at the client side by 
		/// GetValue() or SetValue() functions or directly by URL specifying.<br/>
		/// Setting from config section<br/>
		/// <b>Execution order:</b> 4 level
		/// </summary>
		/// <code>
		/// http://localhost/upload.aspx?UploadID=123
		/// //where UploadID is default parameter that could be changed to any name
		/// // and to contains UploadID (.Count property of UploadStatus class)
		/// </code>	
		public string UploadIDParameter {
			get {
				return _uploadId;
			}
			set {
				_uploadId = value;
			}
		}
		
		/// <summary>
		/// Sets the maximum data receive rate from the client for the upload. If -1 then no limits are specified.<br/>
		/// Setting from form<br/>
		/// <b>Execution order:</b> 1 level
		/// </summary>
		/// <code>
		/// Upload upload = new Upload();
		/// upload.Environment.BandwidthLimitation = 128;
		/// // the upload must not receive data from the client more speed than 128 bytes per second
		/// upload.Save();
		/// </code>	
		public int BandwidthLimitation {
			
			get {
				return _bandwidthLimitation;
			}
			set {
				_bandwidthLimitation = value;
			}
		}

		/// <summary>
		/// Specifies whether to collect the statistic information for the processing upload. If true then 
		/// information of the upload could be polled from the server by UploadStatus property. 
		/// Becouse collecting of this info is global one, so there is 
		/// no sense to specify this property in respect to a definitional upload.		/// 
		/// Setting from config section.<br/>
		/// <b>Execution order:</b> 4 level
		/// </summary>
		public bool EnableProgressInfo {
			
			get {
				return _enableProgressInfo;
			}
			set {
				_enableProgressInfo = value;
			}
		}
		
		/// <summary>
		/// Specifies the physical path of the directory where to save uploaded files <b>directly</b> 
		/// without saving them to the temporary location.<br/>
		/// Note that this option has no difference in which call is used to save the uploaded 
		/// files last Save(path) or Save(). Because of this it is considered resonable
		/// to use the combination SaveDirectlyTo & Save() or SaveTemporary() & Save(path)<br/>
		/// To ensure the speed of processing set this parameter to other physical drive than TemporaryPath since all the operations 
		/// on the file system activate the CPU in a complex way on the same drive as of other hardware so will slow down 
		/// general processing. That's why TemporaryPath and SaveDirectlyTo parameters should have correspond to different drives.<br/>
		/// <b>Execution order:</b> 2 level
		/// </summary>
		/// <code>
		/// // The file will be saved right away the Save() method is raised to 
		/// // ..\Uploads\ folder
		/// Upload upload1 = new Upload();
		/// upload1.Environment.SaveDirectlyTo = "c:\\inetpub\\wwwroot\\Uploads\\";		
		/// upload1.Save();
		/// </code>	
		public string SaveDirectlyTo {
			
			get {
				return _saveDirectlyTo;
			}
			set {
				// A null value throws NullReferenceException; an empty string (the default, no
				// direct saving) is kept, otherwise a trailing backslash is appended when missing.
				if(value!="" && value[value.Length-1]!='\\') {
					value+="\\";
				}
				_saveDirectlyTo = value;
			}
		}

		/// <summary>
		/// Specifies the "chunk" size recieved from the client per one call of Receive function of
		/// a socket from which the request is assembled by the server so the client stream recieves by doses
		/// so transferring speed of the client depends of this value very much.<br/>
		/// For instance, if this parameter is too small, then the stream recieve will be too slow. 
		/// For RenveRio and in general for the .NET Framework the more optimal value of this parameter is 16384 bytes (16 kb)
		/// which is set by default, while the maximum value is 65536.<br/>
		/// In .NET Framework the internal http(s) processing objects are used for assemblying the client 
		/// request(requests), any operations with socket was mentioned for the information only.<br/>
		/// Setting from config section<br/>
		/// <b>Execution order:</b> 4 level
		/// </summary>
		/// <code>
		/// Upload upload = new Upload();
		/// upload.Environment.ChunkSize = 2048; // 2kb at second
		/// upload.Save();
		/// </code>	
		public int ChunkSize {
			
			get {
				return _chunkSize;
			}
			set {
				// An out-of-range value either throws or is clamped to 65536, even when it was too
				// small. For example, 0 becomes 65536 when errors are not thrown.
				if(value>65536 || value<1) {
					if(_throwErrorsImmediately) 
						throw new RenveRioConfigException("Value of ChunkSize parameter cannot be greater than 65536 and less than 1 bytes");
					_chunkSize=65536;
				}else {
					_chunkSize = value;
				}
			}
		}
		
		/// <summary>
		/// Specifies the physical folder path where the processing files will be located
		/// before the uploaded files will be ready to save.<br/>
		/// Setting from config section<br/>
		/// <b>Execution order:</b> 4 level
		/// </summary>
		/// <code>
		/// Upload upload = new Upload();
		/// upload.Environment.TemporaryPath = "c:\\tempfolder\\";
		/// upload.Save();
		/// </code>	
		public string TemporaryPath {
			
			get {
				return _temporaryPath;
			}
			set {
				if(value[value.Length-1]!='\\') {
					value+="\\";
				}
				_temporaryPath = value;
			}
		}

		/// <summary>
		/// Specifies the maximum value of the permissible uploaded request.<br/>
		/// Note that this value cannot be greater than httpRuntime "maxRequestLength" element value 
		/// from .NET Framework configuration.<br/>
		/// Setting from config section
		/// <b>Execution order:</b> 4 level
		/// </summary>
		/// <code>
		/// Upload upload = new Upload();
		/// upload.Environment.MaxRequestLength = 2097152;
		/// upload.Save();		
		/// </code>	
		public long MaxRequestLength {
			
			get {
				return _maxRequestLength;
			}
			set {
				// Valid range is 1 through 4294967296 inclusive.
				if(value<=0 || value>4294967296) {
					throw new RenveRioConfigException("Value of MaxRequestLength parameter should be greater than 0 and less than 4294967296");
				}else {
					_maxRequestLength = value;
				}
			}
		}
		
		/// <summary>
		/// Specifies the value of maximum time of the execution of the RenveRio module calls, especially before it completes.<br/>
		/// Note that this value cannot be greater than HttpRuntimeSection "executionTimeout" element value 
		/// from .NET Framework configuration.<br/>
		/// Setting from config section<br/>
		/// <b>Execution order:</b> 4 level
		/// </summary>
		/// <code>
		/// Upload upload = new Upload();
		/// upload.Environment.ExecutionTimeout = 9000000;
		/// upload.Save();
		/// </code>	
		public long ExecutionTimeout {
			
			get {
				return _executionTimeout;
			}
			set {
				if(value<=0) 
					throw new RenveRioConfigException("Value of ExecutionTimeout parameter should be greater than 0");				
				_executionTimeout = value;
			}
		}
		
		/// <summary>
		/// Specifies the name of a Web Form the URL of which should be processed via the RenveRio module.<br/>
		/// This option processes mulitple pages adding them via a char ';' like:<br/>
		/// FirstPage.aspx;SecondPage.aspx;ThirdPage.aspx<br/>
		/// The default value is * that means every Web Form will be processed by RenveRio module.<br/>
		/// Setting from config section<br/>
		/// <b>Execution order:</b> 4 level
		/// </summary>
		/// <code>
		/// Upload upload = new Upload();
		/// upload.Environment.ProcessPages = "upload.aspx;druga.aspx";
		/// upload.Save();
		/// </code>	
		public string ProcessPages {
			
			get {
				return _processPages;
			}
			set {
				_processPages = value;
			}
		}

		/// <summary>
		/// Specifies the name of a Web Form the URL of which should be processed via the RenveRio module.<br/>
		/// This option processes mulitple pages adding them via a char ';' like:<br/>
		/// FirstPage.aspx;SecondPage.aspx;ThirdPage.aspx<br/>
		/// The default value is "" that means every Web Form will be processed by RenveRio module.<br/>
		/// Setting from config section<br/>
		/// <b>Execution order:</b> 4 level
		/// </summary>
		/// <code>
		/// Upload upload = new Upload();
		/// upload.Environment.IgnorePages = "aspx2test.aspx";
		/// upload.Save();
		/// </code>	
		public string IgnorePages {
			
			get {
				return _ignorePages;
			}
			set {
				_ignorePages = value;
			}
		}
		
		/// <summary>
		/// Specifies file extensions that will be allowed for upload. For instance:<br/>
		/// upload.Environment.AllowedFileExtentions = "jpg,bmp,gif";<br/>
		/// The default value is "" that means that all file extensions are allowed.<br/>
		/// Setting from config section<br/>
		/// <b>Execution order:</b> 4 level
		/// </summary>
		/// <code>
		/// Upload upload = new Upload();
		/// upload.Environment.AllowedFileExtentions = "jpg,bmp,gif";
		/// upload.Save();
		/// </code>	
		public string AllowedFileExtentions {
			
			get {
				return _allowedFileExtentions;
			}
			set {
				_allowedFileExtentions = value;
			}
		}
		
		/// <summary>
		/// Use it to specify the life time of the uploaded data.<br/>
		/// It makes sense to specify this parameter not in case of instance processing but for the global one. 
		/// This is the time to hold all the processing data of all uploads by server.
		/// Setting from config section.<br/>
		/// <b>Execution order:</b> 4 level
		/// </summary>
		/// <code>
		/// Upload upload = new Upload();
		/// upload.Environment.UploadTTL = 3000;
		/// upload.Save();
		/// </code>	
		public int  UploadTTL {
			
			get {
				return _failedUploadTTL;
			}
			set {
				_failedUploadTTL = value;
			}
		}
		
		/// <summary>
		/// Specifies whether exceptions will be automatically redirected a defined in config pages automatically.<br/>
		/// In case of setting the following properties:<br/>
		/// DefaultExceptionRedirect, RenveRioExceptionRedirect, RenveRioCoreExceptionRedirect,
		/// RenveRioConfigExceptionRedirect, RenveRioLicenseExceptionRedirect, RenveRioRequestLengthExceededRedirect<br/>
		/// If true then the application will be redirected automatically to a Web Form defined in a specified property
		/// (see in details District properties). Excluding the property RenveRioRequestLengthExceededRedirect that
		/// is redirected always if defined not depending to ThrowErrorsImmediately property.
		/// Setting from config section.<br/>
		/// <b>Execution order:</b> 4 level
		/// </summary>
		/// <code>
		/// Upload upload = new Upload();
		/// upload.Environment.ThrowErrorsImmediately = true;
		/// // will be redirected according to the settings.
		/// upload.Save();
		/// </code>	
		public bool ThrowErrorsImmediately {
			
			get {
				return _throwErrorsImmediately;
			}
			set {
				_throwErrorsImmediately = value;
			}
		}

		/// <summary>
		/// Gets/sets the Web Page name for auto redirect on any errors are possible.<br/>
		/// Actual only if ThrowErrorsImmediately=false<br/>
		/// Setting from config section.<br/>
		/// <b>Execution order:</b> 3 level
		/// </summary>
		public string DefaultExceptionRedirect {
			
			get {
				return _DefaultExceptionRedirect;
			}
			set {
				_DefaultExceptionRedirect = value;
			}
		}

		/// <summary>
		/// Gets/sets the Web Page name for auto redirect on any RenveRio exceptions.<br/>
		/// Actual only if ThrowErrorsImmediately=false<br/>
		/// Setting from config section.<br/>
		/// <b>Execution order:</b> 3 level
		/// </summary>
		public string RenveRioExceptionRedirect {
						
			get {
				return _RenveRioException;
			}
			set {
				_RenveRioException = value;
			}
		}

		/// <summary>
		/// Gets/sets the Web Page name for auto redirect on exceptions of the UploadCore object.
		/// Actual only if ThrowErrorsImmediately=false<br/>
		/// Setting from config section.<br/>
		/// <b>Execution order:</b> 3 level
		/// </summary>
		public string RenveRioCoreExceptionRedirect {
						
			get {
				return _RenveRioCoreException;
			}
			set {
				_RenveRioCoreException = value;
			}
		}

		/// <summary>
		/// Gets/sets the Web Page name for auto redirect on RenveRio configuration exceptions.<br/>
		/// Actual only if ThrowErrorsImmediately=false<br/>
		/// Setting from config section.<br/>
		/// <b>Execution order:</b> 3 level
		/// </summary>
		public string RenveRioConfigExceptionRedirect {			
			
			get {
				return _RenveRioConfigException;
			}
			set {
				_RenveRioConfigException = value;
			}
		}

		/// <summary>
		/// Gets/sets the Web Page name for auto redirect on license exceptions.<br/>
		/// Actual only if ThrowErrorsImmediately=false<br/>
		/// Setting from config section.<br/>
		/// <b>Execution order:</b> 3 level
		/// </summary>
		public string RenveRioLicenseExceptionRedirect {			
			
			get {
				return _RenveRioLicenseException;
			}
			set {
				_RenveRioLicenseException = value;
			}
		}

		/// <summary>
		/// Gets/sets the Web Page name for auto redirect on Request Length Exceeded exceptions.<br/>
		/// Actual only if ThrowErrorsImmediately=false<br/>
		/// Setting from config section.<br/>
		/// <b>Execution order:</b> 3 level
		/// </summary>
		public string RenveRioRequestLengthExceededRedirect {			
						
			get {
				return _RenveRioRequestLengthExceeded;
			}
			set {
				_RenveRioRequestLengthExceeded = value;
			}
		}

		/// <summary>
		/// Specify whether the certain RenveRio errors will be written to Windows Application Event Log.<br/>
		/// Explicity set in config section only.<br/>
		/// See Readme.rtf file for details.
		/// </summary>
		public bool  WriteToSystemEventLog {
			
			get {
				return _writeToSystemEventLog;
			}
			set {
				_writeToSystemEventLog = value;
			}
		}

		#endregion
	}
}
