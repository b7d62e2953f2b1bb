using System;
using System.Web;

namespace MeltaNix.RenveRio{
	/// <summary>
	/// Contains the statistical information of the processing or completed uploads.
	/// </summary>
	public class UploadStatus {

		#region Internal Fields
		internal long _CurrentFileUploadedBytes=0;
		internal long _TotalBytes=0;
		internal long _UploadedBytes=0;
		internal UploadState _State;
		internal string _CurrentFileName="";
		internal DateTime _StartTime=DateTime.MinValue;
		internal DateTime _EndTime = DateTime.MinValue;
		internal int _UploadedFilesCount=0;
		internal string _UserAgent="";
		internal string _UserHostAdress="";
		internal string _UserHostName="";
		internal string _UploadId="";
		internal DateTime _TimePrevUploadedBytes; // to determine BytesPerSecond if polled
		internal long _PrevUploadedBytes;
		private DateTime newTime;
		/// <summary>
		/// This caches the last rate, so polls between byte changes return the same figure rather
		/// than 0.
		/// </summary>
		private int lastBytesPerSecond;
		#endregion

		#region Constructors
		internal UploadStatus(string uploadId) {			
			_UploadId = uploadId;
			Reset();
		}
		#endregion

		#region Methods
		internal void Reset() {			
			_State = UploadState.Initializing; //by default
			_CurrentFileUploadedBytes=0;
			_TotalBytes=0;
			_UploadedBytes=0;
			_TimePrevUploadedBytes = System.DateTime.Now;
			_PrevUploadedBytes = 0;
		}
		#endregion

		#region Properties
		/// <summary>
		/// Gets the unique UploadID value.
		/// </summary>
		public string UploadID {			
			get {
				return _UploadId;
			}
		}

		/// <summary>
		/// Gets the States of processing upload. If COMPLETE, FAILED, CANCELLED or REJECTED then
		/// upload is complete and no statistical information is actual for getting.
		/// </summary>
		public UploadState State { 
			
			get {
				return _State;
			}
		}

		/// <summary>
		/// Gets the name of the currenly uploaded file.
		/// Do not use it it program event handlers such Upload.Initigalize(), for instance
		/// because no files recieved yet by upload.
		/// </summary>
		public string CurrentFileName {			
			
			get {
				return _CurrentFileName;
			}
		}

		/// <summary>
		/// Percents of done uploaded bytes.
		/// </summary>
		public int PercentsDone {

			get {
				if(this._TotalBytes!=0) {
					// For example, 512 uploaded of 2048 total gives 25.
					return (int)System.Math.Round((double)this._UploadedBytes/this._TotalBytes*100,0);
				}else{
					return 0; // not initialized yet
				}
			}
		}

		/// <summary>
		/// Number of uploaded bytes of the underdone file (not a total).
		/// </summary>
		public long CurrentFileUploadedBytes {			
			
			get {
				return _CurrentFileUploadedBytes;
			}
		}

		/// <summary>
		/// The total number of entirely uploaded files on the processing uploads at the moment;
		/// </summary>
		public int UploadedFilesCount {			
			
			get {
				return _UploadedFilesCount;
			}
		}

		/// <summary>
		/// The total number of the uploaded and the underdone files on the processing uploads at the moment;
		/// </summary>
		public long UploadedBytes {			
			
			get {
				return _UploadedBytes;
			}
		}

		/// <summary>
		/// The total size of all uploading files. Determines right after the upload returns control to a client
		/// after all the Initialixing() processing methods.
		/// </summary>
		public long  TotalBytes {
			
			get {
				return _TotalBytes;
			}
		}
		
		/// <summary>
		/// Average number of uploaded bytes per second per the general upload time.
		/// </summary>
		public int BytesPerSecondAvg {			
			
			get {
				if(this.StartTime!=DateTime.MinValue) {
					if(State!=UploadState.Complete) {
						// Right after StartTime is set, the elapsed seconds may be near 0, which
						// gives a very large value or an overflowed cast.
						return (int)(_UploadedBytes/System.DateTime.Now.Subtract(this.StartTime).TotalSeconds);
					}else{
						// This is taken only for Complete; other finished states keep using Now,
						// so their average keeps falling.
						return (int)(_UploadedBytes/EndTime.Subtract(StartTime).TotalSeconds);
					}					
				}else{
					return 0; // not initialized yet
				}
			}
		}

		/// <summary>
		/// Number of uploaded bytes per second during the period of last polling. 
		/// This information is usefull when poll to the server upload transferring speed is getting.
		/// </summary>
		public int BytesPerSecond {
			get {
				if(this.StartTime!=DateTime.MinValue) {
					if(_UploadedBytes!=_PrevUploadedBytes) {
						newTime = System.DateTime.Now;
						// Reading this property changes state: the bytes and time of this poll
						// become the baseline for the next one, so two callers polling share and
						// disturb each other's interval.
						lastBytesPerSecond = (int)( (_UploadedBytes-_PrevUploadedBytes) / newTime.Subtract(_TimePrevUploadedBytes).TotalSeconds );
						_PrevUploadedBytes = _UploadedBytes;
						_TimePrevUploadedBytes = newTime;
					}
					return lastBytesPerSecond;
				}else{
					return 0; // not initialized yet
				}
			}
		}
		
		/// <summary>
		/// The exact date and time of the processing upload start.
		/// </summary>
		public DateTime StartTime {			
			
			get {
				return _StartTime;
			}
		}

		/// <summary>
		/// Returns elapsed time of the processing upload in seconds since the upload start.
		/// </summary>
		public int ElapsedTime {
			
			get {
				int retval = -1; // -1 no initialized
				if(_StartTime!=DateTime.MinValue && _State != UploadState.Complete) {
					retval = (int)(DateTime.Now.Subtract(_StartTime).TotalSeconds);
				}
				return retval;
			}
		}
		
		/// <summary>
		/// Returns remining processing time of the upload in seconds (average) since the upload start.
		/// If the time cannot be calculated -1 is returned.
		/// </summary>
		public int RemainingTime {
			
			get {
				int retval = -1;
				if(BytesPerSecondAvg!=0 && _State != UploadState.Complete) { 
					// For example, 1000 remaining bytes at 100 bytes per second gives 10.
					retval = (int)((_TotalBytes - _UploadedBytes) / BytesPerSecondAvg);
				}
				return retval;
			}
		}

		/// <summary>
		/// The close date of the processing upload including uploads with the states
		/// Failed, Canceled or Rejected also.
		/// </summary>
		public DateTime EndTime {			
			
			get {
				return _EndTime;
			}
		}

		/// <summary>
		/// The User-agent header information of the client is passed to server during the upload process.
		/// This is well use to determine the browser version and/or type.
		/// </summary>
		public string UserAgent {			
			
			get {
				return _UserAgent;
			}
		}

		/// <summary>
		/// The client IP-adress.
		/// </summary>
		public string UserHostAdress {			
			
			get {
				return _UserHostAdress;
			}
		}

		/// <summary>
		/// The client host name if the information is available.
		/// </summary>
		public string UserHostName {			
			
			get {
				return _UserHostName;
			}
		}
		#endregion
	}
}
