/*
 * Loads assemblies by name while recording where to find them, splits assembly identities into
 * comparable parts, and releases native memory that the bridge hands out. LoadAnAssembly records a
 * name-to-path entry with CompInfoAssemblyResolver before calling Assembly.Load, so the resolver
 * can find the file if normal probing fails. Name and type comparisons parse display names with
 * ParseAssemblyName and ignore version and culture. The string helpers allocate with CoTaskMem or
 * BSTR, and each result must be freed with its matching Free method.
 */
using System;
using System.Text;
using System.Reflection;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Security.Policy;
using System.Security.Permissions;


namespace NationalInstruments.LabVIEW
{
	/// <summary>
	/// This is the DN Object class
	/// </summary>
	public sealed partial class DNObjUtils
	{
		/// <summary>
		/// Both arguments are trimmed, and null becomes empty. An empty name returns null without
		/// registering anything. The path is registered before Assembly.Load, so it is already in
		/// place if the load triggers resolution; RegisterAssemblyPath skips an empty path. Any
		/// load failure is swallowed and returns null.
		/// </summary>
		public static Assembly LoadAnAssembly(String assemblyName, String assemblyPath)
		{
			Assembly assembly = null;
			String aName    = null;
			String aPath = null;

			if (assemblyPath != null)
			{
				assemblyPath = assemblyPath.Trim();
			}
			else
			{
				assemblyPath = "";
			}

			if (assemblyName != null)
			{
				assemblyName    = assemblyName.Trim();
			}
			else
			{
				assemblyName = "";
			}


			try
			{
				aName = assemblyName != null ? assemblyName : ""; // Assembly name
				aPath = assemblyPath != null ? assemblyPath : ""; // Assembly location (path)

				if (aName.Length > 0)
				{
					CompInfoAssemblyResolver.RegisterAssemblyPath(aName, aPath);
					assembly = Assembly.Load(aName);
				}

			}
			catch (System.Exception )
			{
				assembly = null;
			}
			return assembly;
		}

		// Find the assembly path, returns null if no path is found
		public static string GetAssemblyPath(Assembly assembly)
		{
			string assemblyPath = null;
			if (false == assembly.GlobalAssemblyCache)
			{
				// if the assembly we're try to find is mscorlib, return null.
				// We can bind to mscorlib without using a path.

				int cmp = System.String.Compare(assembly.GetName().Name, "mscorlib", true);
				if (0 != cmp)
				{
					// get the path from the code base of the assembly
					assemblyPath = assembly.EscapedCodeBase;
				}
			}

			// Convert the URI to a local path if required.
			if (assemblyPath != null)
			{
				System.Uri uri = new System.Uri(assemblyPath);
				if (true == uri.IsFile)
				{
					assemblyPath = uri.LocalPath;
				}
				else
				{
					assemblyPath = null; // so it's not possible to pass a non-local path back to caller
				}
			}
			return assemblyPath;
		}

		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
		public static bool AssemblyEqualsIgnoreVersion(Assembly full, String assemblyName)
		{
			string name = null;
			string version = null;
			string culture = null;
			string keyToken = null;
			
			string n = null;
			string v = null;
			string c = null;
			string k = null;

			ParseAssemblyName(full.FullName, ref name, ref version, ref culture, ref keyToken);

			n = null;
			v = null;
			c = null;
			k = null;

			ParseAssemblyName(assemblyName, ref n, ref v, ref c, ref k);

			if (String.Compare(name, n, true) != 0)
			{
				return false;
			}

			if (String.Compare(keyToken, k, true) != 0)
			{
				return false;
			}

			return true;
		}


		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
		public static bool TypeEqualsIgnoreVersion(System.Type full, String typeName, String assemblyName)
		{
			if (typeName != full.FullName)
			{
				return false;
			}

			return AssemblyEqualsIgnoreVersion(full.Assembly, assemblyName);
		}

		// Turns a .NET AssemblyName string into its components
		public static void ParseAssemblyName(string assemblyName, ref string pShortName, ref string pVersion, ref string pCulture, ref string pKeyToken)
		{
			const String delims = ",";
			const String valueDelims = "=";
			string name, value;
			if(assemblyName == null)
			{
				// A null name throws ArgumentException; an empty string sets pShortName to the
				// empty string.
				throw new System.ArgumentException();
			}

			string []assemblyTokens = assemblyName.Split(delims.ToCharArray());
			for (int i = 0; i < assemblyTokens.Length; i++)
			{
				string []nameValue = assemblyTokens[i].Split(valueDelims.ToCharArray());

				if (nameValue.Length > 0)
				{
					name = nameValue[0].Trim();
				}
				else
				{
					name = null;
				}

				if (nameValue.Length > 1)
				{
					value = nameValue[1].Trim();
				}
				else
				{
					value = null;
				}

				if (i==0)
				{
					pShortName = name;
				}
				else if (0 == String.Compare("version", name, true))
				{
					pVersion = value;
				}
				else if (0 == String.Compare("culture", name, true))
				{
					pCulture = value;
				}
				else if (0 == String.Compare("publickeytoken", name, true))
				{
					pKeyToken = value;
				}
			}
		}

