/*
 * Flags shared with LabVIEW, the C runtime's allocator (released by Free), and the LVTypeInfo
 * that describes a .NET type to LabVIEW (released by FreeTypeInfo).
 */
using System;

namespace NationalInstruments.LabVIEW
{
    public sealed partial class DNObjUtils
    {
        public const int kFalse = 0;
        public const int kTrue = 1;
        // Parameter flags: the value goes in before the call, comes back after it, or both.
        public const int kBefore = 1;
        public const int kAfter = 2;
        // Invoke type of a call on an object already reached, neither static nor instance lookup.
        public const int kDNNoInvoke = 2;

        unsafe public static void* Malloc(uint size)
        {
            return NativeMethods.malloc(size);
        }

        unsafe public static void* Calloc(uint size)
        {
            return NativeMethods.calloc(1, size);
        }

        // Describes the type (a by-ref type by its element type) in ANSI strings, and an enum
        // by its items.
        unsafe public static void FillTypeInfo(Type type, LVTypeInfo* pTypeInfo)
        {
            if (type.IsByRef)
            {
                type = type.GetElementType();
            }
            string name = null, version = null, culture = null, keyToken = null;
            ParseAssemblyName(type.Assembly.FullName, ref name, ref version, ref culture, ref keyToken);
            pTypeInfo->fullyQualifiedName = ToAnsiString(type.FullName ?? type.Name);
            pTypeInfo->shortAsmName = ToAnsiString(name);
            pTypeInfo->version = ToAnsiString(version);
            pTypeInfo->publicKeyToken = ToAnsiString(keyToken);
            pTypeInfo->culture = ToAnsiString(culture);
            pTypeInfo->fileLocation = ToAnsiString(GetAssemblyPath(type.Assembly));
            pTypeInfo->enums = IntPtr.Zero;
            if (type.IsEnum)
            {
                string[] names = Enum.GetNames(type);
                Array values = Enum.GetValues(type);
                LVEnumInfo* pEnum = (LVEnumInfo*)Calloc((uint)sizeof(LVEnumInfo));
                pEnum->isSigned = IsSignedEnumType(type) ? kTrue : kFalse;
                pEnum->pItems = (LVEnumItem*)Calloc((uint)(names.Length * sizeof(LVEnumItem)));
                pEnum->numItems = names.Length;
                for (int i = 0; i < names.Length; i++)
                {
                    object value = values.GetValue(i);
                    pEnum->pItems[i].name = ToAnsiString(names[i]);
                    pEnum->pItems[i].value = (pEnum->isSigned == kTrue) ? Convert.ToInt64(value) : (long)Convert.ToUInt64(value);
                }
                pTypeInfo->enums = (IntPtr)pEnum;
            }
        }

        unsafe public static void FreeLVEnumInfo(IntPtr enums)
        {
            LVEnumInfo* pEnum = (LVEnumInfo*)enums;
            if (pEnum != null)
            {
                for (int i = 0; i < pEnum->numItems; i++)
                {
                    FreeAnsiString(pEnum->pItems[i].name);
                }
                Free(pEnum->pItems);
                Free(pEnum);
            }
        }
    }
}
