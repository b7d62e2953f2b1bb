using System.Web;
using System.Collections;

namespace MeltaNix.RenveRio {
	/// <summary>
	/// Manages uploads.
	/// </summary>
	public class UploadsManager {

		#region Constructors
		internal UploadsManager(){ }
		#endregion

		#region Properties
		/// <summary>
		/// Gets the full list of UploadID values that are processing at the moment 
		/// or completed uploads with failed state, for instance. To cancel uploads ID could be uased.
		/// Using this is impossible to determine the UploadID as implicitly the 
		/// Status and Files of the uploads by it.
		/// </summary>
		public static string [] AllUploadIDs {

			get {
				// The keys are read and copied under SyncRoot, so a concurrent add or remove cannot
				// make the count and the copy disagree.
				lock(RenveRioModule.uploads.SyncRoot) {
					string[] ids = new string[RenveRioModule.uploads.Keys.Count];
					RenveRioModule.uploads.Keys.CopyTo(ids,0);
					return ids;
				}
			}
		}

		/// <summary>
		/// Gets the number of all the processing uploads.
		/// </summary>
		public static int UploadsCount {

			get {
				// Count includes finished uploads that are still held, not only the running ones.
				return RenveRioModule.uploads.Count;
			}
		}
		#endregion

		#region Main Methods
		/// <summary>
		/// Gets information about the upload by unique UploadID.<br/>
		/// Method is useful for the upload progress bar to view the statistics of the upload at the server side.<br/>
		/// If upload is completed then it could be completed in one of the following reasons:<br/>
		/// 1. REJECTED - the upload was rejected bacause of some errors.  Call GetException method to view the cause.<br/>
		/// 2. FAILED   - the connection with the client was lost. It could be failed by TIMEOUT or by some 
		/// life time control due timing options only.<br/>
		/// 3. COMPLETE - The upload is completed successfully.<br/>
		/// 4. CANCELLED - The upload is cancelled by the call of the method Cancel() by user.<br/>
		/// </summary>
		/// <param name="UploadId">Upload ID value by a form with the enctype="multipart/form-data" attribute.</param>
		/// <returns>Upload class.</returns>
		/// <code>
		/// Upload upload;
		/// upload = UploadsManager.GetUpload("123456"); // any key of the upload
		/// //you could check the state of the upload
		/// if(upload.Status.State == UploadState.FAILED) { }		
		/// </code>		
		public static Upload GetUpload(string UploadId) {
			
			if(UploadId == null) {
				throw new System.ArgumentNullException("UploadId");
			}

			Upload upload;
			lock(RenveRioModule.uploads.SyncRoot) {
				// The lookup happens under SyncRoot so it cannot race a module thread that is
				// adding or removing uploads.
				upload = (Upload)RenveRioModule.uploads[UploadId];
			}
			if(upload!=null) return upload;

			// An unknown ID never returns null; it always returns a new Upload built from the ID.
			return new Upload(UploadId);			
		}

		/// <summary>
		/// Gets information about the upload inside Upload instance event handler.
		/// Method is useful for a global progress bar to view the statistics 
		/// of the multiple upload processes at the server side.
		/// </summary>
		/// <returns>Upload class.</returns>
		/// <code>
		/// Upload upload;
		/// upload = UploadsManager.GetUpload(); // get an instance of the processing upload
		/// if(upload!=null && upload.Status.State == UploadState.FAILED) { }
		/// </code>		
		public static Upload GetUpload() {
			
			// This key must match how the module builds its ID: the context hash code followed by
			// the request timestamp ticks. For example, hash 12345 and ticks 633 give "12345633".
			// It returns null outside a tracked request.
			string UploadId = HttpContext.Current.GetHashCode().ToString() + HttpContext.Current.Timestamp.Ticks.ToString();

			Upload upload;
			lock(RenveRioModule.uploads.SyncRoot) {
				upload = (Upload)RenveRioModule.uploads[UploadId];
			}
			return upload;
		}

		/// <summary>
		/// Gets information about all the processing uploads.
		/// </summary>		
		/// <returns>IList collection of Upload class.</returns>
		/// <code>
		/// IList allUploads = UploadsManager.GetUploads();
		/// foreach(Upload upload in allUploads) {
		///		foreach(UploadedFile f in upload.Files) {
		///			Response.Write(f.FileName);
		///		}
		///		//Messages - contains all the errors, exceptions and system info.
		///		Response.Write(upload.Messages);
		///	}
		/// </code>	
		public static IList GetUploads() {
			ArrayList retVal = new ArrayList();
			lock(RenveRioModule.uploads.SyncRoot) {
				foreach(object o in RenveRioModule.uploads.Values) {
					// The list is a snapshot, so uploads added later are not included, but each
					// Upload object is shared with the live table.
					retVal.Add(o);
				}
			}
			return retVal;
		}


		/// <summary>
		/// Gets information about all the processing uploads by specified state.<br/>
		/// Useful when is necessary to view the full list of the uploads with
		/// the failed state, for instance.
		/// </summary>
		/// <param name="state">State of uploads to retreive.</param>
		/// <returns>IList collection of Upload class.</returns>
		/// <code>
		/// IList failedUploads = UploadsManager.GetUploads(UploadState.Failed);
		/// foreach(Upload upload in failedUploads) {
		///		foreach(UploadedFile f in upload.Files) {
		///			Response.Write(f.FileName);
		///		}
		///		//Messages - contains all the errors, exceptions and system info.
		///		Response.Write(upload.Messages);
		///	}
		/// </code>	
		public static IList GetUploads(UploadState state) {
			ArrayList retVal = new ArrayList();
			lock(RenveRioModule.uploads.SyncRoot) {
				foreach(object o in RenveRioModule.uploads.Values)
					if(((Upload)o).Status.State == state) 
						retVal.Add(o);
			}
			return retVal;
		}
		#endregion
	}
}
