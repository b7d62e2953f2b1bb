using System;
using System.Collections.Specialized;

namespace MeltaNix.RenveRio
{
	// Description :  To accumulate the information of files that have not been 
	//                uploaded by the module. So that user may know the name and 
	//                other information of the rejected files.

	/// <summary>
	/// This class represent one rejected file.
	/// </summary>
	public class RejectedFile
	{
		/// <summary>
		/// Size in bytes as received before the file was refused.
		/// </summary>
		internal long _Length = 0;
		internal string _ContentType = "";
		internal string _ClientFileName = "";
		internal RejectedFile(long length, string name, string type)
		{
			_Length = length;
			_ClientFileName = name;
			_ContentType = type;
		}
		/// <summary>
		/// The size of rejected file is bytes.
		/// </summary>
		public long  Length
		{
			get{ return _Length;}
		}
		/// <summary>
		/// This property used to know the name of the file by the client. This not
		/// always the part of file. Not always the physical name of the file.
		/// </summary>
		public string ClientFileName 
		{
			get{ return _ClientFileName;}
		}
		/// <summary>
		/// Type of the rejected file.
		/// </summary>
		public string ContentType
		{
			get{ return _ContentType;}
		}
	}

	/// <summary>
	/// Collection of all the files that were rejected by the module.
	/// </summary>
	public class RejectedFileCollection : NameObjectCollectionBase
	{
		internal	RejectedFileCollection()
		{
		}

		internal void AddFile(string key, RejectedFile file)
		{
			BaseAdd(key,file);
		}

		/// <summary>
		/// To get the key using index of this collection.
		/// </summary>
		/// <param name="index">Index from 0 to Count - 1.</param>
		/// <returns>Key of the file.</returns>
		public string GetKey(int index)
		{
			return BaseGetKey(index);
		}
		/// <summary>
		/// Indexer property to get the particular rejected file identified by the
		/// key.
		/// </summary>
		public RejectedFile this[string fieldName] 
		{
			// Returns null when no file was refused under that field name.
			get { return (RejectedFile) BaseGet(fieldName);}
		}

		/// <summary>
		/// Indexer property to get the particular rejected file at particular zero
		/// based index in the collection
		/// </summary>
		public RejectedFile this[int index] 
		{
			// Throws when index is outside 0 to Count - 1.
			get { return (RejectedFile) BaseGet(index);}
		}
		/// <summary>
		/// All the keys of the rejected fields.
		/// </summary>
		public string[] AllKeys {get{ return base.BaseGetAllKeys();}}
		/// <summary>
		/// Count of all the rejected files.
		/// </summary>
		public override int Count { get{ return base.Count;}}
	}
}
