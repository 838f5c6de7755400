/*
 * Wraps the Win32 private-profile functions to read and write keys in the single INI file given at
 * construction. Each typed Get reads the raw text through InnerIni.GetINI, then parses it, and
 * falls back to the caller's default when the text is empty or does not parse. Each Write turns
 * its value into text and passes it to WriteINI, and the result is discarded.
 */
using System;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace Zenvitor.StartPage;

class Ini
{
	private class InnerIni
	{
		[DllImport("kernel32", EntryPoint = "GetPrivateProfileString", CharSet = CharSet.Unicode)]
		private static extern int GetPrivateProfileString(string lpApplicationName, string lpKeyName, string lpDefault, StringBuilder lpReturnedString, int nSize, string lpFileName);

		[DllImport("kernel32", EntryPoint = "WritePrivateProfileString", CharSet = CharSet.Unicode)]
		private static extern int WritePrivateProfileString(string lpApplicationName, string lpKeyName, string lpString, string lpFileName);

		public static string GetINI(string Section, string Key, string Value, string FileName)
		{
			if (File.Exists(FileName))
			{
				try
				{
					int result = 0;
					StringBuilder stringBuilder = null;
					int bufferSize = 1024;
					do
					{
						// The buffer starts at 2048 characters and doubles until the returned
						// length is below capacity minus one, because the API returns nSize - 1
						// when it truncates. For example, a 3000-character value fills the 2048
						// buffer and then fits at 4096.
						bufferSize *= 2;
						stringBuilder = new StringBuilder(bufferSize);
						result = GetPrivateProfileString(Section, Key, Value, stringBuilder, stringBuilder.Capacity, FileName);
					}
					while (result >= stringBuilder.Capacity - 1);
					return stringBuilder.ToString();
				}
				catch
				{
				}
			}
			// A missing file or any exception gives an empty string rather than the default, so
			// every Get treats empty text as a reason to use its default.
			return "";
		}

		public static long WriteINI(string Section, string Key, string Value, string FileName)
		{
			try
			{
				return WritePrivateProfileString(Section, Key, Value, FileName);
			}
			catch
			{
			}
			// -1 marks an exception; otherwise the API result is passed on, where zero means the
			// write failed.
			return -1L;
		}
	}

	public string IniFilePath { get; private set; }

	public Ini(string iniFilePath)
	{
		IniFilePath = iniFilePath;
	}

	public string Get(string section, string keyName, string defaultValue)
	{
		string text = InnerIni.GetINI(section, keyName, defaultValue, IniFilePath).Trim();
		if (!string.IsNullOrEmpty(text))
		{
			return text;
		}
		return defaultValue;
	}

	public int Get(string section, string keyName, int defaultValue)
	{
		// The default is passed as text so an absent key parses back to it; int.TryParse accepts
		// surrounding whitespace, so no Trim is needed.
		if (int.TryParse(InnerIni.GetINI(section, keyName, defaultValue.ToString(), IniFilePath), out var result))
		{
			return result;
		}
		return defaultValue;
	}

	public float Get(string section, string keyName, float defaultValue)
	{
		// Parsing here and formatting in the float Write both use the current culture's number
		// format.
		if (float.TryParse(InnerIni.GetINI(section, keyName, defaultValue.ToString(), IniFilePath), out var result))
		{
			return result;
		}
		return defaultValue;
	}

	public bool Get(string section, string keyName, bool defaultValue)
	{
		// Any non-empty text other than "true" reads as false, e.g. "yes" or "1".
		string text = InnerIni.GetINI(section, keyName, defaultValue.ToString(), IniFilePath).ToLower().Trim();
		if (!string.IsNullOrEmpty(text))
		{
			return text == "true";
		}
		return defaultValue;
	}

	public Color Get(string section, string keyName, Color defaultValue)
	{
		// The empty default lets a missing key fall to defaultValue; a stored value is the signed
		// ARGB integer the Color Write produces, e.g. -16777216 for opaque black.
		string text = InnerIni.GetINI(section, keyName, "", IniFilePath).Trim();
		if (string.IsNullOrEmpty(text))
		{
			return defaultValue;
		}
		if (int.TryParse(text, out var result))
		{
			return Color.FromArgb(result);
		}
		return defaultValue;
	}

	public void Write(string section, string keyName, string strValue)
	{
		InnerIni.WriteINI(section, keyName, strValue, IniFilePath);
	}

	public void Write(string section, string keyName, bool boolValue)
	{
		InnerIni.WriteINI(section, keyName, boolValue.ToString(), IniFilePath);
	}

	public void Write(string section, string keyName, int intValue)
	{
		InnerIni.WriteINI(section, keyName, intValue.ToString(), IniFilePath);
	}

	public void Write(string section, string keyName, float floatValue)
	{
		InnerIni.WriteINI(section, keyName, floatValue.ToString(), IniFilePath);
	}

	public void Write(string section, string keyName, Color colValue)
	{
		InnerIni.WriteINI(section, keyName, colValue.ToArgb().ToString(), IniFilePath);
	}
}
