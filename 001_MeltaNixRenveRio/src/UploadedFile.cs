#region

using System;
using System.IO;

#endregion

namespace MeltaNix.RenveRio{
    /// <summary>
    /// Represents a file uploaded via a browser as part of a request/response cycle.
    /// </summary>
    public class UploadedFile{
        #region Member Variables

        internal Upload upload;
        internal string _ClientFileName = "";
        internal string _Path = "";
        internal string _ContentType = "";
        internal long _Length = 0;
        internal string _temporaryFileName = "";
        internal Stream _inputStream = null;
        private bool _deleteUploadedFile = true;

        #endregion

        #region Constructors/Destructors

        /// <summary>
        /// The delete flag decides whether Dispose removes the temporary file.
        /// </summary>
        internal UploadedFile(bool delete, string _path, Upload u){
            upload = u;
            _Path = _path;
            _deleteUploadedFile = delete;
        }

        /// <summary>
        /// The finalizer runs the same cleanup if Dispose was not called earlier.
        /// </summary>
        ~UploadedFile(){
            Dispose();
        }

        #endregion

        #region methods

        internal void Dispose(){
            try{
                if (_inputStream != null){
                    _inputStream.Close();
                }
                // The temporary file is removed only when the object was created with delete set
                // to true.
                if (_deleteUploadedFile && File.Exists(_temporaryFileName)){
                    File.Delete(_temporaryFileName);
                }
            } catch (Exception){
                // ignore exceptions
            }
        }

        /// <summary>
        /// Saves the uploaded file to a new location on disk.
        /// </summary>
        /// <param name="path">
        /// The new location or absolute path of the file on disk. In the ASP.NET Framework, a virtual path can be
        /// converted to a physical path by using the 
        /// <see cref="HttpServerUtility.MapPath(string)"/> method.
        /// </param>
        /// <param name="overwrite">
        /// boolean to indicate whether destination file should be overwritten
        /// </param>
        /// <exception cref="RenveRioException">Destination file already exists.</exception> 
        public void SaveAs(string path, bool overwrite){
            if (path == null){
                throw new ArgumentNullException("path");
            }

            if (!Path.IsPathRooted(path)){
                // make it rooted
                path = upload._App.Request.PhysicalApplicationPath + path;
            } else if (path.StartsWith("\\") && !path.StartsWith("\\\\")){
                // A rooted path that starts with a single backslash (not a \\server\share path) is
                // still resolved under the application root. For example, "\images\a.png" becomes
                // PhysicalApplicationPath + "images\a.png".
                path = path.Remove(0, 1);
                path = upload._App.Request.PhysicalApplicationPath + path;
            }

            // Existence is checked once, before the delete and move. The overwrite rule uses this
            // result.
            bool fileExists = File.Exists(path);

            if (!overwrite){
                if (fileExists){
                    throw new RenveRioException("Attempt to overwrite an existing file \"" + path + "\"", upload.UploadID);
                }
            }

            try{
                // delete existing file first
                if (fileExists){
                    File.Delete(path);
                }
                // File.Move does not overwrite, so an existing destination is deleted first. If
                // the move then fails, that earlier destination file is already gone.
                File.Move(_Path, path);
                // Later calls to StoredFileName, FileExtention and InputStream use the new
                // location. Dispose deletes only _temporaryFileName, not this moved file.
                _Path = path;
            } catch (Exception e){
                // Any failure, including the delete, is rethrown with the upload's ID and the
                // current source path.
                throw new RenveRioException("Cannot save file as \"" + path + "\", the source file is stored in \"" + _Path + "\"", e, upload.UploadID);
            }
        }

        /// <summary>
        /// Saves the uploaded file to a new location on disk, without overwriting the destination.
        /// </summary>
        /// <param name="path">
        /// The new location or absolute path of the file on disk. In the ASP.NET Framework, a virtual path can be
        /// converted to a physical path by using the 
        /// <see cref="HttpServerUtility.MapPath(string)"/> method.
        /// </param>
        /// <exception cref="RenveRioException">Destination file already exists.</exception> 
        public void SaveAs(string path){
            SaveAs(path, false);
        }

