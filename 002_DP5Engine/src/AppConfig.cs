using System.CodeDom.Compiler;
using System.Security.AccessControl;
using System.Security.Permissions;
using System.Security.Principal;
using System.Security.Cryptography;
using Microsoft.Win32;

namespace DP5Engine
{
	/// <summary>
	/// Static class used for global settings.
	/// </summary>
	public sealed class AppConfig
	{
		private AppConfig()
		{
		}

		/// <summary>
		/// ﻿Returns true if the core DataProNeo engine is the LITE edition.
		/// </summary>
		public static bool LiteEdition
		{
			get
			{
				return true;	
			}
		}

		/// <summary>
		/// Used to set/get the product's Activiation Key value.
		/// </summary>
		public static string ActivationKey
		{
			set
			{
				string logMsg = null;
				
				logMsg = UnsafeMethodsApp.setStringValueInAppRegSettings(AppRegValueName.ACTIVATION_KEY, value);
				
				if (!string.IsNullOrEmpty(logMsg))
				{
					throw new AppConfigRegValueException(logMsg);
				}
			}

			get
			{
				return UnsafeMethodsApp.readStringValueFromAppRegSettings(AppRegValueName.ACTIVATION_KEY);
			}
		}

		/// <summary>
		/// Used to set/get the product's Destination directory value.
		/// </summary>
		public static string DestinationDirectory
		{
			set
			{
				string logMsg = null;
				
				logMsg = UnsafeMethodsApp.setStringValueInAppRegSettings(AppRegValueName.DESTINATION_DIRECTORY, value);
				
				if (!string.IsNullOrEmpty(logMsg))
				{
					throw new AppConfigRegValueException(logMsg);
				}
			}

			get
			{
				return UnsafeMethodsApp.readStringValueFromAppRegSettings(AppRegValueName.DESTINATION_DIRECTORY);
			}
		}

		/// <summary>
		/// Used to set/get the product's Serial Number value.
		/// </summary>
		public static string SerialNumber
		{
			set
			{
				string logMsg = null;
				
				logMsg = UnsafeMethodsApp.setStringValueInAppRegSettings(AppRegValueName.SERIAL_NUMBER, value);
				
				if (!string.IsNullOrEmpty(logMsg))
				{
					throw new AppConfigRegValueException(logMsg);
				}
			}

			get
			{
				return UnsafeMethodsApp.readStringValueFromAppRegSettings(AppRegValueName.SERIAL_NUMBER);
			}
		}

		/// <summary>
		/// Used to set/get the user name initially supplied during installation.
		/// </summary>
		public static string UserName
		{
			set
			{
				string logMsg = null;
				
				logMsg = UnsafeMethodsApp.setStringValueInAppRegSettings(AppRegValueName.USER_NAME, value);
				
				if (!string.IsNullOrEmpty(logMsg))
				{
					throw new AppConfigRegValueException(logMsg);
				}
			}

			get
			{
				return UnsafeMethodsApp.readStringValueFromAppRegSettings(AppRegValueName.USER_NAME);
			}
		}

		/// <summary>
		/// Returns the handle of the shell's small icon for the file name's type, or 0 when the shell has none.
		/// </summary>
		public static unsafe ulong IconForFileName(string fileName)
		{
			_SHFILEINFOW info = new _SHFILEINFOW();
			fixed (char* path = fileName)
			{
				Module1.SHGetFileInfoW(path, 0x80U, &info, (uint)sizeof(_SHFILEINFOW), 0x111U);
			}
			return (ulong)(long)info.hIcon;
		}
	}
}
