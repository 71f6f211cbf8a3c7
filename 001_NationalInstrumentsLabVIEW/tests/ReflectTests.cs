// Listing assemblies, namespaces, classes, methods, properties and events.
using System;
using System.Collections.Generic;
using System.Linq;
using LabVIEWTests.Samples;
using NationalInstruments.LabVIEW;
using Xunit;

/// <summary>
/// Every test follows one pattern: fetch a function from Entry.Setup through LabVIEWHost.Entry,
/// call it with the address of a native pointer, expect 0, read the native structures through raw
/// pointers (hence unsafe), and release them with the matching free entry point.
/// </summary>
public unsafe class ReflectTests
{
    /// <summary>
    /// Each name is copied into a managed string, so the returned strings stay usable after the
    /// caller frees the list.
    /// </summary>
    private static List<string> Names(LVAssemblyList* list)
    {
        List<string> names = new List<string>();
        // Only the first list->count entries of pAssemblies are read.
        for (int i = 0; i < list->count; i++)
        {
            names.Add(new string(list->pAssemblies[i].pAssemblyName));
        }
        return names;
    }

    [Fact]
    public void GacListsTheRuntimesSharedAssemblies()
    {
        LVAssemblyList* list = null;
        // Passing &list lets the entry point store the address of the list it allocates.
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dListAssembliesInGAC>(Entry.Setup->p_ListAssembliesInGAC)(&list));
        // The test compares against the full name of the runtime's System.Xml assembly, so the GAC
        // listing must report full names.
        Assert.Contains(typeof(System.Xml.XmlDocument).Assembly.FullName, Names(list));
        // The free call takes the pointer's address, which lets it set the caller's pointer to
        // null, as the next assertion checks.
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dFreeAssemblyList>(Entry.Setup->p_FreeAssemblyList)(&list));
        Assert.True(list == null);
    }

    [Fact]
    public void LoadedAssembliesAreListedForDisplay()
    {
        LVAssemblyInfoForDisplayList* list = null;
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dListAllLoadedAssemblies>(Entry.Setup->p_ListAllLoadedAssemblies)(&list));
        List<string> names = new List<string>();
        for (int i = 0; i < list->count; i++)
        {
            // Names are added in list order, so an index into names also indexes pAssemblies
            // below.
            names.Add(new string(list->pAssemblies[i].pAssemblyName));
        }
        Assert.Contains("NationalInstruments.LabVIEW", names);
        // IndexOf finds the entry for the library's own assembly, and its path must equal the
        // location the runtime loaded it from.
        Assert.Equal(typeof(CrossDomainServer).Assembly.Location, new string(list->pAssemblies[names.IndexOf("NationalInstruments.LabVIEW")].pAssemblyPath));
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dFreeAssemblyInfoForDisplayList>(Entry.Setup->p_FreeAssemblyInfoForDisplayList)(&list));
        Assert.True(list == null);
    }

    [Fact]
    public void ReferencedAssembliesAreListed()
    {
        LVAssemblyList* list = null;
        // LabVIEWHost.Assembly describes the test assembly that holds Sample, so the result must
        // include the library that assembly references.
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dGetReferencedAssemblies>(Entry.Setup->p_GetReferencedAssemblies)(LabVIEWHost.Assembly(typeof(Sample)), &list));
        Assert.Contains(typeof(CrossDomainServer).Assembly.FullName, Names(list));
        // Unlike the other tests, this one does not assert the result of the free call.
        LabVIEWHost.Entry<CrossDomainServer.dFreeAssemblyList>(Entry.Setup->p_FreeAssemblyList)(&list);
    }

    /// <summary>
    /// The entry point fills the info passed by address with namespaces, each holding classes;
    /// flags filters which classes appear. Dictionary.Add throws on a repeated name, so a class
    /// listed twice fails the calling test.
    /// </summary>
    private static Dictionary<string, int> Classes(int flags)
    {
        LVAssemblyInfo info = new LVAssemblyInfo();
        // The assembly is identified by both full name and file path.
        info.asmName = LabVIEWHost.Text(typeof(Sample).Assembly.FullName);
        info.asmPath = LabVIEWHost.Text(typeof(Sample).Assembly.Location);
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dListClassesInAssembly>(Entry.Setup->p_ListClassesInAssembly)(&info, flags));
        Dictionary<string, int> classes = new Dictionary<string, int>();
        List<string> namespaces = new List<string>();
        for (int n = 0; n < info.numNamespaces; n++)
        {
            namespaces.Add(new string(info.pNamespaces[n].pNamespaceName));
            for (int c = 0; c < info.pNamespaces[n].numClasses; c++)
            {
                classes.Add(new string(info.pNamespaces[n].pClasses[c].pClassName), info.pNamespaces[n].pClasses[c].iClassFlags);
            }
        }
        // Namespaces must already come back in current-culture order; a reordered copy is compared
        // with the original.
        Assert.Equal(namespaces.OrderBy(n => n, StringComparer.CurrentCulture), namespaces);
        // The free call gets the address of the pNamespaces field, so it can null that field, as
        // the next assertion checks.
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dFreeNamespaceArray>(Entry.Setup->p_FreeNamespaceArray)(&info.pNamespaces, info.numNamespaces));
        Assert.True(info.pNamespaces == null);
        return classes;
    }

    [Fact]
    public void NamespacesAndClassesCarryTheirFlags()
    {
        // A flags value of 0 applies no filter, so every listed class appears with its own flags.
        Dictionary<string, int> classes = Classes(0);
        Assert.Equal(DNReflect.kClassCreatable, classes["LabVIEWTests.Samples.Sample"]);
        Assert.Equal(DNReflect.kClassCreatable | DNReflect.kClassValueType, classes["LabVIEWTests.Samples.Point"]);
        Assert.Equal(DNReflect.kClassCreatable | DNReflect.kClassValueType | DNReflect.kClassEnum, classes["LabVIEWTests.Samples.Colour"]);
        Assert.Equal(DNReflect.kClassAbstract, classes["LabVIEWTests.Samples.Shape"]);
        Assert.Equal(DNReflect.kClassInterface, classes["LabVIEWTests.Samples.IShape"]);
        // A nested class is named with a plus sign between outer and inner name.
        Assert.Contains("LabVIEWTests.Samples.Sample+Inner", classes.Keys);
        // The generic Box<T> is left out of the listing.
        Assert.DoesNotContain(classes.Keys, name => name.Contains("Box"));
        // ReflectTests has no namespace but is still listed, because it lives in the same assembly
        // as the samples.
        Assert.Contains("ReflectTests", classes.Keys);
    }

    [Fact]
    public void FlagsKeepOnlyTheClassesThatHaveThemAll()
    {
        // The filter keeps only classes whose flags include every requested bit, so Point, a value
        // type but not an enum, drops out.
        Dictionary<string, int> classes = Classes(DNReflect.kClassValueType | DNReflect.kClassEnum);
        // The keys are sorted first because the comparison needs a fixed order.
        Assert.Equal(new[] { "LabVIEWTests.Samples.Colour", "LabVIEWTests.Samples.Level" }, classes.Keys.OrderBy(k => k));
    }

    [Fact]
    public void ClassInfoDescribesTheTypeAndAnUnknownTypeIsAnError()
    {
        var getClassInfo = LabVIEWHost.Entry<CrossDomainServer.dGetClassInfo>(Entry.Setup->p_GetClassInfo);
        LVClassInfo info;
        // The entry point fills a stack-allocated struct rather than allocating a new one.
        Assert.Equal(0, getClassInfo(LabVIEWHost.Assembly(typeof(Point)), LabVIEWHost.Text(typeof(Point).FullName), &info));
        Assert.Equal(typeof(Point).FullName, new string(info.pClassName));
        Assert.Equal(DNReflect.kClassCreatable | DNReflect.kClassValueType, info.iClassFlags);
        // The type name inside classTypeInfo is read with Entry.Ansi, not as a wide string.
        Assert.Equal(typeof(Point).FullName, Entry.Ansi(info.classTypeInfo.fullyQualifiedName));
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dFreeLVClassInfo>(Entry.Setup->p_FreeLVClassInfo)(&info));
        // Freeing sets both the class name and the type name pointers to null.
        Assert.True(info.pClassName == null && info.classTypeInfo.fullyQualifiedName == null);
        // An unknown type name returns kDNTypeNotFoundErr.
        Assert.Equal(DNError.kDNTypeNotFoundErr, getClassInfo(LabVIEWHost.Assembly(typeof(Point)), LabVIEWHost.Text("LabVIEWTests.Samples.Missing"), &info));
    }

    /// <summary>
    /// A true value for methods lists methods, a false value lists constructors. Overloads are
    /// grouped under one name. The stored pointers point into the returned list, so the caller must
    /// keep using them only until Free.
    /// </summary>
    private static Dictionary<string, List<IntPtr>> Methods(Type type, bool methods, out LVMethList* list)
    {
        LVMethList* listed = null;
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dListMethodsInClass>(Entry.Setup->p_ListMethodsInClass)(LabVIEWHost.Assembly(type), LabVIEWHost.Text(type.FullName), &listed, methods ? 1 : 0));
        list = listed;
        Dictionary<string, List<IntPtr>> byName = new Dictionary<string, List<IntPtr>>();
        // iMethLStIndex is the entry count, and pMepList is an array of pointers to methods, not
        // an array of structs.
        for (int i = 0; i < list->iMethLStIndex; i++)
        {
            LVMethod* method = ((LVMethod**)list->pMepList)[i];
            string name = new string(method->pMethName);
            if (!byName.ContainsKey(name))
            {
                byName[name] = new List<IntPtr>();
            }
            byName[name].Add((IntPtr)method);
        }
        return byName;
    }

    /// <summary>
    /// The list itself is passed, not its address, so the caller's pointer is left unchanged.
    /// </summary>
    private static void Free(LVMethList* list)
    {
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dFreeLVMethList>(Entry.Setup->p_FreeLVMethList)(list));
    }

    [Fact]
    public void MethodsCarryStaticFlagReturnTypeParametersAndIndexers()
    {
        LVMethList* list;
        Dictionary<string, List<IntPtr>> methods = Methods(typeof(Sample), true, out list);
        LVMethod* add = (LVMethod*)methods["Add"][0];
        // An instance method carries flag 0, while the static Twice below carries 8.
        Assert.Equal(0, add->iMethFlags);
        Assert.Equal("System.Int32", Entry.Ansi(add->returnTypeInfo.fullyQualifiedName));
        Assert.Equal(2, add->numParams);
        Assert.Equal("a", new string(add->pParams[0]->pParamName));
        Assert.Equal(8, ((LVMethod*)methods["Twice"][0])->iMethFlags);
        LVMethod* split = (LVMethod*)methods["Split"][0];
        // The parameter flags of Split are 1 for its plain value, 2 for its out and 3 for its ref
        // parameter.
        Assert.Equal(1, split->pParams[0]->iParamFlags);
        Assert.Equal(2, split->pParams[1]->iParamFlags);
        Assert.Equal(3, split->pParams[2]->iParamFlags);
        // The by-reference parameter still reports its element type, System.Int32.
        Assert.Equal("System.Int32", Entry.Ansi(split->pParams[1]->paramTypeInfo.fullyQualifiedName));
        // The indexer's getter counts as a method, but accessors of ordinary properties and events
        // do not.
        Assert.Contains("get_Item", methods.Keys);
        Assert.DoesNotContain("get_Value", methods.Keys);
        Assert.DoesNotContain("add_Changed", methods.Keys);
        Free(list);
    }

    [Fact]
    public void ConstructorsOfAValueTypeBeginWithItsDefault()
    {
        LVMethList* list;
        // Both of Sample's constructors are listed under the class's short name.
        Assert.Equal(2, Methods(typeof(Sample), false, out list)["Sample"].Count);
        Free(list);
        // Point declares no constructor, yet one parameterless constructor is listed, and its
        // return type is Point itself.
        LVMethod* only = (LVMethod*)Methods(typeof(Point), false, out list)["Point"].Single();
        Assert.Equal(0, only->numParams);
        Assert.Equal(typeof(Point).FullName, Entry.Ansi(only->returnTypeInfo.fullyQualifiedName));
        Free(list);
        LVMethList* none = null;
        // For listing members, an unknown name returns kDNTypeNotAClassErr rather than
        // kDNTypeNotFoundErr, and nothing is allocated.
        Assert.Equal(DNError.kDNTypeNotAClassErr, LabVIEWHost.Entry<CrossDomainServer.dListMethodsInClass>(Entry.Setup->p_ListMethodsInClass)(
            LabVIEWHost.Assembly(typeof(Point)), LabVIEWHost.Text("LabVIEWTests.Samples.Missing"), &none, 1));
        Assert.True(none == null);
    }

    [Fact]
    public void PropertiesWithoutIndexAndFieldsAreListed()
    {
        LVPropList* list = null;
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dListPropsInClass>(Entry.Setup->p_ListPropsInClass)(LabVIEWHost.Assembly(typeof(Sample)), LabVIEWHost.Text(typeof(Sample).FullName), &list));
        Dictionary<string, int> flags = new Dictionary<string, int>();
        for (int i = 0; i < list->count; i++)
        {
            // Assigning by key, not with Add, means a repeated name keeps only its last flags.
            flags[new string(list->pProps[i].pPropName)] = list->pProps[i].iPropFlags;
        }
        Assert.Equal(DNReflect.kMemberReadable | DNReflect.kMemberWritable, flags["Value"]);
        Assert.Equal(DNReflect.kMemberReadable | DNReflect.kMemberWritable | DNReflect.kMemberStatic, flags["Name"]);
        // Public fields are listed among properties, marked with kMemberField.
        Assert.Equal(DNReflect.kMemberReadable | DNReflect.kMemberWritable | DNReflect.kMemberField, flags["Field"]);
        // The indexer Item is excluded, since it needs an index.
        Assert.DoesNotContain("Item", flags.Keys);
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dFreeLVPropList>(Entry.Setup->p_FreeLVPropList)(list));
    }

    [Fact]
    public void InterfaceListsThePropertiesAndEventsOfTheInterfacesItExtends()
    {
        LVPropList* props = null;
        LVEventList* events = null;
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dListPropsInClass>(Entry.Setup->p_ListPropsInClass)(LabVIEWHost.Assembly(typeof(IDigger)), LabVIEWHost.Text(typeof(IDigger).FullName), &props));
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dListEventsInClass>(Entry.Setup->p_ListEventsInClass)(LabVIEWHost.Assembly(typeof(IDigger)), LabVIEWHost.Text(typeof(IDigger).FullName), &events));
        // IDigger declares no property itself, so the one property comes from IWalker.
        Assert.Equal(1, props->count);
        Assert.Equal("Speed", new string(props->pProps[0].pPropName));
        Assert.Equal(2, events->count);
        // The interface's own event comes first, followed by the event it inherits.
        Assert.Equal("Dug", new string(events->pEvents[0].pEventName));
        Assert.Equal("Stopped", new string(events->pEvents[1].pEventName));
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dFreeLVPropList>(Entry.Setup->p_FreeLVPropList)(props));
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dFreeLVEventList>(Entry.Setup->p_FreeLVEventList)(events));
    }

    [Fact]
    public void EventsAreListedWithTheirHandlerType()
    {
        LVEventList* list = null;
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dListEventsInClass>(Entry.Setup->p_ListEventsInClass)(LabVIEWHost.Assembly(typeof(Sample)), LabVIEWHost.Text(typeof(Sample).FullName), &list));
        Assert.Equal(2, list->count);
        Assert.Equal("Changed", new string(list->pEvents[0].pEventName));
        // Changed is an instance event with flags 0, while the second event, StaticChanged,
        // carries kMemberStatic.
        Assert.Equal(0, list->pEvents[0].iEventFlags);
        Assert.Equal(DNReflect.kMemberStatic, list->pEvents[1].iEventFlags);
        Assert.Equal("System.EventHandler", Entry.Ansi(list->pEvents[0].handlerTypeInfo.fullyQualifiedName));
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dFreeLVEventList>(Entry.Setup->p_FreeLVEventList)(list));
    }
}
