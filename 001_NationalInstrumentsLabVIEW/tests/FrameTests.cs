// The start and the entry points that need no conversion.
using System;
using System.IO;
using System.Reflection;
using System.Reflection.Emit;
using System.Runtime.InteropServices;
using System.Text;
using LabVIEWTests.Samples;
using NationalInstruments.LabVIEW;
using Xunit;

public unsafe class FrameTests
{
    [Fact]
    public void InitializeSetsEveryEntryPointAndRefusesNullSetupAndSecondStart()
    {
        // Treats every pointer-sized field from p_GetCLRVersion to the end of LVAppDomainSetup as
        // an entry point and requires each to be set, so every field from there to the end must be
        // a pointer.
        LVAppDomainSetup* setup = Entry.Setup;
        int first = (int)Marshal.OffsetOf(typeof(LVAppDomainSetup), "p_GetCLRVersion");
        for (int offset = first; offset < sizeof(LVAppDomainSetup); offset += sizeof(void*))
        {
            Assert.NotEqual(IntPtr.Zero, *(IntPtr*)((byte*)setup + offset));
        }
        // A zero setup pointer is refused with kDNBadArgErr.
        Assert.Equal(DNError.kDNBadArgErr, Assert.Throws<DNError>(() => new CrossDomainServer().Initialize(0, IntPtr.Zero)).ErrorCode);
        // The host has already initialized this setup, so a second Initialize on it is refused
        // with the same code.
        Assert.Equal(DNError.kDNBadArgErr, Assert.Throws<DNError>(() => new CrossDomainServer().Initialize(0, (IntPtr)setup)).ErrorCode);
        Entry.Host.Server.ShutdownDispatcher();
    }

    [Fact]
    public void InitializeErrorCrossesTheHostsAppDomainWithItsCode()
    {
        // ApplicationBase points the new domain at the server assembly's folder so it can load
        // CrossDomainServer there.
        AppDomainSetup domainSetup = new AppDomainSetup { ApplicationBase = Path.GetDirectoryName(typeof(CrossDomainServer).Assembly.Location) };
        AppDomain domain = AppDomain.CreateDomain("LabVIEW", null, domainSetup);
        // The instance lives in the other domain and is reached through a proxy, so the DNError
        // has to cross the domain boundary and keep its ErrorCode.
        CrossDomainServer server = (CrossDomainServer)domain.CreateInstanceAndUnwrap(typeof(CrossDomainServer).Assembly.FullName, typeof(CrossDomainServer).FullName);
        Assert.Equal(DNError.kDNBadArgErr, Assert.Throws<DNError>(() => server.Initialize(0, IntPtr.Zero)).ErrorCode);
        AppDomain.Unload(domain);
    }

