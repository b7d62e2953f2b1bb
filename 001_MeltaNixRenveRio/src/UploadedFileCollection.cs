using System;
using System.Collections.Specialized;

namespace MeltaNix.RenveRio{
	/// <summary>
	/// Contains all uploaded files. Provides dictionary and list interfaces to access 
	/// uploaded files via field names and index in a collection.<br/>
	/// All collections are not thread safe.
	/// </summary>
	public class UploadedFileCollection : NameObjectCollectionBase {

		#region Constructor
		/// <summary>
		/// Initializes a new instance of UploadedFileCollection class.
		/// </summary>
		/// <remarks>The user will never create instances of this class. Collection
		/// is created in Upload class</remarks>
		internal UploadedFileCollection() { }
		#endregion

		#region Internal Methods
		/// <summary>
		/// Adds a new parameter name and value to the collection.
		/// </summary>
		/// <param name="key">Name of uploaded file and name of form field</param>
		/// <param name="file">Uploaded file</param>
		internal void AddFile(string key,UploadedFile file) {
			// NameObjectCollectionBase allows duplicate keys, so adding a second file under the
			// same field name keeps both entries; the string indexer then returns only the first
			// one.
			BaseAdd(key,file);
		}
		#endregion

		#region Properties
		/// <summary>
		/// Returns uploaded file from collection by field name.
		/// </summary>
		/// <param name="fieldName">Name of form field.</param>
		/// <value>
		/// Returns uploaded file from collection by field name. 
		/// Note that the properties are read-only.
		/// </value>
		/// <returns>UploadedFile object</returns>
		public UploadedFile this[string fieldName] {
			get {
				// Returns null when no entry has this field name, so callers must check for null
				// before using the file.
				return (UploadedFile)BaseGet(fieldName);
			}
		}

		/// <summary>
		/// Returns uploaded file from collection by index.
		/// </summary>
		/// <param name="index">Index of form field.</param>
		/// <value>
		/// Returns uploaded file from collection by index. 
		/// Note that the properties are read-only.
		/// </value>
		/// <returns>UploadedFile object</returns>
		public UploadedFile this[int index] {
			get {
				return (UploadedFile)BaseGet(index);
			}
		}

		/// <summary>
		/// Array of field names in collection.
		/// </summary>
		public string[] AllKeys {
			get {
				return base.BaseGetAllKeys();
			}
		}

		/// <summary>
		/// Count of uploaded files in the collection 
		/// and parameters with file contents too.
		/// </summary>
		public override int Count {
			get {
				return base.Count;
			}			
		}
		#endregion

		#region Other
		/// <summary>
		/// Get form field name of uploaded file by field index of the collection.
		/// </summary>
		/// <param name="index">Index of uploaded file.</param>
		/// <returns>Field name of uploaded file.</returns>
		public string GetKey(int index) {
			return base.BaseGetKey(index);
		}



		/// <summary>
		/// Disposes all the uploaded files. If the uploaded files were not saved to 
		/// permanent location, all the uploaded files will be lost. All temporary 
		/// files and resources will be deleted and released.<br/>
		/// This method calls automatically from the destructor.
		/// </summary>
		public void Dispose() {
			// Count is read on every pass, and entries may be null, which is why each one is
			// checked before Dispose is called.
			for(int i=0;i<Count;i++) {
				if(this[i]!=null) {
					this[i].Dispose();
				}
			}
		}

		/// <summary>
		/// Destructor. Releases all resources.
		/// </summary>
		~UploadedFileCollection() {
			// A finalizer runs on the finalizer thread in no fixed order, so the files it reaches
			// may already have been finalized on their own.
			Dispose();
		}
		#endregion
	}
}
