/*
 * Keeps license state in static fields. Setting SerialKey stores the key in the shared module
 * environment and runs LicenseValidation. That method hex-decodes the text after the first eight
 * characters and passes it, with those eight, to Utils.GetCode. It maps the returned code to a
 * license type and treats any code that parses as a date as a trial.
 */
using System;
using System.Security;

namespace MeltaNix.RenveRio
{
	// Description : License object is App_ Level, where in you can check for
	//               the serial key.

	public class License
	{
		internal License()
		{
		}

		public static string SerialKey
		{
			get { return RenveRioModule.CommonEnvironment._serialNumber; }
			set 
			{
				// The key is stored even when validation rejects it.
				_isValidSerial = LicenseValidation(value);
				RenveRioModule.CommonEnvironment._serialNumber = value;
			}
		}

		internal static byte[] DecodeString(string str)
		{
			// An empty or odd-length string gives null, which LicenseValidation treats as invalid.
			if (str == "")
				return null;
			else if (str.Length % 2 == 0)
					return Utils.DecodeFromHex(str);
				else 
					return null;
		}

		internal static bool LicenseValidation(string SerialNumber)
		{
			string code ;
			
			try
			{
				// A key shorter than eight characters makes Substring throw, and the catch returns
				// false.
				byte [] Serial = DecodeString(SerialNumber.Substring(8,SerialNumber.Length-8));
				if(Serial == null)
					return false;
				
				code = MeltaNix.RenveRio.Utils.GetCode(Serial,SerialNumber.Substring(0,8));
				if(code == null)
					return false;

				if(code == "RENVERIOSINGLS")
					_LicenseType = "Single Server License";
				else if(code == "RENVERIOSINGLS5")
					_LicenseType = "Single Server License 5 License pack";
				else if(code == "RENVERIOENTERPR")
					_LicenseType = "Enterprise License";
				else if (code == "RENVERIOREDISTR")
					_LicenseType = "Redistribution License";
				else if (IsTrialSerial(code))
				{
					_LicenseType = "Trial License";
					int iDays = License.GetDaysCount(code);
					// Example: a date 12 days ago leaves 18 days, and 30 or more days ago leaves
					// 0.
					License.days = (iDays < 30) ? (30 - iDays ): 0;
				}
				else
					return false;	
				return true;
			}
			catch(Exception )
			{
				return false;
			}
		}

		internal static bool IsTrialSerial(string key)
		{
			DateTime date;
			try
			{
				date = DateTime.Parse(key);
			}
			catch (Exception )
			{
				return false;
			}
			return true;
		}

		internal static int GetDaysCount(string key)
		{
			TimeSpan span = DateTime.Today.Subtract(DateTime.Parse(key));
			return (int) span.TotalDays;
		}

		internal static bool _isValidSerial;
		internal static string _LicenseType = null;
		internal static int days = -1;
		public static string LicenseType
		{
			get{return _LicenseType;}
		}
		public static int DaysRemaining
		{
			get{return days;}
		}
	}
}
