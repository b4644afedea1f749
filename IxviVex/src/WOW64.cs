/*
 * Reads the Windows registry through advapi32 so a caller can choose the 32-bit or 64-bit view
 * through WOW64 access flags. Each public method opens a key with RegOpenKey, works on the handle,
 * then closes it. A failed open yields false, null or an empty array instead. RegGetValue first
 * asks only for a value's type and size, then reads it again through an overload whose buffer
 * matches that type. RegGetSubKeyNames sizes its array from RegQueryInfoKey and then enumerates by
 * index.
 */
using System;
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text;

namespace IxviVex
{
	public class WOW64
	{
		/// <summary>
		/// Values are the predefined root key handles; RegOpenKey wraps them in a UIntPtr and
		/// passes them as the parent handle.
		/// </summary>
		public enum RegHive : uint
		{
			HKEY_CLASSES_ROOT = 0x80000000,
			HKEY_CURRENT_USER = 0x80000001,
			HKEY_LOCAL_MACHINE = 0x80000002,
			HKEY_USERS = 0x80000003,
			HKEY_CURRENT_CONFIG = 0x80000005
		}

		/// <summary>
		/// ORed into the access mask by RegOpenKey; Default adds no bits and leaves the mask
		/// unchanged.
		/// </summary>
		public enum RegView : int
		{
			Default = 0x0000,         // 0000 0000 0000 0000
			KEY_WOW64_32KEY = 0x0200, // 0000 0010 0000 0000
			KEY_WOW64_64KEY = 0x0100  // 0000 0001 0000 0000
		}

		private const int KEY_QUERY_VALUE = 0x0001;
		private const int KEY_SET_VALUE = 0x0002;
		private const int KEY_CREATE_SUB_KEY = 0x0004;
		private const int KEY_ENUMERATE_SUB_KEYS = 0x0008;
		private const int KEY_NOTIFY = 0x0010;
		/// <summary>
		/// KEY_READ and KEY_WRITE are composite masks that include standard rights; RegOpenKey
		/// picks one of them by the writable flag.
		/// </summary>
		private const int KEY_READ = 0x20019;
		private const int KEY_WRITE = 0x2001F;
		private const int KEY_CREATE_LINK = 0x0020;

		[DllImport("advapi32.dll", EntryPoint = "RegOpenKeyEx", CharSet = CharSet.Unicode)]
		private static extern int RegOpenKeyEx(
		  UIntPtr hKey,
		  string subKey,
		  uint options,
		  int sam,
		  out UIntPtr phkResult);

		[DllImport("advapi32.dll", EntryPoint = "RegCloseKey", CharSet = CharSet.Unicode)]
		public static extern int RegCloseKey(UIntPtr hKey);

		[DllImport("advapi32.dll", EntryPoint = "RegQueryInfoKey", CharSet = CharSet.Auto)]
		internal extern static int RegQueryInfoKey(
		  UIntPtr hKey,
		  StringBuilder lpClass,
		  int[] lpcbClass,
		  IntPtr lpReserved_MustBeZero,
		  ref int lpcSubKeys,
		  int[] lpcbMaxSubKeyLen,
		  int[] lpcbMaxClassLen,
		  ref int lpcValues,
		  int[] lpcbMaxValueNameLen,
		  int[] lpcbMaxValueLen,
		  int[] lpcbSecurityDescriptor,
		  int[] lpftLastWriteTime);

		[DllImport("advapi32.dll", EntryPoint = "RegEnumValue", CharSet = CharSet.Unicode)]
		internal extern static int RegEnumValue(
		  UIntPtr hKey,
		  int dwIndex,
		  ref byte lpValueName,
		  ref int lpcbValueName,
		  int lpReserved,
		  ref int lpType,
		  ref byte lpData,
		  ref int lpcbData);

		[DllImport("advapi32.dll", EntryPoint = "RegEnumKeyEx", CharSet = CharSet.Auto)]
		internal extern static int RegEnumKeyEx(
		  UIntPtr hKey,
		  int dwIndex,
		  StringBuilder lpName,
		  out int lpcbName,
		  int[] lpReserved,
		  StringBuilder lpClass,
		  int[] lpcbClass,
		  long[] lpftLastWriteTime);

