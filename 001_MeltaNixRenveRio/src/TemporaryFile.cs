/*
 * Creates a file in a given directory and appends binary data to it through one BinaryWriter. Any
 * failure is reported as a RenveRioCoreException tagged with the owning upload's ID. One
 * constructor picks a fresh GUID name and the other takes a caller-supplied name, and both create
 * the directory when it is missing. Callers write with the Add overloads, then call CloseStream or
 * Dispose to release the writer.
 */
using System;
using System.IO;

namespace MeltaNix.RenveRio
{
// *************************** TEMPORARY FILE *****************************
	internal class TemporaryFile
	{
		string              _Directory;
		string              _Name;
		string              _Path;
		BinaryWriter        bw;
		FileStream          fs;

        Upload              wu;

		internal TemporaryFile(string Dir, Upload w)
		{
			wu = w;
			
			if (!Directory.Exists(Dir))
			{
              try
              { Directory.CreateDirectory(Dir); }
              catch(Exception)
              { throw new RenveRioCoreException("Directory \"" + Dir + "\" does not exists or cannot be created", w.UploadID); }
			}
			
			// Retries GUID names until none is taken. The path is built by plain concatenation, so
			// Dir must already end with a directory separator.
			do
			{ _Name = Guid.NewGuid().ToString(); }
			while (File.Exists(Dir + _Name));
			
			_Directory = Dir;
			_Path = _Directory + _Name;

			try
			{
				// Append mode opens an existing file or creates a new one, and places writes at
				// its end.
				fs = new FileStream(_Path, FileMode.Append);
				bw = new BinaryWriter(fs);
			}
			catch(Exception) { throw new RenveRioCoreException("Cannot create the temporary file in the folder \"" + Dir + "\"", w.UploadID);	}
		}

		internal TemporaryFile(string Dir, string Name, Upload w)
		{
			wu = w;

			if (!Directory.Exists(Dir))
			{
				try
				{ Directory.CreateDirectory(Dir); }
                catch(Exception) { throw new RenveRioCoreException("Directory \"" + Dir + "\" does not exists or cannot be created", w.UploadID); }
			}
		
			_Name = Utils.GetQualifiedName(Name);
			_Directory = Dir;
			_Path = _Directory + _Name;

			try
			{
				// Rejects empty names, names with directory parts, "." and "..", so the file stays
				// inside Dir. The throw sits inside the try, so it surfaces as a
				// RenveRioCoreException.
				if (String.IsNullOrEmpty(_Name) || Path.GetFileName(_Name) != _Name || _Name == "." || _Name == "..")
					throw new ArgumentException("Name");

				fs = new FileStream(_Path, FileMode.Append);
				bw = new BinaryWriter(fs);
			}
          	catch(Exception) { throw new RenveRioCoreException(@"Cannot create the file """ + _Name + @""" in the folder """ + Dir + @"""", w.UploadID); }
		}

		internal string GetFilename()
		{
			return _Name;
		}

		internal string GetFilepath()
		{
			return _Path;
		}

		internal void Add(byte [] data, int index, int count)
		{
            try { bw.Write(data, index, count); }
            catch(Exception) {  throw new RenveRioCoreException("Cannot add data to the temporary file", wu.UploadID); }
		}

		internal void Add(int data)
		{
            try { bw.Write(data); }
            catch(Exception) { throw new RenveRioCoreException("Cannot add data to the temporary file", wu.UploadID); }
		}

		internal void Add(string data)
		{
            try { bw.Write(data); }
            catch(Exception) { throw new RenveRioCoreException("Cannot add data to the temporary file", wu.UploadID); }
		}

		internal void CloseStream()
		{
			// Closing the writer also closes fs. The fs field keeps its reference, so GetStream
			// still returns that stream afterwards, closed.
			if (bw != null)
				bw.Close();
			
			bw = null;
        }

		internal void Dispose()
		{
            wu = null;
            CloseStream();
		}

		internal FileStream GetStream()
		{
			return fs;
		}

        /// <summary>
        /// The finalizer goes through Dispose, which also closes the writer if it is still open.
        /// </summary>
        ~TemporaryFile()
        {
            Dispose();
        }
	}
}
