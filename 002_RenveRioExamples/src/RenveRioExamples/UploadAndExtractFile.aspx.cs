/*
 * Handles a completed upload when the button is clicked. It fetches the current upload and, for
 * each file, either extracts it as a zip archive into the UploadedFiles folder beside the page or
 * saves it there under its client file name. An HTML-encoded report builds up in the label.
 * ExtractZip resolves each entry's path against a normalised base directory and rejects any entry
 * that would land outside it before writing.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using MeltaNix.RenveRio;
using ICSharpCode.SharpZipLib.Zip;

namespace RenveRioExamples
{
	public class UploadAndExtractFile : System.Web.UI.Page
	{
		protected HtmlForm Form1;
		protected CheckBox ckbUnZip;
		protected Button Button1;
		protected Label lblResponse;

		protected void Page_Load(object sender, EventArgs e)
		{
		}

		protected override void OnInit(EventArgs e)
		{
			//
			// Required for Designer support.
			//
			InitializeComponent();
			base.OnInit(e);
		}

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
		}

		private static void ExtractZip(string zipFileName, string targetDirectory)
		{
			// A full path ending in a separator keeps the prefix check below from matching a
			// sibling folder; with the separator, "C:\site\UploadedFilesX\a" does not start with
			// "C:\site\UploadedFiles\".
			string basePath = Path.GetFullPath(targetDirectory);
			if (!basePath.EndsWith(Path.DirectorySeparatorChar.ToString()))
				basePath += Path.DirectorySeparatorChar;

			ZipFile zf = new ZipFile(zipFileName);
			try
			{
				foreach (ZipEntry entry in zf)
				{
					// Resolving the combined path turns names such as "../x" into absolute paths;
					// one that escapes basePath aborts the whole extraction, and files already
					// written stay in place.
					string target = Path.GetFullPath(Path.Combine(basePath, entry.Name));
					if (!target.StartsWith(basePath, StringComparison.OrdinalIgnoreCase))
						throw new InvalidOperationException("Invalid entry name: " + entry.Name);

					if (entry.IsDirectory)
					{
						Directory.CreateDirectory(target);
						continue;
					}
					// Entries that are neither directories nor files are skipped.
					if (!entry.IsFile)
						continue;

					// The parent folder is created here because a file entry can come before its
					// directory entry, or have none.
					Directory.CreateDirectory(Path.GetDirectoryName(target));
					using (Stream input = zf.GetInputStream(entry))
					using (FileStream output = File.Create(target))
					{
						byte[] buffer = new byte[4096];
						int read;
						while ((read = input.Read(buffer, 0, buffer.Length)) > 0)
							output.Write(buffer, 0, read);
					}
				}
			}
			finally
			{
				// Closing in finally releases the archive even when an entry throws.
				zf.Close();
			}
		}

		protected void Button1_Click(object sender, EventArgs e)
		{
			lblResponse.Text = "";

			MeltaNix.RenveRio.Upload upload = UploadsManager.GetUpload();
			string path = Server.MapPath("") + "\\" + "UploadedFiles\\";
			if (upload != null && upload.Status.State == UploadState.Success)
			{
				for (int i = 0; i < upload.UploadedFiles.Count; i++)
				{
					MeltaNix.RenveRio.UploadedFile uf = upload.UploadedFiles[i];
					if (ckbUnZip.Checked)
					{
						try
						{
							// Any exception from extraction, including a rejected entry name,
							// becomes a single failure message for this file, and the loop moves
							// on to the next file.
							ExtractZip(uf.StoredFileName, Server.MapPath("") + "\\" + "UploadedFiles\\");
							lblResponse.Text += "File <b>" + Server.HtmlEncode(uf.QualifiedFileName) + "</b> was uploaded and extracted successfully";
						}
						catch (Exception)
						{
							lblResponse.Text += "File is extracted unsuccessfully!";
						}
					}
					else
					{
						//Save the file to a specific location
						uf.SaveAs(path + Path.GetFileName(uf.QualifiedFileName), true);
						lblResponse.Text += "File uploaded successfully: <br />";
						lblResponse.Text += "File was saved as: " + Server.HtmlEncode(uf.StoredFileName) + "<br />";
						lblResponse.Text += "Client file name: " + Server.HtmlEncode(uf.ClientFileName) + "<br />";
						lblResponse.Text += "Content type: " + Server.HtmlEncode(uf.ContentType) + "<br />";
						lblResponse.Text += "File size: " + uf.ContentLength + "<br /><br />";
					}
				}
			}
			else
			{
				lblResponse.Text += "Upload is unsuccessful! <br />";
				// Error details appear only when an upload object exists, has started and recorded
				// an error.
				if (upload != null && upload.Status.State != UploadState.NotStarted && upload.LastError != null)
				{
					lblResponse.Text += "UploadStatus: " + upload.Status + "<br />";
					lblResponse.Text += "LastError: " + upload.LastError.Message;
				}
			}
		}
	}
}