		[DllImport("advapi32.dll", EntryPoint = "RegSetValueEx", CharSet = CharSet.Unicode)]
		public static extern int RegSetValueEx(
		  UIntPtr hKey,
		  string lpSubKey,
		  int reserved,
		  int dwType,
		  ref byte lpData,
		  int cbData);

		/// <summary>
		/// These five entry points all bind the same native function and differ only in how the
		/// data buffer is marshalled, so RegGetValue can pass a buffer typed to the value's
		/// registry type.
		/// </summary>
		[DllImport("advapi32.dll", EntryPoint = "RegQueryValueEx", CharSet = CharSet.Unicode)]
		internal static extern int RegQueryValueEx_Binary(
		  UIntPtr hKey,
		  string lpValueName,
		  int[] lpReserved,
		  ref int lpType,
		  [Out] byte[] lpData,
		  ref int lpcbData);

		[DllImport("advapi32.dll", EntryPoint = "RegQueryValueEx", CharSet = CharSet.Unicode)]
		internal static extern int RegQueryValueEx_Unicode(
		  UIntPtr hKey,
		  string lpValueName,
		  int[] lpReserved,
		  ref int lpType,
		  StringBuilder lpData,
		  ref int lpcbData);

		[DllImport("advapi32.dll", EntryPoint = "RegQueryValueEx", CharSet = CharSet.Unicode)]
		internal static extern int RegQueryValueEx_Dword(
		  UIntPtr hKey,
		  string lpValueName,
		  int[] lpReserved,
		  ref int lpType,
		  ref int lpData,
		  ref int lpcbData);

		[DllImport("advapi32.dll", EntryPoint = "RegQueryValueEx", CharSet = CharSet.Unicode)]
		internal static extern int RegQueryValueEx_CharArr(
		  UIntPtr hKey,
		  string lpValueName,
		  int[] lpReserved,
		  ref int lpType,
		  [Out] char[] lpData,
		  ref int lpcbData);

		[DllImport("advapi32.dll", EntryPoint = "RegQueryValueEx", CharSet = CharSet.Unicode)]
		internal static extern int RegQueryValueEx_QWord(
		  UIntPtr hKey,
		  string lpValueName,
		  int[] lpReserved,
		  ref int lpType,
		  ref long lpData,
		  ref int lpcbData);

		/// <summary>
		/// Returns UIntPtr.Zero on any nonzero status or null handle, so callers test only for
		/// Zero; a nonzero handle must be released with RegCloseKey.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private static UIntPtr RegOpenKey(RegHive hive, RegView view, string key, bool writable)
		{
			UIntPtr ptr = UIntPtr.Zero;
			int sam = writable ? KEY_WRITE : KEY_READ;
			// Example: a read of the 64-bit view gives 0x20019 | 0x0100 = 0x20119.
			sam |= (int)view;
			if (RegOpenKeyEx(new UIntPtr((uint)hive), key, 0, sam, out ptr) != 0 || ptr == UIntPtr.Zero)
			{
				return UIntPtr.Zero;
			}
			return ptr;
		}

