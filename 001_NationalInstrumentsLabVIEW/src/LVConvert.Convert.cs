/*
 * The core of the conversion between LabVIEW data and .NET objects, driven by the type
 * descriptor that LabVIEW hands beside each datum. Numbers and Booleans (one byte) lie in place, a
 * string is an LStr handle, a path a path pointer, an array a handle to its dimension sizes
 * (int32 each) followed by its elements, and a .NET refnum the 32-bit ObjectId value.
 */
using System;
using System.Text;

namespace NationalInstruments.LabVIEW
{
    internal partial class LVConvert
    {
        /// <summary>
        /// The type codes this converter knows. Any other code makes ElementSize, ConvertToObject
        /// and ConvertToLVType throw through NotConverted, while NaturalType maps it to object.
        /// </summary>
        public const int kTypeIB = 0x01, kTypeIW = 0x02, kTypeIL = 0x03, kTypeIQ = 0x04;
        public const int kTypeUB = 0x05, kTypeUW = 0x06, kTypeUL = 0x07, kTypeUQ = 0x08;
        public const int kTypeFS = 0x09, kTypeFD = 0x0A, kTypeBoolean = 0x21;
        public const int kTypeString = 0x30, kTypePath = 0x32, kTypeArray = 0x40, kTypeRefnum = 0x70;

        private static unsafe DNError NotConverted(IlvTypeDescriptor* td)
        {
            return new DNError(DNError.kDNUnknownErr, string.Format("LabVIEW data of type code 0x{0:X2} is not converted", td->typeCode));
        }

        /// <summary>
        /// The bytes one element takes in an array's data. Strings, paths and arrays are stored as
        /// a pointer or handle, so they take the pointer size, 8 bytes in a 64-bit process. A
        /// refnum takes 4 bytes because it is the 32-bit ObjectId value.
        /// </summary>
        private static unsafe int ElementSize(IlvTypeDescriptor* td)
        {
            switch (td->typeCode)
            {
                case kTypeIB: case kTypeUB: case kTypeBoolean: return 1;
                case kTypeIW: case kTypeUW: return 2;
                case kTypeIL: case kTypeUL: case kTypeFS: case kTypeRefnum: return 4;
                case kTypeIQ: case kTypeUQ: case kTypeFD: return 8;
                case kTypeString: case kTypePath: case kTypeArray: return sizeof(void*);
                default: throw NotConverted(td);
            }
        }

        // Converts the LabVIEW datum at pLvData; a null type gives the code's natural .NET type.
        public unsafe object ConvertToObject(void* pLvData, IlvTypeDescriptor* td, System.Type type)
        {
            object value;
            switch (td->typeCode)
            {
                case kTypeIB: value = FromIB(*(sbyte*)pLvData); break;
                case kTypeIW: value = FromIW(*(short*)pLvData); break;
                case kTypeIL: value = FromIL(*(int*)pLvData); break;
                case kTypeIQ: value = FromI64(*(long*)pLvData); break;
                case kTypeUB: value = FromUB(*(byte*)pLvData); break;
                case kTypeUW:
                    // A 16-bit unsigned value becomes a char only when the caller asks for char;
                    // otherwise it stays a number.
                    value = (type == typeof(char)) ? (object)FromChar(*(ushort*)pLvData) : FromUW(*(ushort*)pLvData);
                    break;
                case kTypeUL: value = FromUL(*(uint*)pLvData); break;
                case kTypeUQ: value = FromU64(*(ulong*)pLvData); break;
                case kTypeFS: value = FromFS(*(float*)pLvData); break;
                case kTypeFD:
                    // A double becomes a decimal only when the caller asks for decimal.
                    value = (type == typeof(decimal)) ? (object)FromFDDec(*(double*)pLvData) : FromFD(*(double*)pLvData);
                    break;
                // Booleans, strings, paths, refnums and arrays return at once and never reach the
                // enum mapping below.
                case kTypeBoolean: return FromBoolCode(*(byte*)pLvData);
                case kTypeString:
                    {
                        LStr** handle = *(LStr***)pLvData;
                        // A missing handle, or a handle whose pointer is null, gives the empty
                        // string.
                        if (handle == null || *handle == null)
                        {
                            return "";
                        }
                        SubStringRec rec;
                        rec.pStr = (sbyte*)(*handle)->str;
                        // The length comes from the count, since LStr text has no terminating
                        // null.
                        rec.len = (*handle)->cnt;
                        return FromSubStringCode(&rec);
                    }
                case kTypePath: return FromPathCode(*(PathRef**)pLvData);
                // The refnum's ObjectId value is resolved to the object it holds.
                case kTypeRefnum: return new ObjectId(*(int*)pLvData).Target;
                case kTypeArray: return ConvertToArray(*(byte***)pLvData, td, type);
                default: throw NotConverted(td);
            }
            // Only the numeric cases get here. For example, an int 2 with type DayOfWeek becomes
            // DayOfWeek.Tuesday.
            if (type != null && type.IsEnum)
            {
                value = Enum.ToObject(type, value);
            }
            return value;
        }