    [Fact]
    public void ClrVersionIsGivenAndReleased()
    {
        char* version = null;
        // The version comes back as a null-terminated UTF-16 string equal to Environment.Version;
        // FreeCLRVersion frees it and sets the caller's pointer to null.
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dGetCLRVersion>(Entry.Setup->p_GetCLRVersion)(&version));
        Assert.Equal(Environment.Version.ToString(), new string(version));
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dFreeCLRVersion>(Entry.Setup->p_FreeCLRVersion)(&version));
        Assert.True(version == null);
    }

    [Fact]
    public void AssemblyOutsideTheProbingPathLoadsThroughItsRegisteredPath()
    {
        // A fresh folder and a unique assembly name keep the probe outside the probing path and
        // unlike any loaded assembly, so Assembly.Load can only succeed through the registered
        // resolve path.
        string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        AssemblyName name = new AssemblyName("ResolveProbe" + Guid.NewGuid().ToString("N"));
        AssemblyBuilder builder = AppDomain.CurrentDomain.DefineDynamicAssembly(name, AssemblyBuilderAccess.Save, folder);
        builder.DefineDynamicModule(name.Name, name.Name + ".dll").DefineType("Probe.Thing", TypeAttributes.Public).CreateType();
        builder.Save(name.Name + ".dll");
        string fullName = name.Name + ", Version=0.0.0.0, Culture=neutral, PublicKeyToken=null";
        string path = Path.Combine(folder, name.Name + ".dll");

        // An array of one LVAssembly pointer pairing the full name with the file path; the count 1
        // passed below must match it.
        LVAssembly** paths = (LVAssembly**)LabVIEWHost.Alloc(sizeof(LVAssembly*));
        paths[0] = LabVIEWHost.Assembly(fullName, path);
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dSetAssemblyResolvePaths>(Entry.Setup->p_SetAssemblyResolvePaths)(paths, 1));
        Assembly loaded = Assembly.Load(fullName);
        Assert.NotNull(loaded.GetType("Probe.Thing"));
        Assert.Same(typeof(CrossDomainServer).Assembly, Assembly.Load("NationalInstruments.LabVIEW, Version=9.9.9.9, Culture=neutral, PublicKeyToken=null"));
    }

    [Fact]
    public void DiscoverAssemblyGivesNameAndPathAndTellsADifferentOne()
    {
        var discover = LabVIEWHost.Entry<CrossDomainServer.dDiscoverAssembly>(Entry.Setup->p_DiscoverAssembly);
        LVAssembly found;
        int isDifferent = -1;
        // Discovering an assembly named with its own location fills in its full name and path and
        // reports it as not different.
        Assert.Equal(0, discover(LabVIEWHost.Assembly(typeof(Sample)), &found, &isDifferent));
        Assert.Equal(typeof(Sample).Assembly.FullName, new string(found.pAssemblyName));
        Assert.Equal(typeof(Sample).Assembly.Location, new string(found.pAssemblyPath));
        Assert.Equal(DNObjUtils.kFalse, isDifferent);
        // FreeAssembly releases both strings and sets the fields to null.
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dFreeAssembly>(Entry.Setup->p_FreeAssembly)(&found));
        Assert.True(found.pAssemblyName == null && found.pAssemblyPath == null);

        // The same full name with another path counts as a different assembly.
        Assert.Equal(0, discover(LabVIEWHost.Assembly(typeof(Sample).Assembly.FullName, "/elsewhere/Samples.dll"), &found, &isDifferent));
        Assert.Equal(DNObjUtils.kTrue, isDifferent);
        // A null output struct is refused with kDNBadArgErr.
        Assert.Equal(DNError.kDNBadArgErr, discover(LabVIEWHost.Assembly(typeof(Sample)), null, &isDifferent));
    }

    [Fact]
    public void DiscoverAssemblyComparesShortNameCultureAndPathButNotVersion()
    {
        var discover = LabVIEWHost.Entry<CrossDomainServer.dDiscoverAssembly>(Entry.Setup->p_DiscoverAssembly);
        string location = typeof(Sample).Assembly.Location, version = typeof(Sample).Assembly.GetName().Version.ToString();
        LVAssembly found;
        int isDifferent = -1;
        Assert.Equal(0, discover(LabVIEWHost.Assembly("LabVIEW.Tests, Version=9.9.9.9, Culture=neutral, PublicKeyToken=null", location), &found, &isDifferent));
        Assert.Equal(DNObjUtils.kFalse, isDifferent);
        Assert.Equal(0, discover(LabVIEWHost.Assembly("LabVIEW.Tests, Culture=neutral", location), &found, &isDifferent));
        Assert.Equal(DNObjUtils.kFalse, isDifferent);
        Assert.Equal(0, discover(LabVIEWHost.Assembly("Replaced, Version=" + version + ", Culture=neutral, PublicKeyToken=null", location), &found, &isDifferent));
        Assert.Equal(DNObjUtils.kTrue, isDifferent);

        // A shared assembly and mscorlib, named without a path, have no path either.
        foreach (Assembly shared in new[] { typeof(System.Xml.XmlDocument).Assembly, typeof(object).Assembly })
        {
            // With no path given, the result keeps the full name, gives no path and still reports
            // not different.
            Assert.Equal(0, discover(LabVIEWHost.Assembly(shared.FullName, null), &found, &isDifferent));
            Assert.Equal(shared.FullName, new string(found.pAssemblyName));
            Assert.True(found.pAssemblyPath == null);
            Assert.Equal(DNObjUtils.kFalse, isDifferent);
        }
    }

    [Fact]
    public void LookupAssemblyNameReadsTheFileAndReportsAMissingOne()
    {
        var lookup = LabVIEWHost.Entry<CrossDomainServer.dLookupAssemblyName>(Entry.Setup->p_LookupAssemblyName);
        char* bstr = null;
        LStr** errStr = null;
        // The name is read from the file at the given path and returned as a BSTR.
        Assert.Equal(0, lookup(LabVIEWHost.Text(typeof(Sample).Assembly.Location), &bstr, &errStr));
        Assert.Equal(typeof(Sample).Assembly.FullName, Entry.Bstr(bstr));
        // A missing file gives kDNFileNotFoundErr and an error text naming FileNotFoundException.
        Assert.Equal(DNError.kDNFileNotFoundErr, lookup(LabVIEWHost.Text("/no/such/assembly.dll"), &bstr, &errStr));
        Assert.Contains("FileNotFoundException", LabVIEWHost.ReadString(errStr));
    }

    [Fact]
    public void ClassInheritsFromFollowsAssignability()
    {
        var inherits = LabVIEWHost.Entry<CrossDomainServer.dClassInheritsFrom>(Entry.Setup->p_ClassInheritsFrom);
        int result = -1;
        // Arguments are the candidate subclass, then the base: StringBuilder from Object is true,
        // the reverse is false, and an unknown class name gives kDNTypeNotFoundErr instead of a
        // result.
        Assert.Equal(0, inherits(LabVIEWHost.Assembly(typeof(StringBuilder)), LabVIEWHost.Text("System.Text.StringBuilder"), LabVIEWHost.Assembly(typeof(object)), LabVIEWHost.Text("System.Object"), &result));
        Assert.Equal(DNObjUtils.kTrue, result);
        Assert.Equal(0, inherits(LabVIEWHost.Assembly(typeof(object)), LabVIEWHost.Text("System.Object"), LabVIEWHost.Assembly(typeof(StringBuilder)), LabVIEWHost.Text("System.Text.StringBuilder"), &result));
        Assert.Equal(DNObjUtils.kFalse, result);
        Assert.Equal(DNError.kDNTypeNotFoundErr, inherits(LabVIEWHost.Assembly(typeof(object)), LabVIEWHost.Text("No.Such"), LabVIEWHost.Assembly(typeof(object)), LabVIEWHost.Text("System.Object"), &result));
    }

    [Fact]
    public void IconForTypeIsAnIconHandle()
    {
        HICON__* icon = null;
        LStr** errStr = null;
        // Only a non-null icon handle is checked; its image is not compared.
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dGetIconForType>(Entry.Setup->p_GetIconForType)(
            LabVIEWHost.Assembly(typeof(IconSample)), LabVIEWHost.Text(typeof(IconSample).FullName), &icon, &errStr));
        Assert.True(icon != null);
    }

    [Fact]
    public void RuntimeLicenseKeyIsReadBack()
    {
        LStr** errStr = null;
        char* key = null;
        // Setting a runtime license key for a type and reading it back must give the same BSTR
        // text.
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dSetRuntimeLicenseKey>(Entry.Setup->p_SetRuntimeLicenseKey)(
            LabVIEWHost.Assembly(typeof(Sample)), LabVIEWHost.Text(typeof(Sample).FullName), Entry.NewBstr("runtime key"), &errStr));
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dGetRuntimeLicenseKey>(Entry.Setup->p_GetRuntimeLicenseKey)(
            LabVIEWHost.Assembly(typeof(Sample)), LabVIEWHost.Text(typeof(Sample).FullName), &key, &errStr));
        Assert.Equal("runtime key", Entry.Bstr(key));
    }

    [Fact]
    public void LicenseContextIsCreatedKeyedReadAndDestroyed()
    {
        LStr** errStr = null;
        int context = 0;
        char* key = null;
        // Usage mode argument 1 gives a context in Runtime mode, returned as an object id that
        // Entry.Target resolves to a LicenseContext.
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dCreateLicenseContext>(Entry.Setup->p_CreateLicenseContext)(&context, 1, &errStr));
        Assert.Equal(System.ComponentModel.LicenseUsageMode.Runtime, ((System.ComponentModel.LicenseContext)Entry.Target(context)).UsageMode);
        // The saved key is stored on that context for the given type and read back from it before
        // the context is destroyed.
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dSetSavedLicenseKey>(Entry.Setup->p_SetSavedLicenseKey)(
            context, LabVIEWHost.Assembly(typeof(Sample)), LabVIEWHost.Text(typeof(Sample).FullName), Entry.NewBstr("saved key"), &errStr));
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dGetSavedLicenseKey>(Entry.Setup->p_GetSavedLicenseKey)(
            context, LabVIEWHost.Assembly(typeof(Sample)), LabVIEWHost.Text(typeof(Sample).FullName), &key, &errStr));
        Assert.Equal("saved key", Entry.Bstr(key));
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dDestroyLicenseContext>(Entry.Setup->p_DestroyLicenseContext)(context, &errStr));
    }

    [Fact]
    public void TypeInfoOfAnObjectListsEnumItemsAndIsReleased()
    {
        LStr** errStr = null;
        LVTypeInfo info;
        // Level.Low's id yields its type's full name, assembly short name and file location as
        // ANSI strings, plus enum info.
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dGetTypeInfoForObject>(Entry.Setup->p_GetTypeInfoForObject)(Entry.Id(Level.Low), &info, &errStr));
        Assert.Equal(typeof(Level).FullName, Entry.Ansi(info.fullyQualifiedName));
        Assert.Equal(typeof(Level).Assembly.GetName().Name, Entry.Ansi(info.shortAsmName));
        Assert.Equal(typeof(Level).Assembly.Location, Entry.Ansi(info.fileLocation));
        LVEnumInfo* enums = (LVEnumInfo*)info.enums;
        // Level has two members and a signed underlying type; the item at index 1 is Low, with
        // value -1.
        Assert.Equal(DNObjUtils.kTrue, enums->isSigned);
        Assert.Equal(2, enums->numItems);
        Assert.Equal("Low", Entry.Ansi(enums->pItems[1].name));
        Assert.Equal(-1, enums->pItems[1].value);
        // FreeLVTypeInfo releases the strings and the enum info and sets those fields back to
        // null.
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dFreeLVTypeInfo>(Entry.Setup->p_FreeLVTypeInfo)(&info));
        Assert.True(info.fullyQualifiedName == null && info.fileLocation == null && info.enums == IntPtr.Zero);

        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dGetTypeInfoForObject>(Entry.Setup->p_GetTypeInfoForObject)(Entry.Id(Colour.Blue), &info, &errStr));
        // Colour is unsigned, and its item at index 2 has value 200, the same number ConvertTests
        // turns into Colour.Blue.
        Assert.Equal(DNObjUtils.kFalse, ((LVEnumInfo*)info.enums)->isSigned);
        Assert.Equal(200, ((LVEnumInfo*)info.enums)->pItems[2].value);
    }

    [Fact]
    public void IUnknownLeadsBackToTheObject()
    {
        LStr** errStr = null;
        IUnknown* unknown = null;
        int back = 0;
        Sample sample = new Sample();
        // The IUnknown obtained for the object must convert back to a new id that resolves to the
        // very same instance.
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dGetIUnknownForObject>(Entry.Setup->p_GetIUnknownForObject)(Entry.Id(sample), &unknown, &errStr));
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dGetObjectForIUnknown>(Entry.Setup->p_GetObjectForIUnknown)(unknown, &back, &errStr));
        Assert.Same(sample, Entry.Target(back));
    }

    [Fact]
    public void DownCastIsCheckedAgainstTheObjectsType()
    {
        var downCast = LabVIEWHost.Entry<CrossDomainServer.dIsDownCastOK>(Entry.Setup->p_IsDownCastOK);
        LStr** errStr = null;
        int isOK = -1;
        object builder = new StringBuilder();
        // The check is against the object's run-time type: its own type StringBuilder passes and
        // String fails.
        Assert.Equal(0, downCast(Entry.Id(builder), LabVIEWHost.Assembly(typeof(StringBuilder)), LabVIEWHost.Text("System.Text.StringBuilder"), &isOK, &errStr));
        Assert.Equal(DNObjUtils.kTrue, isOK);
        Assert.Equal(0, downCast(Entry.Id(builder), LabVIEWHost.Assembly(typeof(string)), LabVIEWHost.Text("System.String"), &isOK, &errStr));
        Assert.Equal(DNObjUtils.kFalse, isOK);
    }

    [Fact]
    public void CloseInstanceFreesTheObjectId()
    {
        var close = LabVIEWHost.Entry<CrossDomainServer.dCloseInstance>(Entry.Setup->p_CloseInstance);
        WeakReference weak;
        // HeldObject is not inlined, so once it returns no local here holds the Sample and only
        // the id could keep it alive.
        int id = HeldObject(out weak);
        // Closing the id releases the object; closing id 0 is also accepted, with status 0.
        Assert.Equal(0, close(id, 0));
        Assert.Equal(0, close(0, 0));
        GC.Collect();
        GC.WaitForPendingFinalizers();
        Assert.False(weak.IsAlive);
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private static int HeldObject(out WeakReference weak)
    {
        Sample sample = new Sample();
        weak = new WeakReference(sample);
        return Entry.Id(sample);
    }
}