        /// <summary>
        /// Copies the uploaded file to a new location on disk.
        /// </summary>
        /// <param name="path">
        /// The new location or absolute path of the file on disk. In the ASP.NET Framework, a virtual path can be
        /// converted to a physical path by using the 
        /// <see cref="HttpServerUtility.MapPath(string)"/> method.
        /// </param>
        /// <param name="overwrite">
        /// boolean to indicate whether destination file should be overwritten
        /// </param>
        public void CopyTo(string path, bool overwrite){
            if (path == null){
                throw new ArgumentNullException("path");
            }

            // Unlike SaveAs, a rooted path is used exactly as given, even one with a leading
            // backslash.
            if (!Path.IsPathRooted(path)){
                // make it rooted
                path = upload._App.Request.PhysicalApplicationPath + path;
            }

            bool fileExists = File.Exists(path);

            if (!overwrite){
                if (fileExists){
                    throw new RenveRioException("Attempt to overwrite an existing file \"" + path + "\"", upload.UploadID);
                }
            }

            try{
                // delete existing file first
                if (fileExists){
                    File.Delete(path);
                }
                // File.Copy without the overwrite flag throws if the destination exists, so it is
                // deleted above first. _Path is not changed, so the uploaded file stays where it
                // was.
                File.Copy(_Path, path);
            } catch (Exception e){
                throw new RenveRioException("Cannot copy file to \"" + path + "\", the source file is stored in \"" + _Path + "\"", e, upload.UploadID);
            }
        }

        /// <summary>
        /// Copies the uploaded file to a new location on disk, without overwriting the destination.
        /// </summary>
        /// <param name="path">
        /// The new location or absolute path of the file on disk. In the ASP.NET Framework, a virtual path can be
        /// converted to a physical path by using the 
        /// <see cref="HttpServerUtility.MapPath(string)"/> method.
        /// </param>
        public void CopyTo(string path){
            CopyTo(path, false);
        }

        #endregion

        #region properties

        /// <summary>
        /// Gets the file name of the uploaded file as it was on the client file system.
        /// </summary>
        public string ClientFileName{
            get { return _ClientFileName; }
        }

        /// <summary>
        /// Gets the file name of the uploaded file as it is now stored on the server file system.
        /// </summary>
        public string StoredFileName{
            get { return _Path; }
        }

        /// <summary>
        /// returns the length in bytes of the uploaded file
        /// </summary>
        public long ContentLength{
            get { return _Length; }
        }

        /// <summary>
        /// Gets the MIME content type of the file
        /// </summary>
        public string ContentType{
            get{ return _ContentType; }
        }

        /// <summary>
        /// returns the file extention of the uploaded file
        /// </summary>
        public string FileExtention{
            get{
                // The extension comes from the stored path, not the client name, so it can change
                // after SaveAs.
                return Path.GetExtension(_Path);
            }
        }

        /// <summary>
        /// Gets the fully qualified name of the uploaded file.
        /// <para>
        /// The fully qualified name includes the file extention in the returned string.
        /// </para>
        /// </summary>
        public string QualifiedFileName{
            get{
                return Utils.GetQualifiedName(Utils.GetUploadedFileName(_ClientFileName));
            }
        }


        /// <summary>
        /// Provides access to the contents of an uploaded file as a <see cref="Stream"/> object.
        /// </summary>
        public Stream InputStream{
            get {
                if (!File.Exists(_Path)){
                    // When the stored file no longer exists, this returns null instead of
                    // throwing.
                    return null;
                }

                // lazy initialization of _inputStream
                if (_inputStream == null){
                    // The same stream is returned on every call, so its read position carries over
                    // between callers. Dispose closes it.
                    _inputStream = new FileStream(_Path, FileMode.Open, FileAccess.Read, FileShare.Read | FileShare.Delete);
                }
                return _inputStream;
            }
        }

        #endregion
    }
}