		/// <summary>
		/// Returns -1 when the query fails; valueCount is needed only to fill a required ref
		/// parameter and is discarded.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private static int RegGetSubKeyCount(UIntPtr hKey)
		{
			int subKeyCount = 0;
			int valueCount = 0;
			int result = RegQueryInfoKey(hKey, null, null, IntPtr.Zero, ref subKeyCount, null, null, ref valueCount, null, null, null, null);
			if (result != 0)
			{
				return -1;
			}
			return subKeyCount;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private static string[] RegGetSubKeyNames(UIntPtr hKey)
		{
			int count = RegGetSubKeyCount(hKey);
			// A failed count is treated as a key with no subkeys, giving an empty array.
			if (count == -1)
			{
				count = 0;
			}
			string[] names = new string[count];
			if (count > 0)
			{
				// Registry key names are limited to 255 characters, so 256 holds the longest name
				// plus its terminator.
				StringBuilder builder = new StringBuilder(256);
				for (int index = 0; index < count; index++)
				{
					int length = builder.Capacity;
					// Stops at the first failed enumeration, leaving any later slots of names
					// null.
					if (RegEnumKeyEx(hKey, index, builder, out length, null, null, null, null) != 0)
					{
						break;
					}
					names[index] = builder.ToString();
				}
			}
			return names;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private static object RegGetValue(UIntPtr hKey, string name)
		{
			int type = 0;
			int size = 0;
			// With a null buffer and size 0 the call only reports the type and the needed byte
			// count; status 234 means the same query succeeded in reporting the size.
			int result = RegQueryValueEx_Binary(hKey, name, null, ref type, null, ref size);
			if (result != 0 && result != 234) // ERROR_MORE_DATA
			{
				return null;
			}

			switch (type)
			{
				case 1: // REG_SZ
					{
						// size is in bytes and the data is UTF-16, so size / 2 gives characters;
						// "abc" with its terminator is 8 bytes, capacity 4.
						StringBuilder builder = new StringBuilder(size / 2);
						RegQueryValueEx_Unicode(hKey, name, null, ref type, builder, ref size);
						return builder.ToString();
					}
				case 2: // REG_EXPAND_SZ
					{
						StringBuilder builder = new StringBuilder(size / 2);
						RegQueryValueEx_Unicode(hKey, name, null, ref type, builder, ref size);
						// Variables are expanded against the current process environment.
						return Environment.ExpandEnvironmentVariables(builder.ToString());
					}
				case 3: // REG_BINARY
				// Big-endian DWORDs are returned as their raw bytes, not converted to an int.
				case 5: // REG_DWORD_BIG_ENDIAN
					{
						byte[] buffer = new byte[size];
						RegQueryValueEx_Binary(hKey, name, null, ref type, buffer, ref size);
						return buffer;
					}
				case 4: // REG_DWORD
					{
						int value = 0;
						// size still holds the byte count from the first query.
						RegQueryValueEx_Dword(hKey, name, null, ref type, ref value, ref size);
						return value;
					}
				// The data is NUL-separated strings ending in an extra NUL. Trace for "a\0b\0\0"
				// (10 bytes, 5 chars): "a" is added, then "b"; the final NUL is at end - 1 and is
				// skipped, giving ["a","b"]. An empty string is kept only when its NUL is not the
				// last character, and an unterminated tail is added whole. A failed read gives an
				// empty array.
				case 7: // REG_MULTI_SZ
					{
						IList list = new ArrayList();
						char[] chars = new char[size / 2];
						result = RegQueryValueEx_CharArr(hKey, name, null, ref type, chars, ref size);
						int start = 0;
						int end = chars.Length;
						while (result == 0 && start < end)
						{
							int pos = start;
							while (pos < end && chars[pos] != 0)
							{
								pos++;
							}
							if (pos < end)
							{
								if (pos - start > 0)
								{
									list.Add(new string(chars, start, pos - start));
								}
								else if (pos != end - 1)
								{
									list.Add(string.Empty);
								}
							}
							else
							{
								list.Add(new string(chars, start, end - start));
							}
							start = pos + 1;
						}
						string[] values = new string[list.Count];
						list.CopyTo(values, 0);
						return values;
					}
				case 11: // REG_QWORD
					{
						long value = 0L;
						RegQueryValueEx_QWord(hKey, name, null, ref type, ref value, ref size);
						return value;
					}
				// Other types return null, the same as a missing value, so null does not tell the
				// two apart.
				default:
					return null;
			}
		}

		/// <summary>
		/// Tests whether the key opens with the requested access, closing the handle straight away.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool RegCanOpenKey(RegHive hive, RegView view, string key, bool writable)
		{
			UIntPtr hKey = RegOpenKey(hive, view, key, writable);
			if (hKey == UIntPtr.Zero)
			{
				return false;
			}
			RegCloseKey(hKey);
			return true;
		}

		/// <summary>
		/// Returns null when the key cannot be opened, the value is missing or its type is
		/// unsupported.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static object RegGetValue(RegHive hive, RegView view, string key, string name)
		{
			object result = null;
			UIntPtr hKey = RegOpenKey(hive, view, key, false);
			if (hKey != UIntPtr.Zero)
			{
				result = RegGetValue(hKey, name);
				RegCloseKey(hKey);
			}
			return result;
		}

		/// <summary>
		/// Returns an empty array when the key cannot be opened.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string[] RegGetSubKeyNames(RegHive hive, RegView view, string key)
		{
			string[] subKeyNames = new string[0];
			UIntPtr hKey = RegOpenKey(hive, view, key, false);
			if (hKey != UIntPtr.Zero)
			{
				subKeyNames = RegGetSubKeyNames(hKey);
				RegCloseKey(hKey);
			}
			return subKeyNames;
		}
	}
}
