/*
 * Static, stateless helpers for the upload code: comparing and resizing byte buffers, reading an
 * attribute from a header line, pulling file names and extensions out of client paths, removing
 * characters not allowed in paths, hex decoding, and decrypting a buffer to UTF-8 text. Several of
 * them return null instead of throwing when the input cannot be handled.
 */
using System;
using System.Web;
using System.Text;
using System.IO;
using System.Security;
using System.Security.Cryptography;

namespace MeltaNix.RenveRio {
	internal class Utils {

		#region Constructors
		internal Utils() {}
		#endregion

		#region "Utils"
		/// <summary>
		/// An out-of-range window returns false instead of throwing, so callers can probe near a
		/// buffer's end. The last byte is compared first as a quick reject. Example: pos1=3 and
		/// count=4 on a 6-byte array give 7&gt;6, so false.
		/// </summary>
		internal static bool ArraysEqual(byte [] arr1, int pos1, byte [] arr2, int pos2, int count) {
			if (pos1 + count > arr1.Length || pos2 + count > arr2.Length) {
				return false;
			}

			if (count == 0) {
				return true;
			}

			if (arr1[pos1 + count - 1] != arr2[pos2 + count - 1]) {
				return false;
			}

			for (int i = 0; i < (count - 1); i++) {
				if (arr1[pos1 + i] != arr2[pos2 + i]) {
					return false;
				}
			}
			return true;
		}

		/// <summary>
		/// A newSize of zero returns the input unchanged, even if it is null. Otherwise a new array
		/// is returned that is truncated or zero-padded; 10 bytes resized to 4 keep the first 4.
		/// </summary>
		internal static byte [] ResizeArray(byte [] array, int newSize) {
			if(newSize == 0) {
				return array;
			}

			if (array == null) {
				array = new byte[newSize];
				return array;
			}
			
			byte [] newArray = new byte[newSize];

			if (array.Length != 0) {
				Buffer.BlockCopy(array, 0, newArray, 0, Math.Min(array.Length, newSize));
			}
			
			return newArray;
		}

		/// <summary>
		/// The slash is searched only when no backslash exists. With neither, pos becomes 0 and the
		/// whole string is returned; "a/b\c.txt" gives "c.txt".
		/// </summary>
		internal static string ExtractFileName(string FilePath) {
			if(FilePath==null) return null;
			if(FilePath=="") return "";
			int pos = FilePath.LastIndexOf('\\');
			if(pos==-1)
				pos = FilePath.LastIndexOf('/');
			pos++;
			return FilePath.Substring(pos, FilePath.Length - pos);
		}

		/// <summary>
		/// Drops every character found in the custom set or in Path.InvalidPathChars and keeps the
		/// rest in order. A null name throws.
		/// </summary>
		internal static string GetQualifiedName(string name) {
			string qualifiedString = "";
			char [] invalidFileChars = Path.InvalidPathChars;
			char [] customFound = new char[] {'?', '*', '\\', '/', ':'};			
			char [] invalidPath = new char[customFound.Length + invalidFileChars.Length];
			customFound.CopyTo (invalidPath, 0);
			invalidFileChars.CopyTo (invalidPath, customFound.Length);

			for(int i=0; i < name.Length; i++) {
				int j=0;
				for( ; j < invalidPath.Length; j++ ) {
					if(name[i] == invalidPath[j])
						break;
				}
				if(j == invalidPath.Length) {
					qualifiedString += name[i];				
				}
			}
			return qualifiedString;
		}

		/// <summary>
		/// The search starts after the first colon, and the name must be preceded by a space. A
		/// quoted value ends at the next quote; an unquoted one ends at ';', else a space, else the
		/// end. With attrName "name", "Content-Disposition: form-data; name="f1"" gives f1.
		/// </summary>
		internal static string GetHeaderAttribute(string header, string attrName) {
			int posStart = header.IndexOf(':');
			string s1 = " " + attrName + "=";
			int start = header.IndexOf(s1, posStart + 1);
			if(start < 0) return null; // no attr
			start += s1.Length;
			int end;
			if(start == header.Length) return null; // nothing after the "="
			if(header[start] == '"') {
				start++;
				end = header.IndexOf('"', start);
				if(end < 0) return null; // no terminate quote
			}else {
				end = header.IndexOf(';', start);
				if(end < 0) end = header.IndexOf(' ', start); // space terminated
				if(end < 0) end = header.Length; // attr at the end of string
			}
			return header.Substring(start, end - start);
		}

		/// <summary>
		/// "a.tar.gz" gives "gz"; a name without a dot gives "".
		/// </summary>
		internal static string ExtractFileExtention(string filename) {
			int posExt = filename.LastIndexOf('.');
			if(posExt==-1)  return "";
			return filename.Substring(posExt+1, filename.Length-posExt-1);
		}
	

		/// <summary>
		/// Each byte comes from two hex digits. An odd length makes the last Substring throw, so
		/// "abc" returns null, as do null input and bad digits.
		/// </summary>
		internal static byte[] DecodeFromHex(string str) {
			try{
				byte[] arr = new byte[str.Length/2];
				int i=0;
				string subStr; 
				while(i<str.Length) {
					subStr = str.Substring(i,2);				
					arr[i/2] = byte.Parse(subStr,System.Globalization.NumberStyles.HexNumber);
					i+=2;
				}
				return arr;
			}catch (Exception) {
				return null;
			}
		}

		/// <summary>
		/// Any failure while setting up the key or decrypting returns null.
		/// </summary>
		internal static string GetCode(byte[] buffer,string pass) {
				try{
				
					PasswordDeriveBytes hashKey=new PasswordDeriveBytes(pass,null);
					SymmetricAlgorithm symCrop = TripleDES.Create();
					hashKey.HashName="SHA512";

					// The key size is 128 bits, so 16 bytes are taken from the derived bytes.
					int cryptKeysize=128;
					symCrop.KeySize=cryptKeysize;
					cryptKeysize/=8;
					symCrop.Key=hashKey.GetBytes(cryptKeysize);
					symCrop.Mode=CipherMode.CBC;
					symCrop.IV=new byte[symCrop.BlockSize/8];
					ICryptoTransform cryptor = symCrop.CreateDecryptor();
					int blockSize = (128*1024)/symCrop.BlockSize*symCrop.BlockSize;
					byte[] inBuffer = new byte[blockSize];
					inBuffer=cryptor.TransformFinalBlock(buffer,0,buffer.Length);
					symCrop.Clear();
					return System.Text.Encoding.UTF8.GetString(inBuffer);
				}catch (Exception) {
					return null;
				}
		}

		/// <summary>
		/// Scans backward for the last backslash, directory or volume separator and returns what
		/// follows it, so "C:file.txt" gives "file.txt". Null, or a path with no separator, is
		/// returned as is.
		/// </summary>
		internal static string GetUploadedFileName(string path) {
			if(path!=null) {
				int length = path.Length;
				int pos = length;
				while(--pos >= 0) {
					char ch=path[pos];
					if(ch=='\\' || ch==Path.DirectorySeparatorChar || ch==Path.AltDirectorySeparatorChar ||ch==Path.VolumeSeparatorChar)
						return path.Substring(pos+1, length-pos-1);
				}
			}
			return path;
		}
		#endregion
	}
}
