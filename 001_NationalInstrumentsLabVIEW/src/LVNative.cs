/*
 * The native structures that LabVIEW and this assembly hand each other by pointer. Every pointer
 * is a real pointer of the machine's size. Strings named char* are null-terminated UTF-16 from
 * DNObjUtils.ToUnicodeString; those named sbyte* are ANSI from DNObjUtils.ToAnsiString. Lists
 * hold a count and a pointer to their entries, allocated with DNObjUtils.Malloc/Calloc.
 */
using System;

namespace NationalInstruments.LabVIEW
{
    // What LabVIEW hands to CrossDomainServer.Initialize; Initialize writes the p_ entry points.
    public unsafe struct LVAppDomainSetup
    {
        public int firstInit;
        public LVAssembly** resolveAssemblies;
        public uint resolveAssemblyCount;
        public void* p_GetCLRVersion;
        public void* p_FreeCLRVersion;
        public void* p_ListAssembliesInGAC;
        public void* p_ListAllLoadedAssemblies;
        public void* p_GetReferencedAssemblies;
        public void* p_FreeAssemblyList;
        public void* p_FreeAssemblyInfoForDisplayList;
        public void* p_DiscoverAssembly;
        public void* p_FreeAssembly;
        public void* p_LookupAssemblyName;
        public void* p_GetClassInfo;
        public void* p_FreeLVClassInfo;
        public void* p_ListClassesInAssembly;
        public void* p_FreeNamespaceArray;
        public void* p_ListMethodsInClass;
        public void* p_FreeLVMethList;
        public void* p_ListPropsInClass;
        public void* p_FreeLVPropList;
        public void* p_ListEventsInClass;
        public void* p_FreeLVEventList;
        public void* p_ClassInheritsFrom;
        public void* p_GetIconForType;
        public void* p_GetRuntimeLicenseKey;
        public void* p_SetRuntimeLicenseKey;
        public void* p_CreateInstanceInDomain;
        public void* p_CreateInstanceInDomainNew;
        public void* p_PropNodeSetGet;
        public void* p_InvokeMethod;
        public void* p_RegisterEvent;
        public void* p_GetTypeInfoForObject;
        public void* p_FreeLVTypeInfo;
        public void* p_GetIUnknownForObject;
        public void* p_GetObjectForIUnknown;
        public void* p_ConvertToDNType;
        public void* p_ConvertToLVType;
        public void* p_IsDownCastOK;
        public void* p_CloseInstance;
        public void* p_CreateLicenseContext;
        public void* p_DestroyLicenseContext;
        public void* p_GetSavedLicenseKey;
        public void* p_SetSavedLicenseKey;
        public void* p_SetAssemblyResolvePaths;
    }

    public unsafe struct LVAssembly
    {
        public char* pAssemblyName;
        public char* pAssemblyPath;
    }

    public unsafe struct LVAssemblyList
    {
        public int count;
        public LVAssembly* pAssemblies;
    }

    public unsafe struct LVAssemblyInfoForDisplay
    {
        public char* pAssemblyName;
        public char* pAssemblyVersion;
        public char* pAssemblyPath;
        public char* pAssemblyCodeBase;
        public char* pAssemblyPublicKey;
        public char* pAssemblyCultureInfo;
    }

    public unsafe struct LVAssemblyInfoForDisplayList
    {
        public int count;
        public LVAssemblyInfoForDisplay* pAssemblies;
    }

    // The assembly that DNListClassesInAssembly reads, and the namespaces it returns.
    public unsafe struct LVAssemblyInfo
    {
        public char* asmName;
        public char* asmPath;
        public int numNamespaces;
        public LVNamespaceInfo* pNamespaces;
    }

    public unsafe struct LVNamespaceInfo
    {
        public char* pNamespaceName;
        public int numClasses;
        public LVClassInfo* pClasses;
    }

    public unsafe struct LVClassInfo
    {
        public char* pClassName;
        public int iClassFlags;
        public LVTypeInfo classTypeInfo;
    }

    public unsafe struct LVMethList
    {
        public int iMethLStIndex;
        public void* pMepList; // LVMethod*[iMethLStIndex]
    }

    public unsafe struct LVMethod
    {
        public char* pMethName;
        public int iMethFlags;
        public LVTypeInfo returnTypeInfo;
        public int numParams;
        public LVParamInfo** pParams;
    }

    public unsafe struct LVParamInfo
    {
        public char* pParamName;
        public int iParamFlags;
        public LVTypeInfo paramTypeInfo;
    }

    public unsafe struct LVPropList
    {
        public int count;
        public LVPropInfo* pProps;
    }

    public unsafe struct LVPropInfo
    {
        public char* pPropName;
        public int iPropFlags;
        public LVTypeInfo propTypeInfo;
    }

    public unsafe struct LVEventList
    {
        public int count;
        public LVEventInfo* pEvents;
    }

    public unsafe struct LVEventInfo
    {
        public char* pEventName;
        public int iEventFlags;
        public LVTypeInfo handlerTypeInfo;
    }

    public unsafe struct LVTypeInfo
    {
        public sbyte* fullyQualifiedName;
        public sbyte* shortAsmName;
        public sbyte* version;
        public sbyte* publicKeyToken;
        public sbyte* culture;
        public sbyte* fileLocation;
        public IntPtr enums; // LVEnumInfo*, or zero when the type is not an enum
    }

    public unsafe struct LVEnumInfo
    {
        public int numItems;
        public int isSigned;
        public LVEnumItem* pItems;
    }

    public unsafe struct LVEnumItem
    {
        public sbyte* name;
        public long value; // an unsigned value keeps its bits
    }

    // LabVIEW's counted string; a string handle is LStr**.
    public unsafe struct LStr
    {
        public int cnt;
        public fixed byte str[1];
    }

    public unsafe struct SubStringRec
    {
        public sbyte* pStr;
        public int len;
    }

    // Type descriptor handed beside each datum: a LabVIEW type code and, for an array, its
    // number of dimensions and element descriptor.
    public unsafe struct IlvTypeDescriptor
    {
        public int typeCode;
        public int numDims;
        public IlvTypeDescriptor* elementType;
    }

    public struct PathRef { }
    public struct HICON__ { }
    public struct IUnknown { }
}
