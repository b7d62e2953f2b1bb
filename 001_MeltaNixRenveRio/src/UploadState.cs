namespace MeltaNix.RenveRio {
	/// <summary>
	/// The states of an upload are enumerated here
	/// </summary>
	public enum UploadState {
		///<summary>
		/// Indicates that upload is started but status has not yet been updated.
		///</summary>
		Initializing = 0,
		///<summary>Indicates that the uploading is in progress.</summary>
		Uploading = 1,
		///<summary>Indicates the uploading is complete.</summary>
		Complete = 2,
		///<summary>Indicates that the uploading failed (usually caused by life time).</summary>
		Failed = 3,
		///<summary>Indicates that the upload has been cancelled by the user.</summary>
		Cancelled = 4,
		///<summary>Indicates that the upload has been rejected due to the license restrictions or HTTP request problems.</summary>
		Rejected = 5
	}
}
