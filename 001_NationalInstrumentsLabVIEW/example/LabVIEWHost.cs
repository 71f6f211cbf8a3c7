/*
 * LabVIEW's part, played here because LabVIEW cannot be had: fills an LVAppDomainSetup, creates
 * the CrossDomainServer and calls Initialize, then calls the entry points through the pointers
 * that Initialize wrote, and makes LabVIEW data (strings, paths, type descriptors) through lvrt.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using NationalInstruments.LabVIEW;

public unsafe sealed class LabVIEWHost
{
    public const int kTypeIL = 0x03, kTypeFD = 0x0A, kTypeBoolean = 0x21, kTypeString = 0x30, kTypePath = 0x32, kTypeArray = 0x40, kTypeRefnum = 0x70;
    public const int kInstance = 0, kStatic = 1, kBefore = 1, kAfter = 2;

    [DllImport("lvrt")] public static extern LStr** DSNewHandle(nuint size);
    [DllImport("lvrt")] public static extern int DSDisposeHandle(void* handle);
    [DllImport("lvrt")] public static extern int FTextToPath(byte* text, int tlen, PathRef** path);
    [DllImport("lvrt")] public static extern int FNotAPath(PathRef** path);

    private static LabVIEWHost s_host;
    public readonly LVAppDomainSetup* Setup;
    public readonly CrossDomainServer Server;
    // What the event entry point was called with: the CallbackInfo and the argument ObjectIds.
    public readonly List<KeyValuePair<CallbackInfo, int[]>> Callbacks = new List<KeyValuePair<CallbackInfo, int[]>>();
    private readonly VeppCallback m_eventEntryPoint;
    public readonly IntPtr EventEntryPoint;

    // LabVIEW initializes one CrossDomainServer per domain, so the host is made once.
    public static LabVIEWHost Get(params KeyValuePair<string, string>[] resolvePaths)
    {
        return s_host ?? (s_host = new LabVIEWHost(resolvePaths));
    }

    private LabVIEWHost(KeyValuePair<string, string>[] resolvePaths)
    {
        Setup = (LVAppDomainSetup*)Alloc(sizeof(LVAppDomainSetup));
        Setup->firstInit = 1;
        Setup->resolveAssemblyCount = (uint)resolvePaths.Length;
        Setup->resolveAssemblies = (LVAssembly**)Alloc(resolvePaths.Length * sizeof(LVAssembly*));
        for (int i = 0; i < resolvePaths.Length; i++)
        {
            Setup->resolveAssemblies[i] = Assembly(resolvePaths[i].Key, resolvePaths[i].Value);
        }
        Server = new CrossDomainServer();
        Server.Initialize(AppDomain.CurrentDomain.Id, (IntPtr)Setup);
        m_eventEntryPoint = (info, numArgs, objectIds) =>
        {
            int[] ids = new int[numArgs];
            Marshal.Copy((IntPtr)objectIds, ids, 0, numArgs);
            Callbacks.Add(new KeyValuePair<CallbackInfo, int[]>(*info, ids));
        };
        EventEntryPoint = Marshal.GetFunctionPointerForDelegate(m_eventEntryPoint);
    }

    // The entry point that Initialize wrote at p, as a delegate.
    public static T Entry<T>(void* p) where T : class
    {
        return Marshal.GetDelegateForFunctionPointer((IntPtr)p, typeof(T)) as T;
    }

    public static void* Alloc(int size)
    {
        IntPtr p = Marshal.AllocHGlobal(Math.Max(size, 1));
        for (int i = 0; i < size; i++)
        {
            ((byte*)p)[i] = 0;
        }
        return (void*)p;
    }

    public static char* Text(string text)
    {
        return text == null ? null : (char*)Marshal.StringToHGlobalUni(text);
    }

    public static char** Texts(params string[] texts)
    {
        char** array = (char**)Alloc(texts.Length * sizeof(char*));
        for (int i = 0; i < texts.Length; i++)
        {
            array[i] = Text(texts[i]);
        }
        return array;
    }

    public static LVAssembly* Assembly(string name, string path)
    {
        LVAssembly* assembly = (LVAssembly*)Alloc(sizeof(LVAssembly));
        assembly->pAssemblyName = Text(name);
        assembly->pAssemblyPath = Text(path);
        return assembly;
    }

    public static LVAssembly* Assembly(Type type)
    {
        return Assembly(type.Assembly.FullName, type.Assembly.Location);
    }

    public static IlvTypeDescriptor* Td(int typeCode, int numDims = 0, IlvTypeDescriptor* elementType = null)
    {
        IlvTypeDescriptor* td = (IlvTypeDescriptor*)Alloc(sizeof(IlvTypeDescriptor));
        td->typeCode = typeCode;
        td->numDims = numDims;
        td->elementType = elementType;
        return td;
    }

    public static IlvTypeDescriptor** Tds(params IntPtr[] tds)
    {
        IlvTypeDescriptor** array = (IlvTypeDescriptor**)Alloc((tds.Length + 4) * sizeof(IlvTypeDescriptor*));
        for (int i = 0; i < tds.Length; i++)
        {
            array[i] = (IlvTypeDescriptor*)tds[i];
        }
        return array;
    }

    // A LabVIEW string handle holding the text in the ANSI code page.
    public static LStr** NewString(string text)
    {
        byte[] bytes = Encoding.Default.GetBytes(text);
        LStr** handle = DSNewHandle((nuint)(sizeof(int) + bytes.Length));
        (*handle)->cnt = bytes.Length;
        Marshal.Copy(bytes, 0, (IntPtr)(*handle)->str, bytes.Length);
        return handle;
    }

    public static string ReadString(LStr** handle)
    {
        return handle == null ? null : new string((sbyte*)(*handle)->str, 0, (*handle)->cnt, Encoding.Default);
    }

    public static PathRef* NewPath(string text)
    {
        PathRef* path = null;
        byte[] bytes = Encoding.Default.GetBytes(text);
        fixed (byte* p = bytes)
        {
            FTextToPath(p, bytes.Length, &path);
        }
        return path;
    }

    // Slots for LabVIEW data: each slot is pointer-sized and starts empty.
    public static byte** Slots(int count)
    {
        byte** slots = (byte**)Alloc(count * sizeof(byte*));
        for (int i = 0; i < count; i++)
        {
            slots[i] = (byte*)Alloc(sizeof(void*));
        }
        return slots;
    }

    // Calls a method: slot 0 of types is the return type (as type, assembly, path), the rest
    // the arguments; data and tds hold the LabVIEW data and descriptors in the same order.
    public int InvokeMethod(int invokeType, int objectId, Type type, string methodName, Type[] types, int[] flags, byte** data, IlvTypeDescriptor** tds, LStr*** errStrOut,
                            int nProps = 0, char** propArr = null, int* isField = null)
    {
        List<string> texts = new List<string> { type.FullName, type.Assembly.FullName, "" };
        foreach (Type t in types)
        {
            texts.AddRange(new[] { t.FullName, t.Assembly.FullName, "" });
        }
        fixed (int* pFlags = flags)
        {
            return Entry<CrossDomainServer.dInvokeMethod>(Setup->p_InvokeMethod)(invokeType, objectId, Text(methodName), types.Length, pFlags, data, nProps, propArr,
                isField, Texts(texts.ToArray()), tds, errStrOut);
        }
    }

    // Strings for one property of a property node or a dotted chain: name, type, assembly, path.
    public static string[] Property(string name, Type type)
    {
        return new[] { name, type.FullName, type.Assembly.FullName, "" };
    }
}
