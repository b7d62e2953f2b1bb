using System;

namespace MeltaNix.RenveRio
{
	// Description : All the exceptions that can be thrown by the core are here.

	/// <summary>
	/// RenveRioException is the base class for all exceptions that are thrown 
	/// by the core objects of RenveRio
	/// </summary>
	public class RenveRioException : ApplicationException
	{
		/// <summary>
		/// Overrides the base stack trace when set; null falls back to the runtime trace.
		/// </summary>
		private string _StackTrace;
		/// <summary>
		/// Carries the id of the upload that failed so handlers can match the error to its request.
		/// </summary>
		internal string _UploadId;
		
		/// <summary>
		/// Initializes a new instance of the RenveRioException class with no error message or reference to the inner exception that is the cause of this exception.
		/// </summary>
		internal RenveRioException()
		{
		}
		/// <summary>
		/// Initializes a new instance of the RenveRioException class with a specified error message, inner exception and upload id.
		/// </summary>
		/// <param name="message">The error description.</param>
		internal RenveRioException(string message,Exception ex,string UploadId):base(message,ex)
		{
			_UploadId = UploadId;
		}
		/// <summary>
		/// Initializes a new instance of the RenveRioException class with a specified error message and upload id.
		/// </summary>
		/// <param name="message">The error description.</param>
		internal RenveRioException(string message, string UploadId):base(message)
		{
			_UploadId = UploadId;
		}
		/// <summary>
		/// Initializes a new instance of the RenveRioException class with a specified error message and inner exception, taking its upload id.
		/// </summary>
		/// <param name="message">The error description.</param>
		internal RenveRioException(string message, RenveRioException ex):base(message,ex)
		{
			_UploadId = ex._UploadId;
		}
		/// <summary>
		/// Gets a message that describes the exception and contains stack trace.
		/// </summary>
		public string StackTrace
		{
			get
			{
				if(_StackTrace == null)
					return base.StackTrace;
				else
					return _StackTrace;
			}
			set
			{
				_StackTrace = value;
			}
		}
		public override string ToString()
		{
			return base.ToString ();
		}
	}	

	public class RenveRioCoreException : RenveRioException
	{
		internal RenveRioCoreException()
		{

		}
		internal RenveRioCoreException(string message, string UploadId):base(message, UploadId)
		{
		}
	}
	public class RenveRioLicenseException : RenveRioException
	{
		internal RenveRioLicenseException()
		{

		}
		/// <summary>
		/// License errors may occur before any upload exists, so the id is left empty.
		/// </summary>
		internal RenveRioLicenseException(string message): base(message,"")
		{
		}
		internal RenveRioLicenseException(string message, string UploadId):base(message,UploadId)
		{
		}

	}


	public class RenveRioConfigException : RenveRioException
	{
		internal RenveRioConfigException()
		{

		}
		/// <summary>
		/// Configuration errors may be raised outside a request, so the upload id is empty.
		/// </summary>
		internal RenveRioConfigException(string message): base(message,"")
		{
		}
		internal RenveRioConfigException(string message, string UploadId):base(message,UploadId)
		{
		}

	}


	#region class RenveRioRequestLengthExceed
	///<summary>
	///This exception is thrown when the size of data bytes upload in http-request 
	///exceeds the maximum size permit by the configuration file or by default which is 4 MB.
	/// </summary>
	public class RenveRioRequestLengthExceeded : RenveRioException
	{
		/// <summary>
		/// Posted request size in bytes as reported to the caller, not the configured limit.
		/// </summary>
		internal long _length = 0;
		
		internal RenveRioRequestLengthExceeded(long length,string UploadId) : base("Maximum request length exceeded. The length of posted request is " + length.ToString() + " bytes",UploadId) 
		{
			_length = length;
			// Redundant with the base constructor, which already stores the id.
			_UploadId = UploadId;
		}

		internal RenveRioRequestLengthExceeded(long length, string message, string UploadId) : base(message,UploadId)
		{
			_length = length;
		}
	}
	#endregion

}