        // The bounds of each dimension from LabVIEW's dimension sizes (all empty where dims is
        // null), and the number of elements.
        private static unsafe ArrayBounds[] BoundsOf(int* dims, int numDims, out int total)
        {
            // For dims {2, 3}: numElems 2 and 3, uBound 1 and 2, total 6. With numDims 0 the total
            // stays 1; with null dims and at least one dimension it is 0.
            ArrayBounds[] bounds = new ArrayBounds[numDims];
            total = 1;
            for (int d = 0; d < numDims; d++)
            {
                bounds[d] = new ArrayBounds();
                bounds[d].numElems = (dims != null) ? dims[d] : 0;
                bounds[d].uBound = bounds[d].numElems - 1;
                total *= bounds[d].numElems;
            }
            return bounds;
        }

        private unsafe System.Array ConvertToArray(byte** handle, IlvTypeDescriptor* td, System.Type type)
        {
            int numDims = td->numDims;
            // The handle's data starts with one int32 size per dimension, so a null handle reads
            // as an empty array.
            int* dims = (handle != null) ? (int*)*handle : null;
            int total;
            ArrayBounds[] bounds = BoundsOf(dims, numDims, out total);
            int[] lengths = Array.ConvertAll(bounds, b => b.numElems);
            // A requested array type supplies the element type, so an int32 array read for long[]
            // gives long elements through ConvertToObject.
            System.Type elementType = (type != null && type.IsArray) ? type.GetElementType() : NaturalType(td->elementType);
            // The elements start right after the sizes, for example 8 bytes in for a 2-D array.
            byte* data = (byte*)(dims + numDims);
            // The block copy is tried only for non-empty 1-D arrays of primitive elements. A null
            // result falls through to the element-by-element loop below.
            if (numDims == 1 && total > 0 && elementType.IsPrimitive)
            {
                System.Array copy = CopyToPrimativeArray(data, elementType, bounds);
                if (copy != null)
                {
                    return copy;
                }
            }
            // The array is zero-based, with one length per dimension.
            System.Array result = System.Array.CreateInstance(elementType, lengths);
            int[] indices = new int[numDims];
            int elementSize = ElementSize(td->elementType);
            for (int i = 0; i < total; i++)
            {
                // Element i lies at data + i * elementSize, so int32 element 3 is at data + 12.
                // Each element is converted by ConvertToObject, so strings, refnums and nested
                // arrays work as they do alone.
                result.SetValue(ConvertToObject(data + i * elementSize, td->elementType, elementType), indices);
                IncIndices(indices, numDims, numDims - 1, bounds, false);
            }
            return result;
        }

        private static unsafe System.Type NaturalType(IlvTypeDescriptor* td)
        {
            switch (td->typeCode)
            {
                case kTypeIB: return typeof(sbyte);
                case kTypeIW: return typeof(short);
                case kTypeIL: return typeof(int);
                case kTypeIQ: return typeof(long);
                case kTypeUB: return typeof(byte);
                case kTypeUW: return typeof(ushort);
                case kTypeUL: return typeof(uint);
                case kTypeUQ: return typeof(ulong);
                case kTypeFS: return typeof(float);
                case kTypeFD: return typeof(double);
                case kTypeBoolean: return typeof(bool);
                case kTypeString: case kTypePath: return typeof(string);
                // Nested in rank: a 2-D array of int32 gives int[,], and an array of such arrays
                // gives int[,][].
                case kTypeArray: return NaturalType(td->elementType).MakeArrayType(td->numDims);
                default: return typeof(object);
            }
        }

        // Creates the handle in an empty slot, or resizes the one there.
        private static unsafe byte* SizeHandle(void* pSlot, int size)
        {
            // The slot holds a handle. A null slot gets a new handle; otherwise the existing
            // handle is resized. The return value is the handle's data pointer, found by
            // dereferencing twice.
            byte*** slot = (byte***)pSlot;
            if (*slot == null)
            {
                *slot = NativeMethods.DSNewHandle((nuint)size);
            }
            else
            {
                NativeMethods.DSSetHandleSize(*slot, (nuint)size);
            }
            return **slot;
        }

        // Writes the text in the ANSI code page into the LStr handle in the slot.
        public static unsafe void ToLStr(string text, void* pSlot)
        {
            byte[] bytes = Encoding.Default.GetBytes(text);
            // The size is a 4-byte count plus the text, so "abc" needs 7 bytes.
            LStr* str = (LStr*)SizeHandle(pSlot, sizeof(int) + bytes.Length);
            str->cnt = bytes.Length;
            System.Runtime.InteropServices.Marshal.Copy(bytes, 0, (IntPtr)str->str, bytes.Length);
        }

