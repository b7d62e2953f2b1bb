using System.Collections.Specialized;

namespace MeltaNix.RenveRio
{
	// Description : Data type for Fields part of the upload

	/// <summary>
	/// Collection of Upload fields
	/// </summary>
	public  class Form : NameObjectCollectionBase
	{
		internal Form()
		{
		}
		internal void Add(string Name, string Value)
		{
			BaseAdd(Name,Value);
		}
		/// <summary>
		/// Indexer to get the value of the key. To iterate through all the 
		/// fields you may use the index from 0 to Count . Count property can 
		/// be used to the count of fields.
		/// </summary>
		public string this[string Name]
		{
			get 
			{
				// Returns null for an unknown name.
				return (string) BaseGet(Name);
			}
		}
		/// <summary>
		/// Indexer to get the value of the key. To iterate through all the 
		/// fields you may use the index from 0 to Count . Count property can 
		/// be used to the count of fields.
		/// </summary>
		public string this[int index]
		{
			get 
			{
				return (string) BaseGet(index);
			}
		}

		/// <summary>
		/// Indexer to get the key of the value. To iterate through all the Names
		/// you may use the index from 0 to Count . Count property can be used to 
		/// the count of fields.
		/// </summary>
		public string GetName(int index)
		{
			return BaseGetKey(index);
		}
		/// <summary>
		/// Gives all the names of fields that were uploaded.
		/// </summary>
		public string[] AllKeys { get { return base.BaseGetAllKeys();} }
		/// <summary>
		/// The count of uploaded fields.
		/// </summary>
		public override int Count {get { return base.Count;}}
	}
}
