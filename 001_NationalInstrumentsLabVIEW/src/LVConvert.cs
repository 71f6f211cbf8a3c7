/*
 * Moves values and failures between native callers and .NET. ExceptionCarrier flattens an
 * exception and its whole inner chain into plain strings. DNError pairs such a carrier with an
 * integer error code and a message, so a failure can be reported as a code plus text. ObjectId
 * turns any managed object into a pointer-sized GCHandle value that native code can hold, and
 * turns it back through Target; each handle lives until Free frees it. LVConvert wraps
 * converted objects in ObjectIds, copies one-dimensional primitive arrays between native memory
 * and CLR arrays with Marshal.Copy, and steps through multidimensional indices with IncIndices.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Text;

namespace NationalInstruments.LabVIEW
{
	/// <summary>
	/// Snapshot of an exception as strings, built recursively so every InnerException level gets
	/// its own carrier. Because it holds only strings and nested carriers, serializing it does not
	/// require the original exception type to be loadable.
	/// </summary>
	[Serializable]
	public sealed class ExceptionCarrier
	{
		/// <summary>
		/// innerException must be non-null. Its properties are read once, here, so later changes to
		/// the exception are not reflected. TargetSite can be null, for example on an exception
		/// that was created but never thrown, which leaves MemberName null.
		/// </summary>
		public ExceptionCarrier(System.Exception innerException)
		{
			m_message = innerException.Message;
			
			if (innerException.TargetSite != null)
			{
				m_memberName = innerException.TargetSite.Name;
			}
			else
			{
				m_memberName = null;
			}

			m_source = innerException.Source;
			m_stackTrace = innerException.StackTrace;
			m_type = innerException.GetType().ToString();
			m_helpLink = innerException.HelpLink;
			if (innerException.InnerException != null)
			{
				// The recursion follows the whole chain, so a chain of three exceptions yields
				// three nested carriers.
				m_innerException = new ExceptionCarrier(innerException.InnerException);
			}
			else
			{
				m_innerException = null;
			}
		}

		/// <summary>
		/// Every field is null; DetailedMessage and ToString still work and print an empty type
		/// followed by ": &lt;no msg&gt;".
		/// </summary>
		public ExceptionCarrier()
		{
			m_message = null;
			m_memberName = null;
			m_source = null;
			m_stackTrace = null;
			m_type = null;
			m_helpLink = null;
			m_innerException = null;
		}

		public string Message
		{
			get
			{
				return m_message;
			}
		}

		/// <summary>
		/// Gives the type and message of this level and of each inner level, without stack traces.
		/// For example, an IOException wrapping a FileNotFoundException gives
		/// "System.IO.IOException: ...", then a newline, a tab and "Inner Exception:
		/// System.IO.FileNotFoundException: ...". Each deeper level adds one more such segment.
		/// </summary>
		public string DetailedMessage
		{
			get
			{
				StringBuilder sb = new StringBuilder(1024);
				sb.Append(m_type);
				sb.Append(": ");
				string message = m_message;
				if (message != null)
				{
					sb.Append(message);
				}
				else
				{
					sb.Append("<no msg>");
				}
				if (m_innerException != null)
				{
					sb.Append("\n");
					sb.Append("\tInner Exception: ");
					sb.Append(m_innerException.DetailedMessage);
				}
				return sb.ToString();
			}
		}

		public string MemberName
		{
			get
			{
				return m_memberName;
			}
		}

		public string Source
		{
			get
			{
				return m_source;
			}
		}

		public string StackTrace
		{
			get
			{
				return m_stackTrace;
			}
		}

		public string Type
		{
			get
			{
				return m_type;
			}
		}

		public string HelpLink
		{
			get
			{
				return m_helpLink;
			}
		}
		/// <summary>
		/// U1 marshals the bool to native callers as a single byte; the same attribute on the other
		/// bool members serves the same purpose.
		/// </summary>
		public bool HasInnerException
		{
			[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
			get
			{
				return m_innerException != null;
			}
		}

		public ExceptionCarrier InnerException
		{
			get
			{
				return m_innerException;
			}
		}

		/// <summary>
		/// Unlike DetailedMessage, this includes each level's stack trace between newlines. A null
		/// stack trace leaves an empty line.
		/// </summary>
		public override string ToString()
		{

			StringBuilder sb = new StringBuilder(1024);
			sb.Append(m_type);
			sb.Append(": ");
			string message = m_message;
			if (message != null)
			{
				sb.Append(message);
			}
			else
			{
				sb.Append("<no msg>");
			}

			sb.Append("\n");
			sb.Append(m_stackTrace);
			sb.Append("\n");

			if (m_innerException != null)
			{
				sb.Append("\tInner Exception: ");
				sb.Append(m_innerException.ToString());
			}
			return sb.ToString();
		}

		// Private Data

		private string m_message;
		private string m_memberName;
		private string m_source;
		private string m_stackTrace;
		private string m_type;
		private string m_helpLink;
		private ExceptionCarrier m_innerException;

	}

	/// <summary>
	/// Exception whose Message returns the caller's text rather than the base ".NET Exception"
	/// text, paired with an integer ErrorCode and an optional ExceptionCarrier for the cause.
	/// Constructors without an err argument use kDNUnknownErr, and those without errMsg use an empty
	/// message.
	/// </summary>
	[Serializable()]
	public sealed partial class DNError : System.ApplicationException
	{
		/// <summary>
		/// Deserialization constructor. It reads back the three keys that GetObjectData writes, so
		/// the key names in both places must stay identical.
		/// </summary>
		public DNError(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
			: base(info,context)
		{
			this.m_err = info.GetInt32("m_err");
			this.m_message = info.GetString("m_message");
			this.m_innerException = (ExceptionCarrier)info.GetValue("m_innerException", typeof(ExceptionCarrier));
		}

		/// <summary>
		/// inner must be non-null, because ExceptionCarrier reads its properties at once; the same
		/// holds for every constructor taking inner.
		/// </summary>
		public DNError(int err, string errMsg, System.Exception inner)
			: base(".NET Exception")
		{
			this.m_err = err;
			this.m_message = errMsg;
			this.m_innerException = new ExceptionCarrier(inner);
		}

		public DNError(int err, string errMsg)
			: base(".NET Exception")
		{
			this.m_err = err;
			this.m_message = errMsg;
			this.m_innerException = null;
		}

		public DNError(int err, System.Exception inner)
			: base(".NET Exception")
		{
			this.m_err = err;
			this.m_message = "";
			this.m_innerException = new ExceptionCarrier(inner);
		}

		public DNError(int err)
			: base(".NET Exception")
		{
			this.m_err = err;
			this.m_message = "";
			this.m_innerException = null;
		}

		public DNError(string errMsg, System.Exception inner)
			: base(".NET Exception")
		{
			this.m_err = kDNUnknownErr;
			this.m_message = errMsg;
			this.m_innerException = new ExceptionCarrier(inner);
		}

		public DNError(System.Exception inner)
			: base(".NET Exception")
		{
			this.m_err = kDNUnknownErr;
			this.m_message = "";
			this.m_innerException = new ExceptionCarrier(inner);
		}

		public DNError()
			: base(".NET Exception")
		{
			this.m_err = kDNUnknownErr;
			this.m_message = "";
			this.m_innerException = null;
		}

		public override string Message
		{
			get
			{
				return this.m_message;
			}
		}

		public int ErrorCode
		{
			get
			{
				return this.m_err;
			}
		}

		public bool HasInnerException
		{
			[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
			get
			{
				return this.m_innerException != null;
			}
		}

		public ExceptionCarrier InnerException
		{
			get
			{
				return this.m_innerException;
			}
		}
		
		/// <summary>
		/// Writes the base exception state first, then the three fields under the keys that the
		/// serialization constructor reads.
		/// </summary>
		public override void GetObjectData(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
		{
			base.GetObjectData(info, context);

			info.AddValue("m_err", this.m_err);
			info.AddValue("m_message", this.m_message);
			info.AddValue("m_innerException", this.m_innerException, typeof(ExceptionCarrier));
		}

		/// <summary>
		/// Builds "DNError: msg (code). " followed by the carrier's full text. For example, code
		/// 1172 with message "failed" and no cause gives "DNError: failed (1172). ".
		/// </summary>
		public override string ToString()
		{
			string message = this.Message;

			StringBuilder sb = new StringBuilder(1024);
			sb.Append("DNError: ");
			if (message != null)
			{
				sb.Append(message);
			}
			else
			{
				sb.Append("<no msg>");
			}
			sb.Append(" (");
			sb.Append(this.ErrorCode);
			sb.Append("). ");
			if (this.InnerException != null)
			{
				sb.Append(this.InnerException.ToString());
			}
			return sb.ToString();
		}

		// Private Data

		private int m_err;
		private string m_message;
		private ExceptionCarrier m_innerException;
	}

	/// <summary>
	/// Explicit layout with one IntPtr at offset 0 makes the struct exactly pointer-sized, so it
	/// can travel to native code as a plain handle value. Equality and hashing use only that value.
	/// </summary>
	[Serializable] [StructLayout(LayoutKind.Explicit, Pack=8)]
	public struct ObjectId
	{
		/// <summary>
		/// Shared null handle: IsNull is true for it and Target returns null.
		/// </summary>
		public static ObjectId Zero = new ObjectId(IntPtr.Zero);

		/// <summary>
		/// Allocates a normal GCHandle, which keeps obj alive until Free frees it. Each call
		/// makes a new handle, so two ObjectIds made for the same object compare unequal. A null
		/// obj yields the zero handle without allocating anything.
		/// </summary>
		public ObjectId(object obj)
		{
			m_ref = IntPtr.Zero;

			if (null != obj)
			{
				System.Runtime.InteropServices.GCHandle gch = System.Runtime.InteropServices.GCHandle.Alloc(obj);
				m_ref = System.Runtime.InteropServices.GCHandle.ToIntPtr(gch);
			}
		}

		public ObjectId(System.IntPtr reference)
		{
			m_ref = reference;
		}

		/// <summary>
		/// Rebuilds an ObjectId from a 32-bit value such as one produced by ToNative.
		/// </summary>
		public ObjectId(int reference)
		{
			m_ref = new System.IntPtr(reference);
		}

		/// <summary>
		/// Frees the handle but does not reset the struct, and copies share the same value, so
		/// exactly one copy must call this, and only once. A zero handle is ignored. A failure is
		/// rethrown with the handle, the domain name and the thread id attached.
		/// </summary>
		public void Free()
		{
			if (m_ref != IntPtr.Zero)
			{
				System.Runtime.InteropServices.GCHandle gch = System.Runtime.InteropServices.GCHandle.FromIntPtr(m_ref);
				try
				{
					gch.Free();
				}
				catch (System.Exception e)
				{
					StringBuilder sb = new StringBuilder();
					sb.AppendFormat("DISPOSE handle: 0x{0} ", Convert.ToString(m_ref.ToInt32()));
					sb.AppendFormat(" in domain [{0}] and thread {1}", AppDomain.CurrentDomain.FriendlyName, Convert.ToString(AppDomain.GetCurrentThreadId()));
					throw new Exception(sb.ToString(), e);
				}
			}
		}
	
		public int ToNative()
		{
			return (int)m_ref.ToInt64();
		}

		public System.IntPtr ToIntPtr()
		{
			return m_ref;
		}

		/// <summary>
		/// Formats the raw handle value; for example, format "X" on handle 0x1A2B gives "1A2B".
		/// </summary>
		public string ToString(string format)
		{
			long l = m_ref.ToInt64();
			return l.ToString(format);
		}

		public bool IsNull
		{
			[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
			get { return m_ref == IntPtr.Zero; }
		}

		public bool IsNonNull
		{
			[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
			get { return m_ref != IntPtr.Zero; }
		}

		/// <summary>
		/// Resolves the handle back to its object without freeing it; the zero handle gives null.
		/// If FromIntPtr or Target throws, the error is rewrapped with the handle in hex plus the
		/// domain and thread.
		/// </summary>
		public object Target
		{
			get
			{
				object returnVal;
				if (IntPtr.Zero.Equals(m_ref))
				{
					return null;
				}

				try
				{
					System.Runtime.InteropServices.GCHandle gch = System.Runtime.InteropServices.GCHandle.FromIntPtr(m_ref);
					returnVal = gch.Target;
				}
				catch (System.Exception e)
				{
					StringBuilder sb = new StringBuilder();
					int i = m_ref.ToInt32();
					sb.AppendFormat("TARGET handle: 0x{0} ", i.ToString("X"));
					int l = AppDomain.GetCurrentThreadId();
					sb.AppendFormat(" in domain [{0}] and thread {1}", AppDomain.CurrentDomain.FriendlyName, l.ToString());
					throw new System.Exception(sb.ToString(), e);
				}

				return returnVal;
			}
		}

		public override int GetHashCode()
		{
			return m_ref.GetHashCode();
		}

		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
		public static bool operator == (ObjectId a, ObjectId b)
		{
			return (a.m_ref == b.m_ref);
		}

		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
		public static bool operator != (ObjectId a, ObjectId b)
		{
			return (a.m_ref != b.m_ref);
		}

		[FieldOffset(0)]
		private System.IntPtr m_ref;
	}
}

namespace NationalInstruments.LabVIEW
{
	/// <summary>
	/// Bounds of one array dimension. lBound is the first valid index and numElems the element
	/// count, so the last index is lBound + numElems - 1. IncIndices reads only lBound and
	/// numElems.
	/// </summary>
	internal class ArrayBounds
	{
		public int lBound;
		public int uBound;
		public int numElems;
	}

	internal partial class LVConvert
	{
		/// <summary>
		/// appDomain is stored as given. The flag starts out saying the native side frees cookies,
		/// and the cookie list starts empty.
		/// </summary>
		public LVConvert(int appDomain)
		{
			m_appDomain = appDomain;
			m_lvFreesCookies = true;
			m_cookieList = new System.Collections.ArrayList();
		}

		public bool LVFreesCookies
		{
			[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
			get { return m_lvFreesCookies; }
			[param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
			set { m_lvFreesCookies = value; }
		}

		/// <summary>
		/// Converts native data to an object and wraps it in a new GCHandle-backed ObjectId, which
		/// the receiver must later release with Free. A null data pointer, or a conversion
		/// that returns null, gives the zero ObjectId.
		/// </summary>
		public unsafe NationalInstruments.LabVIEW.ObjectId ConvertToDNType(void *pLvData, IlvTypeDescriptor* td, System.Type type)
		{
			if (null != pLvData)
			{
				object o = this.ConvertToObject(pLvData, td, type);
				return new NationalInstruments.LabVIEW.ObjectId(o);
			}
			else
			{
				return NationalInstruments.LabVIEW.ObjectId.Zero;
			}
		}


		/// <summary>
		/// Writes nothing when either the object or the data pointer is null, so the native buffer
		/// keeps its previous contents.
		/// </summary>
		public unsafe void ConvertToLVTypeNew(object obj, void* pLvData, IlvTypeDescriptor* td)
		{
			if ((null != pLvData) && (null != obj))
			{
				this.ConvertToLVType(obj, pLvData, td);
			}
		}

		/// <summary>
		/// Same conversion as ConvertToDNType, but returns the object itself with no handle to
		/// free; null data gives null.
		/// </summary>
		public unsafe object ConvertToDNTypeNew(void* pLvData, IlvTypeDescriptor* td, System.Type type)
		{
			if (null != pLvData)
			{
				return this.ConvertToObject(pLvData, td, type);
			}
			else
			{
				return null;
			}
		}

		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
		public static bool CreatesCopy(System.Type type)
		{
			if (null == type)
			{
				throw new System.ArgumentNullException("type");
			}

			if (true == type.IsPrimitive)
			{
				// this includes byte, char, sbyte, int16, uint16, int32, uint32, int64, uint64, single, double, and boolean
				return true;
			}
			else if (type.Equals(typeof(decimal)))
			{
				return true;
			}
			else if (type.Equals(typeof(System.DateTime)))
			{
				return true;
			}
			else if (type.Equals(typeof(string)))
			{
				return true;
			}
			else if (type.IsArray)
			{
				return true;
			}
			else if (type.IsEnum)
			{
				return true;
			}
			else
			{
				return false;
			}
		}

		/// <summary>
		/// The From* methods return native values unchanged under the matching .NET type; only
		/// FromChar, FromFDDec and FromBoolCode change the interpretation.
		/// </summary>
		public static uint FromUL(uint data)
		{
			return data;
		}

		public static int FromIL(int data)
		{
			return data;
		}

		public static byte FromUB(byte data)
		{
			return data;
		}

		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U2)]
		public static char FromChar(ushort data)
		{
			// keep the same data, just change the interpretation...
			return (char)data;
		}

		public static sbyte FromIB(sbyte data)
		{
			return data;
		}

		public static ushort FromUW(ushort data)
		{
			return data;
		}

		public static short FromIW(short data)
		{
			return data;
		}

		public static ulong FromU64(ulong data)
		{
			return data;
		}

		public static long FromI64(long data)
		{
			return data;
		}

		public static float FromFS(float data)
		{
			return data;
		}

		public static double FromFD(double data)
		{
			return data;
		}

		/// <summary>
		/// Explicit double-to-decimal conversion. NaN, infinities and magnitudes beyond the decimal
		/// range throw OverflowException.
		/// </summary>
		public static decimal FromFDDec(double data)
		{
			return (decimal)data;
		}

		/// <summary>
		/// Only exactly 1 maps to true; 0, 2 and 255 all give false.
		/// </summary>
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
		public static bool FromBoolCode(byte data)
		{
			return (data == 1);
		}
		
		/// <summary>
		/// Reads a pointer to 8-bit characters from the record's first slot and the character count
		/// from the int that follows it, then builds the string with the default ANSI code page.
		/// The text need not be null-terminated, because the count bounds it.
		/// </summary>
		public static unsafe string FromSubStringCode(SubStringRec *data)
		{
			return new string(data->pStr, 0, data->len);
		}

		/// <summary>
		/// A null or non-path reference gives an empty string. PathToCString returns a handle whose
		/// first pointer is a null-terminated C string, and the finally block disposes that handle
		/// even if building the string throws.
		/// </summary>
		public static unsafe string FromPathCode(PathRef *data)
		{
			byte **handle = null;
			string str = null;
			try
			{
				if ((data != null) && (0 != NativeMethods.FIsAPath(data)))
				{
					handle = NativeMethods.PathToCString(data);
					str = new string(*(sbyte**)handle);
				}
				else
				{
					str = "";
				}
			}
			finally
			{
				if (null != handle)
				{
					NativeMethods.DSDisposeHandle(handle);
				} // if
			} // try-finally
			return str;
		}

		// Updates indices to point to the next element in the multi dimensional array
		// If fromLeftMost is true, update the index of the left-most dimension first,
		// otherwise update the index of the right-most dimension first.
		// Assumes numDims equals the number of dimensions of the global array, and
		// curDim is an index to an offset in the boundsArray
		private static void IncIndices(int[] indices, int numDims, int curDim, ArrayBounds[] boundsArray, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool fromLeftMost)
		{
			// Advances the indices like an odometer. Take two dimensions of 2 and 3 elements with
			// lBound 0, fromLeftMost true, starting at curDim 0: [0,0] becomes [1,0], and [1,0]
			// resets dimension 0 to 0 and recurses to give [0,1].
			ArrayBounds ab = boundsArray[curDim];
			int index = indices[curDim];
			int lowBound = ab.lBound;
			if ((index - lowBound) < (ab.numElems - 1))
			{
				indices[curDim] = index + 1;
				return;
			}

			if (fromLeftMost)
			{
				// The last dimension to roll over is never reset, so stepping past the final
				// element [1,2] gives [0,2]. Callers must stop by counting elements rather than
				// waiting for a wraparound.
				if (curDim == numDims - 1)
				{
					return;
				}
			}
			else
			{
				if (curDim == 0)
				{
					return;
				}
			}

			// Resets the exhausted dimension before carrying into the next one; offset +1 moves
			// right and -1 moves left.
			indices[curDim] = lowBound;
			int offset = 1;

			if (!fromLeftMost)
			{
				offset = -1;
			}

			int i = curDim + offset;
			IncIndices(indices, numDims, i, boundsArray, fromLeftMost);
		}

		// Makes a copy of a primative type CLR array
		// The .NET array cannot contain references to heap memory
		private static unsafe System.Array CopyToPrimativeArray(byte* arrP, System.Type elementType, ArrayBounds[] arrayBounds)
		{
			// Only the first bounds entry sets the length, so arrP must point to numElems
			// contiguous elements of elementType with no padding. The result is always
			// one-dimensional and zero-based. Element types not listed here, such as Boolean, also
			// return null.
			System.Array outArray = null;

			if (elementType.Equals(typeof(System.Int32)))
			{
				int[] intArray = new int[arrayBounds[0].numElems];
				if (null != intArray)
				{
					System.Runtime.InteropServices.Marshal.Copy((IntPtr)arrP, intArray, 0, intArray.Length);
				}
				outArray = intArray;
			}
			else if (elementType.Equals(typeof(System.UInt32)))
			{
				// Marshal.Copy has no overload for uint[]; no array is returned
			}
			else if (elementType.Equals(typeof(System.Double)))
			{
				double[] doubleArray = new double[arrayBounds[0].numElems];
				if (null != doubleArray)
				{
					System.Runtime.InteropServices.Marshal.Copy((IntPtr)arrP, doubleArray, 0, doubleArray.Length);
				}
				outArray = doubleArray;
			}
			else if (elementType.Equals(typeof(System.Single)))
			{
				float[] floatArray = new float[arrayBounds[0].numElems];
				if (null != floatArray)
				{
					System.Runtime.InteropServices.Marshal.Copy((IntPtr)arrP, floatArray, 0, floatArray.Length);
				}
				outArray = floatArray;
			}
			else if (elementType.Equals(typeof(System.Int16)))
			{
				short[] int16Array = new short[arrayBounds[0].numElems];
				if (null != int16Array)
				{
					System.Runtime.InteropServices.Marshal.Copy((IntPtr)arrP, int16Array, 0, int16Array.Length);
				}
				outArray = int16Array;
			}
			else if (elementType.Equals(typeof(System.UInt16)))
			{
				// Marshal.Copy has no overload for ushort[]; no array is returned
			}
			else if (elementType.Equals(typeof(System.Int64)))
			{
				long[] int64Array = new long[arrayBounds[0].numElems];
				if (null != int64Array)
				{
					System.Runtime.InteropServices.Marshal.Copy((IntPtr)arrP, int64Array, 0, int64Array.Length);
				}
				outArray = int64Array;
			}
			else if (elementType.Equals(typeof(System.UInt64)))
			{
				// Marshal.Copy has no overload for ulong[]; no array is returned
			}
			else if (elementType.Equals(typeof(System.Char)))
			{
				// Copies 16-bit UTF-16 units, two bytes per element.
				char[] charArray = new char[arrayBounds[0].numElems];
				if (null != charArray)
				{
					System.Runtime.InteropServices.Marshal.Copy((IntPtr)arrP, charArray, 0, charArray.Length);
				}
				outArray = charArray;
			}
			else if (elementType.Equals(typeof(System.Byte)))
			{
				byte[] byteArray = new byte[arrayBounds[0].numElems];
				if (null != byteArray)
				{
					System.Runtime.InteropServices.Marshal.Copy((IntPtr)arrP, byteArray, 0, byteArray.Length);
				}
				outArray = byteArray;
			}
			else if (elementType.Equals(typeof(System.SByte)))
			{
				// Marshal.Copy has no overload for sbyte[]; no array is returned
			}
			return outArray;
		} // CopyToPrimativeArray


		// Makes a copy of a primative type CLR array
		// Returns true if the copy was made, and cleanup needs to occur
		// otherwise returns false
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
		unsafe private static bool CopyFromPrimativeArray(System.Array pArray, byte* arrP)
		{
			bool copyCreated = false;
			// The element type comes from the runtime type of element 0, so pArray needs a
			// non-null first element; an empty array throws. An object[] holding ints passes the
			// Int32 test but fails the int[] cast, so it returns false.
			System.Type elementType = pArray.GetValue(0).GetType();

			if (elementType.IsPrimitive)
			{
				if (elementType.Equals(typeof(System.Int32)))
				{
					System.Int32[] intArray = pArray as System.Int32[];
					if (null != intArray)
					{
						System.IntPtr pIntArray = (IntPtr)arrP;
						// arrP must have room for Length elements, because Marshal.Copy writes
						// without knowing the native buffer size; the same holds for every branch.
						System.Runtime.InteropServices.Marshal.Copy(intArray, 0, pIntArray, intArray.Length);
						copyCreated = true;
					}
				}
				else if (elementType.Equals(typeof(System.UInt32)))
				{
					// Marshal.Copy has no overload for uint[]; nothing is copied
				}
				else if (elementType.Equals(typeof(System.Double)))
				{
					System.Double[] doubleArray = pArray as System.Double[];
					if (null != doubleArray)
					{
						System.IntPtr pDoubleArray = (IntPtr)arrP;
						System.Runtime.InteropServices.Marshal.Copy(doubleArray, 0, pDoubleArray, doubleArray.Length);
						copyCreated = true;
					}
				}
				else if (elementType.Equals(typeof(System.Single)))
				{
					System.Single[] floatArray = pArray as System.Single[];
					if (null != floatArray)
					{
						System.IntPtr pFloatArray = (IntPtr)arrP;
						System.Runtime.InteropServices.Marshal.Copy(floatArray, 0, pFloatArray, floatArray.Length);
						copyCreated = true;
					}
				}
				else if (elementType.Equals(typeof(System.Int16)))
				{
					System.Int16[] int16Array = pArray as System.Int16[];
					if (null != int16Array)
					{
						System.IntPtr pInt16Array = (IntPtr)arrP;
						System.Runtime.InteropServices.Marshal.Copy(int16Array, 0, pInt16Array, int16Array.Length);
						copyCreated = true;
					}
				}
				else if (elementType.Equals(typeof(System.UInt16)))
				{
					// Marshal.Copy has no overload for ushort[]; nothing is copied
				}
				else if (elementType.Equals(typeof(System.Int64)))
				{
					System.Int64[] int64Array = pArray as System.Int64[];
					if (null != int64Array)
					{
						System.IntPtr pInt64Array = (IntPtr)arrP;
						System.Runtime.InteropServices.Marshal.Copy(int64Array, 0, pInt64Array, int64Array.Length);
						copyCreated = true;
					}
				}
				else if (elementType.Equals(typeof(System.UInt64)))
				{
					// Marshal.Copy has no overload for ulong[]; nothing is copied
				}
				else if (elementType.Equals(typeof(System.Char)))
				{
					System.Char[] charArray = pArray as System.Char[];
					if (null != charArray)
					{
						System.IntPtr pCharArray = (IntPtr)arrP;
						System.Runtime.InteropServices.Marshal.Copy(charArray, 0, pCharArray, charArray.Length);
						copyCreated = true;
					}
				}
				else if (elementType.Equals(typeof(System.Byte)))
				{
					System.Byte[] byteArray = pArray as System.Byte[];
					if (null != byteArray)
					{
						System.IntPtr pByteArray = (IntPtr)arrP;
						System.Runtime.InteropServices.Marshal.Copy(byteArray, 0, pByteArray, byteArray.Length);
						copyCreated = true;
					}
				}
				else if (elementType.Equals(typeof(System.SByte)))
				{
					// Marshal.Copy has no overload for sbyte[]; nothing is copied
				}

			}
			return copyCreated;
		} // CopyFromPrimativeArray

		/// <summary>
		/// These fields are set in the constructor; only m_lvFreesCookies is exposed here, through
		/// LVFreesCookies.
		/// </summary>
		private int  m_appDomain;
		private bool m_lvFreesCookies;
		private ArrayList m_cookieList;

	} // LVConvert
} // NationalInstruments.LabVIEW
