// Reaches the entry points the way the example's host does.
using System;
using System.Runtime.InteropServices;
using NationalInstruments.LabVIEW;

public static unsafe class Entry
{
    public static LabVIEWHost Host { get { return LabVIEWHost.Get(); } }
    public static LVAppDomainSetup* Setup { get { return Host.Setup; } }

    public static string Bstr(char* p)
    {
        return Marshal.PtrToStringBSTR((IntPtr)p);
    }

    public static char* NewBstr(string text)
    {
        return (char*)Marshal.StringToBSTR(text);
    }

    public static string Ansi(sbyte* p)
    {
        return p == null ? null : new string(p);
    }

    // An ObjectId for an object, as LabVIEW holds it.
    public static int Id(object obj)
    {
        return new ObjectId(obj).ToNative();
    }

    public static object Target(int id)
    {
        return new ObjectId(id).Target;
    }
}