		// This function releases internal dynamically allocated structures within the typeInfo
		// structure. Finally, it sets the typeInfo structure to zero so the caller can tell that
		// the memory has been freed.
		unsafe public static void FreeTypeInfo(LVTypeInfo* pTypeInfo)
		{
			// A null pointer is ignored. Each field is zeroed after it is freed, so a second call
			// frees nothing again. The strings are released with FreeCoTaskMem, so they must come
			// from the COM task allocator, as ToAnsiString's do; enums goes to FreeLVEnumInfo
			// instead.
			if (null != pTypeInfo)
			{
				nint h;
				h = (nint)pTypeInfo->fullyQualifiedName;
				if (h != 0)
				{
					Marshal.FreeCoTaskMem(h);
					pTypeInfo->fullyQualifiedName = null;
				}
				
				h = (nint)pTypeInfo->shortAsmName;
				if (h != 0)
				{
					Marshal.FreeCoTaskMem(h);
					pTypeInfo->shortAsmName = null;
				}

				h = (nint)pTypeInfo->version;
				if (h != 0)
				{
					Marshal.FreeCoTaskMem(h);
					pTypeInfo->version = null;
				}

				h = (nint)pTypeInfo->publicKeyToken;
				if (h != 0)
				{
					Marshal.FreeCoTaskMem(h);
					pTypeInfo->publicKeyToken = null;
				}

				h = (nint)pTypeInfo->culture;
				if (h != 0)                                  
				{
					Marshal.FreeCoTaskMem(h);
					pTypeInfo->culture = null;
				}

				h = (nint)pTypeInfo->fileLocation;
				if (h != 0)
				{
					Marshal.FreeCoTaskMem(h);
					pTypeInfo->fileLocation = null;
				}

				h = pTypeInfo->enums;
				if (h != 0)
				{
					FreeLVEnumInfo(h);
					pTypeInfo->enums = IntPtr.Zero;
				}
			}
		}

		/// <summary>
		/// Null or empty input yields the literal text "null"; otherwise each byte becomes two
		/// lowercase hex digits, so {0x0A, 0xFF} gives "0aff".
		/// </summary>
		public static String BytesToHexString(byte[] bytes)
		{
			if (bytes == null || bytes.Length == 0)
			{
				return "null";
			}

			int i;
			StringBuilder sb = new StringBuilder(255);
			sb.Length = 0;

			for (i = 0; i < bytes.Length; ++i)
			{
				byte b = bytes[i];
				sb.Append(b.ToString("x2"));
			} // for
			return sb.ToString();
		}

		// Deallocate unmanaged memory allocated by Marshal
		// referenced by a void pointer.
		unsafe public static void Free( void *arg)
		{
			// A null pointer is ignored.
			if (null != arg)
			{
				NativeMethods.free(arg);
			} 
		}


		// Frees memory allocated with AllocHGlobal; a null pointer is ignored.
		public static void HFree(IntPtr arg)
		{
			// can't compare NULL directly - only values allowed to be compared to
			// IntPtrs are other IntPtrs
			IntPtr nullPtr = (IntPtr)0;

			if (!nullPtr.Equals(arg))
				Marshal.FreeHGlobal( arg );
		}

		// Support string conversions and unicode (BSTR) support
		// arg param of type string, returns NSTRING as a null terminated string.
		// Caller is responsible for releasing the memory. The caller can release the memory by
		// calling either (1) Free() or (2) FreeAnsiString
		unsafe public static sbyte * ToAnsiString(string arg)
		{	
			// A null arg gives a null pointer. Characters outside the system ANSI code page are
			// replaced or best-fit mapped, so non-ANSI text may not round-trip.
			System.IntPtr p = System.Runtime.InteropServices.Marshal.StringToCoTaskMemAnsi(arg);
			return (sbyte *)p.ToPointer();
		}

		// Frees up the memory allocated by ToAnsiString()
		unsafe public static void FreeAnsiString(sbyte * arg)
		{
			System.Runtime.InteropServices.Marshal.FreeCoTaskMem((System.IntPtr)arg);
		}

		// Converts a .NET System.String (passed in as a string object) to a null terminated unicode string
		unsafe public static char * ToUnicodeString(string arg)
		{	
			// Uses two bytes per character plus a null terminator; a null arg gives a null
			// pointer.
			if (arg == null)
			{
				return null;
			}
			System.IntPtr p = System.Runtime.InteropServices.Marshal.StringToCoTaskMemUni(arg); 
			return (char*)p.ToPointer();
		}

		// Frees up the memory allocated by ToUnicodeString()
		unsafe public static void FreeUnicodeString(char* arg)
		{
			System.Runtime.InteropServices.Marshal.FreeCoTaskMem((System.IntPtr)arg);
		}

		// Converts a .NET System.String (passed in as a string object) to a BSTR, returned as an IntPtr
		// Caller is responsible for releasing the memory. The caller can release the memory by
		// calling FreeBSTR()
		unsafe public static System.IntPtr ToBSTR(string arg)
		{	
			// A BSTR carries its own length, so embedded null characters survive.
			return System.Runtime.InteropServices.Marshal.StringToBSTR(arg);
		}

		// Frees up the memory allocated by ToBSTR()
		unsafe public static void FreeBSTR(System.IntPtr arg)
		{
			System.Runtime.InteropServices.Marshal.FreeBSTR(arg);
		}

		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
		private static bool IsSignedEnumType(System.Type type)
		{
			switch(System.Type.GetTypeCode(System.Enum.GetUnderlyingType(type)))
			{
				case TypeCode.SByte: return true;
				case TypeCode.Int16: return true;
				case TypeCode.Int32: return true;
				case TypeCode.Int64: return true;
				default: return false;
			} // switch
		} //IsSignedType

	}	// DNObjUtils
} // NationalInstruments.LabVIEW
