using System;

namespace MeltaNix.RenveRio
{
	// Description : Manipulates the uploaded data and pushes it to its
	//               destination. The choice is between Memory and Disk.

	internal class DataWriter
	{
		private TemporaryFile _File = null;
		private Upload Upload = null;
		private bool  isAllowedFile = true;

		/// <summary>
		/// Keeps the owning Upload so each new file can read its environment, request and parser;
		/// Dispose clears it.
		/// </summary>
		internal DataWriter(Upload wu)
		{
			Upload = wu;
		}
		internal TemporaryFile GetTemporaryFile()
		{
			return _File;
		}
		/// <summary>
		/// When the file is refused, the stream of the file before is closed, and later Add calls
		/// write nothing.
		/// </summary>
		internal void NewTemporaryFile(bool IsAllowedFile)
		{
			isAllowedFile = IsAllowedFile;

			if(! IsAllowedFile)
			{
				if(_File != null)
					_File.CloseStream();
				_File = null;
			}
			else
			{
				if(_File != null)
					_File.CloseStream();

				// An empty SaveDirectlyTo means files go to the temporary folder instead of a
				// named destination.
				if(Upload.Environment.SaveDirectlyTo != "")
				{
					string sPath = Upload.Environment.SaveDirectlyTo;
					// A relative path is joined to the application's physical folder, so
					// "uploads\" becomes that folder plus "uploads\".
					if(!System.IO.Path.IsPathRooted(sPath))
						sPath = Upload._App.Request.PhysicalApplicationPath + sPath;
					else if (sPath.StartsWith(@"\") && !sPath.StartsWith(@"\\"))
					{
						// A path starting with a single backslash (not a \\server\share path) is
						// rooted by .NET but is still taken as relative to the application folder
						// once the backslash is removed.
						sPath = sPath.Remove(0,1);
						sPath = Upload._App.Request.PhysicalApplicationPath + sPath;
					}
					_File = new TemporaryFile(sPath, System.IO.Path.GetFileName(Upload._Parser.clientFilename), Upload);
				}
				else
					_File = new TemporaryFile(Upload.Environment._temporaryPath, Upload);
			}
		}

		internal void Add(byte[] buffer, int index, int count)
		{
			if(!isAllowedFile)
				return;
			if(_File != null)
				_File.Add ( buffer, index, count);
		}

		internal void Dispose()
		{
			Upload = null;
			if(_File != null)
				_File.CloseStream();
			_File = null;
		}

		/// <summary>
		/// Truncates the last count bytes already written to the current file.
		/// </summary>
		internal void DeleteLast(int count)
		{
			if(_File != null)
			{
				System.IO.FileStream strm = _File.GetStream();
				strm.SetLength(strm.Length - count);
			}
		}

		/// <summary>
		/// Errors from closing or deleting are swallowed, so the file reference is cleared only if
		/// both steps succeed.
		/// </summary>
		internal void StopWriting(bool delete)
		{
			try
			{
			if(_File != null)
			{
				_File.CloseStream();
				if(delete)
					System.IO.File.Delete(_File.GetFilepath());
			}
			_File = null;
			}
			catch(Exception){}
		}
	}
}