        // Writes obj at pLvData in LabVIEW's layout.
        public unsafe void ConvertToLVType(object obj, void* pLvData, IlvTypeDescriptor* td)
        {
            switch (td->typeCode)
            {
                // Convert.ToX throws OverflowException for values out of range (300 into sbyte),
                // and rounds a floating-point value to even (2.5 gives 2).
                case kTypeIB: *(sbyte*)pLvData = Convert.ToSByte(obj); break;
                case kTypeIW: *(short*)pLvData = Convert.ToInt16(obj); break;
                case kTypeIL: *(int*)pLvData = Convert.ToInt32(obj); break;
                case kTypeIQ: *(long*)pLvData = Convert.ToInt64(obj); break;
                case kTypeUB: *(byte*)pLvData = Convert.ToByte(obj); break;
                case kTypeUW: *(ushort*)pLvData = Convert.ToUInt16(obj); break;
                case kTypeUL: *(uint*)pLvData = Convert.ToUInt32(obj); break;
                case kTypeUQ: *(ulong*)pLvData = Convert.ToUInt64(obj); break;
                case kTypeFS: *(float*)pLvData = Convert.ToSingle(obj); break;
                case kTypeFD: *(double*)pLvData = Convert.ToDouble(obj); break;
                // Any value that Convert.ToBoolean reads as true is stored as 1; false is stored
                // as 0.
                case kTypeBoolean: *(byte*)pLvData = (byte)(Convert.ToBoolean(obj) ? 1 : 0); break;
                // Any object is written as the text of its ToString.
                case kTypeString: ToLStr(obj.ToString(), pLvData); break;
                case kTypePath:
                    {
                        byte[] bytes = Encoding.Default.GetBytes(obj.ToString());
                        fixed (byte* text = bytes)
                        {
                            NativeMethods.FTextToPath(text, bytes.Length, (PathRef**)pLvData);
                        }
                        break;
                    }
                // The object is stored as the 32-bit value of a new ObjectId for it.
                case kTypeRefnum: *(int*)pLvData = new ObjectId(obj).ToNative(); break;
                // A value that is not a System.Array makes this cast throw InvalidCastException.
                case kTypeArray: ConvertFromArray((System.Array)obj, pLvData, td); break;
                default: throw NotConverted(td);
            }
        }

        private unsafe void ConvertFromArray(System.Array array, void* pLvData, IlvTypeDescriptor* td)
        {
            int numDims = td->numDims;
            int elementSize = ElementSize(td->elementType);
            byte** handle = *(byte***)pLvData;
            int oldTotal, total;
            // The old element count is read before the handle is resized, so the zeroing below
            // starts just past the elements that already existed.
            BoundsOf((handle != null) ? (int*)*handle : null, numDims, out oldTotal);
            // The size is one int32 per dimension plus the elements; five int32 values in one
            // dimension need 4 + 20 = 24 bytes.
            int* dims = (int*)SizeHandle(pLvData, numDims * sizeof(int) + array.Length * elementSize);
            byte* data = (byte*)(dims + numDims);
            for (int d = 0; d < numDims; d++)
            {
                dims[d] = array.GetLength(d);
            }
            // The bounds are taken from the new sizes; IncIndices walks them when the loop below
            // converts each element.
            ArrayBounds[] bounds = BoundsOf(dims, numDims, out total);
            // element slots that the handle did not hold yet start empty
            for (int i = oldTotal * elementSize; i < array.Length * elementSize; i++)
            {
                data[i] = 0;
            }
            // The block copy is tried only for non-empty 1-D arrays. When CopyFromPrimativeArray
            // returns false, the elements are converted one by one.
            if (numDims == 1 && array.Length > 0 && CopyFromPrimativeArray(array, data))
            {
                return;
            }
            int[] indices = new int[numDims];
            for (int i = 0; i < array.Length; i++)
            {
                // Element slots that hold strings, paths or arrays are themselves handle slots.
                // SizeHandle makes a new handle for a zeroed slot and resizes one already there,
                // which is why the new slots were zeroed first.
                ConvertToLVType(array.GetValue(indices), data + i * elementSize, td->elementType);
                IncIndices(indices, numDims, numDims - 1, bounds, false);
            }
        }

        // Converts the object that the id holds, then frees the id when freeData is set.
        public unsafe void ConvertToLVType(ObjectId* pDNDataObject, void* pLvData, IlvTypeDescriptor* td, byte freeData)
        {
            object obj = pDNDataObject->Target;
            // When the id holds no object, nothing is written and pLvData keeps its old contents.
            if (obj != null)
            {
                ConvertToLVType(obj, pLvData, td);
            }
            // The id is freed whenever freeData is nonzero, even if nothing was converted.
            if (freeData != 0)
            {
                pDNDataObject->Free();
            }
        }
    }
}
