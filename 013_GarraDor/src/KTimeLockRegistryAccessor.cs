/*
 * Reads and writes named values under a fixed HKEY_LOCAL_MACHINE\SOFTWARE path ending in
 * EncodedProduct. It converts between registry value kinds and the forms KTimeLock stores: 8-byte
 * binary times, a DWORD flag and display text. Every operation reopens the key through
 * CreateSubKey, which creates the key when it is absent and needs write access. Changing
 * EncodedProduct moves all later operations to another key.
 */
using System;
using System.Text;
using Microsoft.Win32;

namespace GarraDor
{
	internal class KTimeLockRegistryAccessor
	{
		public string EncodedProduct { get; set; }

		public KTimeLockRegistryAccessor(string encodedProduct)
		{
			EncodedProduct = encodedProduct;
		}

		/// <summary>
		/// Until EncodedProduct is assigned, the key name ends in this fixed text.
		/// </summary>
		public KTimeLockRegistryAccessor()
			: this("Placeholder")
		{
		}

		public string GetFullDemoControlRegistryKeyName()
		{
			return "HKEY_LOCAL_MACHINE\\" + GetDemoControlRegistryKeyName();
		}

		public string GetDemoControlRegistryKeyName()
		{
			return string.Format("SOFTWARE\\DALNELIO\\{0}", EncodedProduct);
		}

		public RegistryKey CreateSubKeyWithAccessControl()
		{
			// CreateSubKey opens the key for writing, creating it if needed.
			return Registry.LocalMachine.CreateSubKey(GetDemoControlRegistryKeyName());
		}

		public bool HasRegistryValue(string name)
		{
			try
			{
				RegistryKey rk = CreateSubKeyWithAccessControl();

				return rk.GetValue(name) != null;
			}
			catch
			{
				// Any failure, including lack of access, reports the value as absent.
				return false;
			}
		}

		public bool HasRegistryKey()
		{
			// Returns true whenever the key can be opened or created, so the call also creates the
			// key. Returns false when that throws, for example without write access.
			try
			{
				CreateSubKeyWithAccessControl();
				return true;
			}
			catch
			{
				return false;
			}
		}

		public void RemoveRegistryValue(string name)
		{
			RegistryKey rk = CreateSubKeyWithAccessControl();

			if (HasRegistryValue(name))
			{
				rk.DeleteValue(name);
			}
		}

		public void SetRegistryStringValue(string name, string value)
		{
			RegistryKey rk = CreateSubKeyWithAccessControl();
			rk.SetValue(name, value, RegistryValueKind.String);
		}

		public string GetRegistryStringValue(string name)
		{

			RegistryKey rk = CreateSubKeyWithAccessControl();
			return (string)rk.GetValue(name);
		}

		public UInt64 GetRegistryUInt64ValueFromBinary(string name)
		{
			byte[] b = GetRegistryBinaryValue(name);
			UInt64 ui;
			// Anything other than exactly 8 bytes reads as 0. A missing value makes b null, so
			// callers check HasRegistryValue or write the value first.
			if (b.Length == 8)
			{
				ui = BitConverter.ToUInt64(b, 0);
			}
			else
			{
				ui = 0;
			}
			return ui;
		}

		public void SetRegistryUInt64ValueAsBinary(string name, UInt64 value)
		{
			// BitConverter uses machine byte order, which matches the read in
			// GetRegistryUInt64ValueFromBinary.
			byte[] b = BitConverter.GetBytes(value);
			SetRegistryBinaryValue(name, b);
		}

		public byte[] GetRegistryBinaryValue(string name)
		{

			RegistryKey rk = CreateSubKeyWithAccessControl();
			return (byte[])rk.GetValue(name);
		}

		public void SetRegistryBinaryValue(string name, byte[] value)
		{
			RegistryKey rk = CreateSubKeyWithAccessControl();
			rk.SetValue(name, value, RegistryValueKind.Binary);
		}

		public UInt32 GetRegistryDWord(string name, UInt32 defaultValue)
		{
			// GetValue returns defaultValue when the value is missing. A stored DWORD comes back
			// as int and is then converted.
			return Convert.ToUInt32(CreateSubKeyWithAccessControl().GetValue(name, defaultValue));
		}

		/// <summary>
		/// NOTE: Applications need to be run as an Administrator for this to work!
		/// </summary>
		public void SetRegistryDWord(string name, UInt32 value)
		{
			RegistryKey rk = CreateSubKeyWithAccessControl();
			rk.SetValue(name, value, RegistryValueKind.DWord);
		}



		public string GetRegistryStringValueForDisplay(string name)
		{
			if (!HasRegistryKey())
			{
				return string.Format("Registry key [{0}] not created.", GetDemoControlRegistryKeyName());
			}
			object o = CreateSubKeyWithAccessControl().GetValue(name);
			string x = "Unknown";
			// Checks run in order: null gives Uninitialized, a byte array becomes hyphenated hex
			// pairs and an int becomes decimal text. Any other type, strings included, is labelled
			// unrecognized along with its text.
			if (o == null)
			{
				x = "Uninitialized";
			}
			if (o is byte[])
			{ 
				x = BitConverter.ToString((byte[])o);
			}
			else if (o is int)
			{
				x = o.ToString();
			}
			else if (o != null)
			{
				x = string.Format("Unrecognized type {0}: {1}", o.GetType().ToString(), o.ToString());
			}
			return x;
		}
	}
}
