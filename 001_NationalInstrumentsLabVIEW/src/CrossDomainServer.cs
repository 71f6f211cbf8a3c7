/*
 * Hosts one application domain's server object, whose private DN* methods are wrapped in delegates
 * and handed to the native caller as function pointers. Through them the caller can reflect over
 * assemblies and types, create and invoke objects, convert data, register events and manage
 * license keys. Initialize runs once per domain: it records the singleton, builds the assembly and
 * type caches, hooks assembly resolution, may register an IPC remoting channel, and then writes
 * each entry point's native pointer into the caller's setup structure. Most entry points catch
 * exceptions and return an integer DNError status, and many also return error text through an LStr
 * out parameter. Assemblies and types are resolved through GetAssembly and GetType, which load on
 * first use and then answer from lock-guarded Hashtables. Objects cross the boundary as integer
 * ObjectId handles, and lists or strings built here are released through matching Free entry
 * points.
 */
namespace NationalInstruments.LabVIEW
{
using System;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Ipc;
using System.Threading;
using System.Security.Permissions;
using System.Security.Principal;
using System.Runtime.InteropServices;
using System.Collections;
using System.IO;
using System.Reflection;
using System.Text;
using System.ComponentModel;
using System.Resources;
using System.Diagnostics;
using System.Windows.Forms;
using System.Drawing;
using System.Windows;

    public unsafe partial class CrossDomainServer: MarshalByRefObject
    {
        /// <summary>
        /// Static, so each application domain has its own copy. Initialize sets it and throws if it
        /// is already set, so Instance stays null until the first successful call in a domain.
        /// </summary>
        private static CrossDomainServer m_instance = null;

        // appDomain Id
        private int m_appDomain;

        // Dot Net runtime handle
        private DNRuntime m_runtime;

        // Hashtables to track assemblies and types
        private Hashtable m_AssemblyHandles; // Contains loaded assemblies
        /// <summary>
        /// Keys are the strings built by GetAssembly (the assembly name alone) and by GetType
        /// (assembly name followed directly by type name). Both tables are written and read only
        /// inside the Add, LookUp and Retrieve methods while holding m_objLock.
        /// </summary>
        private Hashtable m_Types; // Contains types

        // Communication channel
        private object m_channel;

        // Lock object
        object m_objLock;

        // Delegates kept alive while native code holds their function pointers
        private dGetCLRVersion m_dGetCLRVersion;
        /// <summary>
        /// Each field is assigned in Initialize just before its pointer is taken. Replacing or
        /// clearing one of these fields afterwards would leave the pointer the native side holds
        /// without a live delegate behind it.
        /// </summary>
        private dFreeCLRVersion m_dFreeCLRVersion;
        private dListAssembliesInGAC m_dListAssembliesInGAC;
        private dListAllLoadedAssemblies m_dListAllLoadedAssemblies;
        private dGetReferencedAssemblies m_dGetReferencedAssemblies;
        private dFreeAssemblyList m_dFreeAssemblyList;
        private dFreeAssemblyInfoForDisplayList m_dFreeAssemblyInfoForDisplayList;
        private dDiscoverAssembly m_dDiscoverAssembly;
        private dFreeAssembly m_dFreeAssembly;
        private dLookupAssemblyName m_dLookupAssemblyName;
        private dListClassesInAssembly m_dListClassesInAssembly;
        private dFreeNamespaceArray m_dFreeNamespaceArray;
        private dGetClassInfo m_dGetClassInfo;
        private dFreeLVClassInfo m_dFreeLVClassInfo;
        private dListMethodsInClass m_dListMethodsInClass;
        private dFreeLVMethList m_dFreeLVMethList;
        private dListPropsInClass m_dListPropsInClass;
        private dFreeLVPropList m_dFreeLVPropList;
        private dListEventsInClass m_dListEventsInClass;
        private dFreeLVEventList m_dFreeLVEventList;
        private dClassInheritsFrom m_dClassInheritsFrom;
        private dGetIconForType m_dGetIconForType;
        private dGetRuntimeLicenseKey m_dGetRuntimeLicenseKey;
        private dSetRuntimeLicenseKey m_dSetRuntimeLicenseKey;
        private dCreateInstanceInDomain m_dCreateInstanceInDomain;
        private dCreateInstanceInDomainNew m_dCreateInstanceInDomainNew;
        private dInvokeMethod m_dInvokeMethod;
        private dPropNodeSetGet m_dPropNodeSetGet;
        private dRegisterEvent m_dRegisterEvent;
        private dGetTypeInfoForObject m_dGetTypeInfoForObject;
        private dFreeLVTypeInfo m_dFreeLVTypeInfo;
        private dGetIUnknownForObject m_dGetIUnknownForObject;
        private dGetObjectForIUnknown m_dGetObjectForIUnknown;
        private dConvertToDNType m_dConvertToDNType;
        private dConvertToLVType m_dConvertToLVType;
        private dIsDownCastOK m_dIsDownCastOK;
        private dCloseInstance m_dCloseInstance;
        private dCreateLicenseContext m_dCreateLicenseContext;
        private dDestroyLicenseContext m_dDestroyLicenseContext;
        private dGetSavedLicenseKey m_dGetSavedLicenseKey;
        private dSetSavedLicenseKey m_dSetSavedLicenseKey;
        private dSetAssemblyResolvePaths m_dSetAssemblyResolvePaths;

        #region CrossDomainServer handles to Cross Domain Client delegates

        /// <summary>
        /// Each signature returns an int status (kNoError on success) and takes raw pointers. char*
        /// arguments are read with new string(char*), so they must be null-terminated UTF-16 text,
        /// and a null pointer becomes an empty string.
        /// </summary>
        public unsafe delegate int dGetCLRVersion(		char** CLRVersion);
        public unsafe delegate int dFreeCLRVersion(	char** CLRVersion);

        /// <summary>
        /// List results come back through a pointer to a pointer, so the callee can store a newly
        /// built list and, on failure, free it and clear the caller's slot before returning.
        /// </summary>
        public unsafe delegate int dListAssembliesInGAC( LVAssemblyList** ppAssemblyList);
        public unsafe delegate int dListAllLoadedAssemblies( LVAssemblyInfoForDisplayList** ppAssemList);
        public unsafe delegate int dGetReferencedAssemblies( LVAssembly* assembly, LVAssemblyList** ppAssemblyList);
        public unsafe delegate int dFreeAssemblyList( LVAssemblyList** ppAssemblyList);
        public unsafe delegate int dFreeAssemblyInfoForDisplayList( LVAssemblyInfoForDisplayList** ppAssemblyList);


        public unsafe delegate int dDiscoverAssembly(  LVAssembly* lvAssemblyIn, LVAssembly* lvAssemblyOut,  int* pIsDifferentAssembly);
        public unsafe delegate int dFreeAssembly(   LVAssembly* pAssembly);
        /// <summary>
        /// Signatures ending in LStr*** errStrOut can also return error text, filled by
        /// DNError.ExtractErrorMsg when an exception was caught.
        /// </summary>
        public unsafe delegate int dLookupAssemblyName(			char* absolutePath,  char** pBstr,  LStr ***errStrOut);

        public unsafe delegate int dListClassesInAssembly(   LVAssemblyInfo* pAsmInfo, int flags);
        public unsafe delegate int dFreeNamespaceArray(   LVNamespaceInfo** ppNameSpaceArray, int numElems);
        public unsafe delegate int dGetClassInfo(   LVAssembly* pAsmInfo,  char* typeName,  LVClassInfo* pClassInfo);
        public unsafe delegate int dFreeLVClassInfo(   LVClassInfo* pClassInfo);
        public unsafe delegate int dListMethodsInClass(  LVAssembly* lvAssembly,  char* typeName,  LVMethList** ppMethodList, int bLoadMeths);
        public unsafe delegate int dFreeLVMethList(			LVMethList* pMethodList);
        public unsafe delegate int dListPropsInClass(   LVAssembly* lvAssembly,  char* typeName,  LVPropList** ppPropList);
        public unsafe delegate int dFreeLVPropList(		LVPropList* pPropList);
        public unsafe delegate int dListEventsInClass(   LVAssembly* lvAssembly,  char* typeName,  LVEventList** ppEventList);
        public unsafe delegate int dFreeLVEventList(		LVEventList* pEventList);
        public unsafe delegate int dClassInheritsFrom(			LVAssembly* childAssembly,  char* childTypeName,  LVAssembly* parentAssembly,  char* parentTypeName,  int* retval);
        public unsafe delegate int dGetIconForType(			LVAssembly* lvAssembly,  char* typeName,  HICON__** phIcon,  LStr ***errStrOut);
        public unsafe delegate int dGetRuntimeLicenseKey(  LVAssembly* lvAssembly,  char* typeName,  char** pbstrLicenseKey, LStr ***errStrOut);
        public unsafe delegate int dSetRuntimeLicenseKey(  LVAssembly* lvAssembly,  char* typeName,	 char* bstrLicenseKey,  LStr ***errStrOut);
        public unsafe delegate int dCreateInstanceInDomain(  int isDesigntime,  LVAssembly* lvAssembly,  char* typeName,  int numParams,  int* paramFlagArray, int* paramDataArray, int* pInstance, int licenseContext, LStr ***errStrOut);
        /// <summary>
        /// wcharArr and tdrArr are parallel arrays of strings and type descriptors. DNInvokeMethod
        /// and DNPropNodeSetGet show how the string entries are grouped into type-name,
        /// assembly-name and assembly-path triples.
        /// </summary>
        public unsafe delegate int dCreateInstanceInDomainNew(  int isDesigntime,  int numParams,  int* paramFlagArray, int* classInstance, int licenseContext,  byte** LVData,  char** wcharArr,  IlvTypeDescriptor** tdrArr,  LStr ***errStrOut);
        public unsafe delegate int dInvokeMethod(  int invokeType,  int objectId,  char* methodName,  int numParams,  int* paramFlagArray,  byte** LVData,  int nProps,  char** propArr,  int* isField,  char** wcharArr,  IlvTypeDescriptor** tdrArr,  LStr ***errStrOut);
        public unsafe delegate int dPropNodeSetGet(  int objectId,  int invokeType,  byte** LVData,  int* isRead,  int* isFieldArr, int numProplists,  int* listCount,  char** wcharArr,  IlvTypeDescriptor** tdrArr,  LStr ***errStrOut);
        public unsafe delegate int dRegisterEvent(  int bReg,  			LVAssembly* lvAssembly,  			char* typeName,  int objectId,  uint eType,  uint eFlags,  char* szEventName, void* vepp, void* cookie, void* userParam,  LStr ***errStrOut);
        public unsafe delegate int dGetTypeInfoForObject(  int objectId,  LVTypeInfo* pTypeInfo, LStr ***errStrOut);
        public unsafe delegate int dFreeLVTypeInfo(			LVTypeInfo* pTypeInfo);
        public unsafe delegate int dGetIUnknownForObject(  int objectId,  IUnknown** ppIUnknown, LStr ***errStrOut);
        public unsafe delegate int dGetObjectForIUnknown(   IUnknown* pIUnknown,  int* pObjectId, LStr ***errStrOut);
        public unsafe delegate int dConvertToDNType(  void* pLvData,   IlvTypeDescriptor* td,  LVAssembly* lvAssembly,  char* typeName,  int* pDNData, LStr ***errStrOut);
        public unsafe delegate int dConvertToLVType(  int* pDNDataObject,   void* pLvData,  IlvTypeDescriptor* td,  int bFreeData, LStr ***errStrOut);
        public unsafe delegate int dIsDownCastOK(  int objectId,  LVAssembly* lvAssembly, char* typeName, int* isOK, LStr ***errStrOut);
        /// <summary>
        /// Has no error-text parameter, so DNCloseInstance can report only a status code.
        /// </summary>
        public unsafe delegate int dCloseInstance( int instance, int removeObjFromSyncInvokeTable);
        public unsafe delegate int dCreateLicenseContext( int *licenseContext, int usageMode, LStr ***errStrOut);
        public unsafe delegate int dDestroyLicenseContext( int licenseContext, LStr ***errStrOut);
        public unsafe delegate int dGetSavedLicenseKey( int licenseContext, LVAssembly* lvAssembly, char* typeName, char** bstrLicenseKey, LStr ***errStrOut);
        public unsafe delegate int dSetSavedLicenseKey( int licenseContext,  LVAssembly* lvAssembly, char* typeName, char* bstrLicenseKey, LStr ***errStrOut);
        /// <summary>
        /// Takes an array of assembly descriptors and its element count. Initialize also calls the
        /// implementation directly on the first initialization, before the pointer is exported.
        /// </summary>
        public unsafe delegate int dSetAssemblyResolvePaths( LVAssembly** lvAssemblyArray, uint size);
        #endregion

        //
        // Constructor
        //
        public CrossDomainServer()
        {
            // Only the id and runtime fields are reset here. The caches, the lock and Instance
            // stay unset until Initialize runs, and the cache methods cannot work before then
            // because Monitor.Enter needs a non-null lock object.
            m_appDomain = 0;
            m_runtime = null;
        }
        //====================================================================================================

        // Property to retrieve the instance
        public static CrossDomainServer Instance
        {
            get
            {
                // Null until Initialize has run in this domain.
                return m_instance;
            }
        }
        //====================================================================================================
        // This method initializes the server in the AppDomain.
        // Handles to client functions are passed and stored in delegates
        public void Initialize(int appDomain, IntPtr setup)
        {
            // setup points to a native LVAppDomainSetup that Initialize both reads (firstInit and
            // the resolve list) and writes (every p_ pointer slot), so the caller must keep it
            // valid for the whole call.
            LVAppDomainSetup* pSetup = (LVAppDomainSetup*)setup.ToPointer();
            if (pSetup == null)
            {
                throw new DNError( DNError.kDNBadArgErr, "No setup information passed to the CrossDomainServer");
            }
            // This check comes before anything is stored, so a second call leaves the existing
            // server, its caches and the pointers already handed out untouched.
            if (m_instance != null)
            {
                throw new DNError( DNError.kDNBadArgErr, "Attempt to reinitialize a .NET domain's CrossDomainServer");
            }
            // Published before the remaining setup steps run, so Instance is non-null even if a
            // later step throws.
            m_instance = this; // Assigning the instance
            m_appDomain = appDomain; // Store the appDomain 
            m_AssemblyHandles = new Hashtable(); // Create a hashtable to store assemblies
            m_Types = new Hashtable(); // Create a hash table to track types
            m_objLock = new Object(); // Create a lock obj

            // DNRuntime performs the object-level work used by the DN* entry points: invocation,
            // property and field access, data conversion, events, type info and runtime license
            // keys.
            m_runtime = new DNRuntime(appDomain); // Create a dot Net runtime handle

            // Add a resolver for the current domain
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(CompInfoAssemblyResolver.Resolver);

            // If the first server is getting initialized, set up dot net remoting
            if (pSetup->firstInit == 1)
            {
                // Runs only when the setup sets firstInit to 1. Only that server registers an IPC
                // channel and applies the resolve paths, and later servers skip both steps.
                RegisterForDotNetRemoting();

                // Set the resolve paths for this AppDomain
                DNSetAssemblyResolvePaths(pSetup->resolveAssemblies, pSetup->resolveAssemblyCount);
            }

            // If the domain's configuration file exists on disk, its remoting settings are applied
            // on every initialization, not just the first.
            AppDomainSetup appSetup = AppDomain.CurrentDomain.SetupInformation;
            if (appSetup != null)
            {
                // File.Exists returns false for a null or empty path, so a domain without a
                // configuration file skips RemotingConfiguration.Configure.
                if (File.Exists(appSetup.ConfigurationFile))
                {
                    RemotingConfiguration.Configure(appSetup.ConfigurationFile);
                }
            }

            // Create the delegates and store the function pointer in the structure that will
            // be handed back to LabVIEW
            dGetCLRVersion localGetCLRVersion = new dGetCLRVersion(DNGetCLRVersion);
            // The delegate is stored in its field before its address is taken, so this object
            // keeps it reachable once the pointer leaves managed code. Every block below repeats
            // these same three steps: create, store, export.
            m_dGetCLRVersion = localGetCLRVersion;
            // Passing the delegate through the strncpy import makes the marshaller supply the
            // delegate's native callable address, which is returned as an IntPtr.
            IntPtr tempPtr = this.GetFunctionPointerForDelegate(localGetCLRVersion);
            // Stored as a void* in the caller's structure, which the native side reads after
            // Initialize returns.
            pSetup->p_GetCLRVersion = tempPtr.ToPointer();

            dFreeCLRVersion localFreeCLRVersion = new dFreeCLRVersion(DNFreeCLRVersion);
            m_dFreeCLRVersion = localFreeCLRVersion;
            tempPtr = this.GetFunctionPointerForDelegate(localFreeCLRVersion);
            pSetup->p_FreeCLRVersion = tempPtr.ToPointer();

            dListAssembliesInGAC localListAssembliesInGAC = new dListAssembliesInGAC(DNListAssembliesInGAC);
            m_dListAssembliesInGAC = localListAssembliesInGAC;
            tempPtr = this.GetFunctionPointerForDelegate(localListAssembliesInGAC);
            pSetup->p_ListAssembliesInGAC = tempPtr.ToPointer();

            dListAllLoadedAssemblies localListAllLoadedAssemblies = new dListAllLoadedAssemblies(DNListAllLoadedAssemblies);
            m_dListAllLoadedAssemblies = localListAllLoadedAssemblies;
            tempPtr = this.GetFunctionPointerForDelegate(localListAllLoadedAssemblies);
            pSetup->p_ListAllLoadedAssemblies = tempPtr.ToPointer();

            dGetReferencedAssemblies localGetReferencedAssemblies = new dGetReferencedAssemblies(DNGetReferencedAssemblies);
            m_dGetReferencedAssemblies = localGetReferencedAssemblies;
            tempPtr = this.GetFunctionPointerForDelegate(localGetReferencedAssemblies);
            pSetup->p_GetReferencedAssemblies = tempPtr.ToPointer();

            dFreeAssemblyList localFreeAssemblyList = new dFreeAssemblyList(DNFreeAssemblyList);
            m_dFreeAssemblyList = localFreeAssemblyList;
            tempPtr = this.GetFunctionPointerForDelegate(localFreeAssemblyList);
            pSetup->p_FreeAssemblyList = tempPtr.ToPointer();

			dFreeAssemblyInfoForDisplayList localFreeAssemblyInfoForDisplayList = new dFreeAssemblyInfoForDisplayList(DNFreeAssemblyInfoForDisplayList);
			m_dFreeAssemblyInfoForDisplayList = localFreeAssemblyInfoForDisplayList;
			tempPtr = this.GetFunctionPointerForDelegate(localFreeAssemblyInfoForDisplayList);
			pSetup->p_FreeAssemblyInfoForDisplayList = tempPtr.ToPointer();

            dDiscoverAssembly localDiscoverAssembly = new dDiscoverAssembly(DNDiscoverAssembly);
            m_dDiscoverAssembly = localDiscoverAssembly;
            tempPtr = this.GetFunctionPointerForDelegate(localDiscoverAssembly);
            pSetup->p_DiscoverAssembly = tempPtr.ToPointer();

            dFreeAssembly localFreeAssembly = new dFreeAssembly(DNFreeAssembly);
            m_dFreeAssembly = localFreeAssembly;
            tempPtr = this.GetFunctionPointerForDelegate(localFreeAssembly);
            pSetup->p_FreeAssembly = tempPtr.ToPointer();

            dLookupAssemblyName localLookupAssemblyName = new dLookupAssemblyName(DNLookupAssemblyName);
            m_dLookupAssemblyName = localLookupAssemblyName;
            tempPtr = this.GetFunctionPointerForDelegate(localLookupAssemblyName);
            pSetup->p_LookupAssemblyName = tempPtr.ToPointer();

            dGetClassInfo localGetClassInfo = new dGetClassInfo(DNGetClassInfo);
            m_dGetClassInfo = localGetClassInfo;
            tempPtr = this.GetFunctionPointerForDelegate(localGetClassInfo);
            pSetup->p_GetClassInfo = tempPtr.ToPointer();

            dFreeLVClassInfo localFreeLVClassInfo = new dFreeLVClassInfo(DNFreeLVClassInfo);
            m_dFreeLVClassInfo = localFreeLVClassInfo;
            tempPtr = this.GetFunctionPointerForDelegate(localFreeLVClassInfo);
            pSetup->p_FreeLVClassInfo = tempPtr.ToPointer();

            dListClassesInAssembly localListClassesInAssembly = new dListClassesInAssembly(DNListClassesInAssembly);
            m_dListClassesInAssembly = localListClassesInAssembly;
            tempPtr = this.GetFunctionPointerForDelegate(localListClassesInAssembly);
            pSetup->p_ListClassesInAssembly = tempPtr.ToPointer();

            dFreeNamespaceArray localFreeNamespaceArray = new dFreeNamespaceArray(DNFreeNamespaceArray);
            m_dFreeNamespaceArray = localFreeNamespaceArray;
            tempPtr = this.GetFunctionPointerForDelegate(localFreeNamespaceArray);
            pSetup->p_FreeNamespaceArray = tempPtr.ToPointer();

            dListMethodsInClass localListMethodsInClass = new dListMethodsInClass(DNListMethodsInClass);
            m_dListMethodsInClass = localListMethodsInClass;
            tempPtr = this.GetFunctionPointerForDelegate(localListMethodsInClass);
            pSetup->p_ListMethodsInClass = tempPtr.ToPointer();

            dFreeLVMethList localFreeLVMethList = new dFreeLVMethList(DNFreeLVMethList);
            m_dFreeLVMethList = localFreeLVMethList;
            tempPtr = this.GetFunctionPointerForDelegate(localFreeLVMethList);
            pSetup->p_FreeLVMethList = tempPtr.ToPointer();

            dListPropsInClass localListPropsInClass = new dListPropsInClass(DNListPropsInClass);
            m_dListPropsInClass = localListPropsInClass;
            tempPtr = this.GetFunctionPointerForDelegate(localListPropsInClass);
            pSetup->p_ListPropsInClass = tempPtr.ToPointer();

            dFreeLVPropList localFreeLVPropList = new dFreeLVPropList(DNFreeLVPropList);
            m_dFreeLVPropList = localFreeLVPropList;
            tempPtr = this.GetFunctionPointerForDelegate(localFreeLVPropList);
            pSetup->p_FreeLVPropList = tempPtr.ToPointer();

            dListEventsInClass localListEventsInClass = new dListEventsInClass(DNListEventsInClass);
            m_dListEventsInClass = localListEventsInClass;
            tempPtr = this.GetFunctionPointerForDelegate(localListEventsInClass);
            pSetup->p_ListEventsInClass = tempPtr.ToPointer();

            dFreeLVEventList localFreeLVEventList = new dFreeLVEventList(DNFreeLVEventList);
            m_dFreeLVEventList = localFreeLVEventList;
            tempPtr = this.GetFunctionPointerForDelegate(localFreeLVEventList);
            pSetup->p_FreeLVEventList = tempPtr.ToPointer();

            dClassInheritsFrom localClassInheritsFrom = new dClassInheritsFrom(DNClassInheritsFrom);
            m_dClassInheritsFrom = localClassInheritsFrom;
            tempPtr = this.GetFunctionPointerForDelegate(localClassInheritsFrom);
            pSetup->p_ClassInheritsFrom = tempPtr.ToPointer();

            dGetIconForType localGetIconForType = new dGetIconForType(DNGetIconForType);
            m_dGetIconForType = localGetIconForType;
            tempPtr = this.GetFunctionPointerForDelegate(localGetIconForType);
            pSetup->p_GetIconForType = tempPtr.ToPointer();

            dGetRuntimeLicenseKey localGetRuntimeLicenseKey = new dGetRuntimeLicenseKey(DNGetRuntimeLicenseKey);
            m_dGetRuntimeLicenseKey = localGetRuntimeLicenseKey;
            tempPtr = this.GetFunctionPointerForDelegate(localGetRuntimeLicenseKey);
            pSetup->p_GetRuntimeLicenseKey = tempPtr.ToPointer();

            dSetRuntimeLicenseKey localSetRuntimeLicenseKey = new dSetRuntimeLicenseKey(DNSetRuntimeLicenseKey);
            m_dSetRuntimeLicenseKey = localSetRuntimeLicenseKey;
            tempPtr = this.GetFunctionPointerForDelegate(localSetRuntimeLicenseKey);
            pSetup->p_SetRuntimeLicenseKey = tempPtr.ToPointer();

            dCreateInstanceInDomain localCreateInstanceInDomain = new dCreateInstanceInDomain(DNCreateInstanceInDomain);
            m_dCreateInstanceInDomain = localCreateInstanceInDomain;
            tempPtr = this.GetFunctionPointerForDelegate(localCreateInstanceInDomain);
            pSetup->p_CreateInstanceInDomain = tempPtr.ToPointer();

            dCreateInstanceInDomainNew localCreateInstanceInDomainNew = new dCreateInstanceInDomainNew(DNCreateInstanceInDomainNew);
            m_dCreateInstanceInDomainNew = localCreateInstanceInDomainNew;
            tempPtr = this.GetFunctionPointerForDelegate(localCreateInstanceInDomainNew);
            pSetup->p_CreateInstanceInDomainNew = tempPtr.ToPointer();

            dPropNodeSetGet localPropNodeSetGet = new dPropNodeSetGet(DNPropNodeSetGet);
            m_dPropNodeSetGet = localPropNodeSetGet;
            tempPtr = this.GetFunctionPointerForDelegate(localPropNodeSetGet);
            pSetup->p_PropNodeSetGet = tempPtr.ToPointer();

            dInvokeMethod localInvokeMethod = new dInvokeMethod(DNInvokeMethod);
            m_dInvokeMethod = localInvokeMethod;
            tempPtr = this.GetFunctionPointerForDelegate(localInvokeMethod);
            pSetup->p_InvokeMethod = tempPtr.ToPointer();

            dRegisterEvent localRegisterEvent = new dRegisterEvent(DNRegisterEvent);
            m_dRegisterEvent = localRegisterEvent;
            tempPtr = this.GetFunctionPointerForDelegate(localRegisterEvent);
            pSetup->p_RegisterEvent = tempPtr.ToPointer();

            dGetTypeInfoForObject localGetTypeInfoForObject = new dGetTypeInfoForObject(DNGetTypeInfoForObject);
            m_dGetTypeInfoForObject = localGetTypeInfoForObject;
            tempPtr = this.GetFunctionPointerForDelegate(localGetTypeInfoForObject);
            pSetup->p_GetTypeInfoForObject = tempPtr.ToPointer();

            dFreeLVTypeInfo localFreeLVTypeInfo = new dFreeLVTypeInfo(DNFreeLVTypeInfo);
            m_dFreeLVTypeInfo = localFreeLVTypeInfo;
            tempPtr = this.GetFunctionPointerForDelegate(localFreeLVTypeInfo);
            pSetup->p_FreeLVTypeInfo = tempPtr.ToPointer();

            dGetIUnknownForObject localGetIUnknownForObject = new dGetIUnknownForObject(DNGetIUnknownForObject);
            m_dGetIUnknownForObject = localGetIUnknownForObject;
            tempPtr = this.GetFunctionPointerForDelegate(localGetIUnknownForObject);
            pSetup->p_GetIUnknownForObject = tempPtr.ToPointer();

            dGetObjectForIUnknown localGetObjectForIUnknown = new dGetObjectForIUnknown(DNGetObjectForIUnknown);
            m_dGetObjectForIUnknown = localGetObjectForIUnknown;
            tempPtr = this.GetFunctionPointerForDelegate(localGetObjectForIUnknown);
            pSetup->p_GetObjectForIUnknown = tempPtr.ToPointer();

            dConvertToDNType localConvertToDNType = new dConvertToDNType(DNConvertToDNType);
            m_dConvertToDNType = localConvertToDNType;
            tempPtr = this.GetFunctionPointerForDelegate(localConvertToDNType);
            pSetup->p_ConvertToDNType = tempPtr.ToPointer();

            dConvertToLVType localConvertToLVType = new dConvertToLVType(DNConvertToLVType);
            m_dConvertToLVType = localConvertToLVType;
            tempPtr = this.GetFunctionPointerForDelegate(localConvertToLVType);
            pSetup->p_ConvertToLVType = tempPtr.ToPointer();

            dIsDownCastOK localIsDownCastOK = new dIsDownCastOK(DNIsDownCastOK);
            m_dIsDownCastOK = localIsDownCastOK;
            tempPtr = this.GetFunctionPointerForDelegate(localIsDownCastOK);
            pSetup->p_IsDownCastOK = tempPtr.ToPointer();

            dCloseInstance localCloseInstance = new dCloseInstance(DNCloseInstance);
            m_dCloseInstance = localCloseInstance;
            tempPtr = this.GetFunctionPointerForDelegate(localCloseInstance);
            pSetup->p_CloseInstance = tempPtr.ToPointer();

            dCreateLicenseContext localCreateLicenseContext = new dCreateLicenseContext(DNCreateLicenseContext);
            m_dCreateLicenseContext = localCreateLicenseContext;
            tempPtr = this.GetFunctionPointerForDelegate(localCreateLicenseContext);
            pSetup->p_CreateLicenseContext = tempPtr.ToPointer();

            dDestroyLicenseContext localDestroyLicenseContext = new dDestroyLicenseContext(DNDestroyLicenseContext);
            m_dDestroyLicenseContext = localDestroyLicenseContext;
            tempPtr = this.GetFunctionPointerForDelegate(localDestroyLicenseContext);
            pSetup->p_DestroyLicenseContext = tempPtr.ToPointer();

            dGetSavedLicenseKey localGetSavedLicenseKey = new dGetSavedLicenseKey(DNGetSavedLicenseKey);
            m_dGetSavedLicenseKey = localGetSavedLicenseKey;
            tempPtr = this.GetFunctionPointerForDelegate(localGetSavedLicenseKey);
            pSetup->p_GetSavedLicenseKey = tempPtr.ToPointer();

            dSetSavedLicenseKey localSetSavedLicenseKey = new dSetSavedLicenseKey(DNSetSavedLicenseKey);
            m_dSetSavedLicenseKey = localSetSavedLicenseKey;
            tempPtr = this.GetFunctionPointerForDelegate(localSetSavedLicenseKey);
            pSetup->p_SetSavedLicenseKey = tempPtr.ToPointer();

            // This entry point is exported as well, so the native side can set resolve paths again
            // later, beyond the call made during the first initialization.
            dSetAssemblyResolvePaths localSetAssemblyResolvePaths = new dSetAssemblyResolvePaths(DNSetAssemblyResolvePaths);
            m_dSetAssemblyResolvePaths = localSetAssemblyResolvePaths;
            tempPtr = this.GetFunctionPointerForDelegate(localSetAssemblyResolvePaths);
            pSetup->p_SetAssemblyResolvePaths = tempPtr.ToPointer();
        }


        //====================================================================================================
        public override Object InitializeLifetimeService()
        {
            // Overrides the remoting lease so that, through a proxy, this server is not
            // disconnected after an idle period.
            System.Runtime.Remoting.Lifetime.ILease lease =
                (System.Runtime.Remoting.Lifetime.ILease)base.InitializeLifetimeService();
            // Lease properties can be changed only while the lease is still in its Initial state.
            // A zero InitialLeaseTime tells .NET remoting that the lease never expires.
            if (lease.CurrentState == System.Runtime.Remoting.Lifetime.LeaseState.Initial)
            {
                lease.InitialLeaseTime = TimeSpan.Zero;
            }
            return lease;
        }
        //====================================================================================================

        // This method shuts down the WPF dispatcher that has 
        // already been launched if a WPF control eg: calenderControl
        // was loaded in the appdomain scenario.
        public void ShutdownDispatcher()
        {
            // We need this to work around CAR 309066
            int opStatus = DNError.kNoError;
            // Searches the loaded assemblies for WindowsBase and uses reflection to reach
            // Dispatcher.CurrentDispatcher and call InvokeShutdown. opStatus works as a gate: once
            // a step fails, later steps are skipped rather than throwing.
            try
            {
                Assembly[] assemList = AppDomain.CurrentDomain.GetAssemblies();
                if (assemList != null)
                {
                    // The loop stops at the first assembly named WindowsBase through the break
                    // below. An assembly with a null name sets an error, and after that no later
                    // assembly can match, because the name test also requires kNoError.
                    for (int i = 0; i < assemList.GetLength(0); i++)
                    {
                        AssemblyName assemName = assemList[i].GetName();
                        if (assemName == null)
                        {
                            opStatus = DNError.kDNUnknownErr;
                        }
                        string name = null;
                        
                        if (opStatus == DNError.kNoError)
                        {
                            name = assemName.Name;
                        }
                        if (name == null)
                        {
                            opStatus = DNError.kDNUnknownErr;
                        }
                        else if ((opStatus == DNError.kNoError) && name.Equals("WindowsBase"))
                        {
                            PropertyInfo prop = null;
                            object obj = null;
                            MethodInfo m = null;
                            // Looked up by name inside the loaded WindowsBase assembly itself, so
                            // a missing type only sets opStatus.
                            Type dispatcherType = assemList[i].GetType("System.Windows.Threading.Dispatcher");
                            if (dispatcherType == null)
                            {
                                opStatus = DNError.kDNUnknownErr;
                            }
                            else
                            {
                                prop = dispatcherType.GetProperty("CurrentDispatcher");
                            }

                            if (prop == null)
                            {
                                opStatus = DNError.kDNUnknownErr;
                            }
                            else if (opStatus == DNError.kNoError)
                            {
                                // CurrentDispatcher is a static property, so GetValue takes a null
                                // target. It returns the dispatcher for the thread that calls
                                // ShutdownDispatcher.
                                obj = prop.GetValue(null, null);
                            }

                            if (obj == null)
                            {
                                opStatus = DNError.kDNUnknownErr;
                            }
                            else if (opStatus == DNError.kNoError)
                            {
                                m = obj.GetType().GetMethod("InvokeShutdown");
                            }

                            if (m == null)
                            {
                                opStatus = DNError.kDNUnknownErr;
                            }
                            if (opStatus == DNError.kNoError)
                            {
                                // Reached only when the type, the property, the dispatcher object
                                // and the InvokeShutdown method were all found.
                                m.Invoke(obj, null);
                            }

                            break;
                        }
                    }
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
                // Garbage collect to ensure that all finalizers get run.  This is part of the fix
                // for CAR 309066.  LV depends on this function being called in all appdomains before
                // any of them are unloaded.
                GC.Collect();
            }
            catch (Exception)
            {
                // Any exception only sets the status. An exception thrown before the GC.Collect
                // call skips that call. The method never throws, and it reports failure only
                // through the debug trace below.
                opStatus = DNError.kDNUnknownErr;
            }
            if (opStatus != DNError.kNoError)
            {
                System.Diagnostics.Debug.WriteLine( "Failed shutting down WPF Dispatcher.  Possible memory leak.  See CAR #309066");
            }
        }
        //====================================================================================================

        // Property to retrieve the AppDomain id
        public int AppDomainId
        {
            get
            {
                // Returns the id passed to Initialize, or zero if Initialize has not run.
                return m_appDomain;
            }
        }
        //====================================================================================================
        // Property to retrieve the AppDomain
        public AppDomain AppDomain
        {
            get
            {
                // Calls made through a remoting proxy execute in this server's domain, so this
                // returns the domain that hosts the server, not the caller's domain.
                return AppDomain.CurrentDomain;
            }
        }
        //====================================================================================================
        // Method to add assembly to a hash
        public void AddAssembly(Assembly value, String key)
        {
            // Equivalent to a lock statement on m_objLock: the finally block releases the monitor
            // even if the store throws. Storing under an existing key replaces that entry.
            Monitor.Enter(m_objLock);
            try
            {
                m_AssemblyHandles[key] = value;
            }
            finally
            {
                Monitor.Exit(m_objLock);
            }
        }
        //====================================================================================================
        // Look up an assembly in the hash
        [return: MarshalAs(UnmanagedType.U1)]
        public Boolean LookUpAssembly(String key)
        {
            // The U1 return attribute marshals the bool as a single byte for callers outside
            // managed code.
            bool contains = false;
            Monitor.Enter(m_objLock);
            try
            {
                contains = m_AssemblyHandles.Contains(key);
            }
            finally
            {
                Monitor.Exit(m_objLock);
            }
            return contains;
        }
        //====================================================================================================
        public Assembly RetrieveAssembly(String key)
        {
            Assembly assem = null;
            Monitor.Enter(m_objLock);
            try
            {
                // The Hashtable indexer returns null for a missing key instead of throwing, so a
                // miss gives null.
                assem = (Assembly)m_AssemblyHandles[key];
            }
            finally
            {
                Monitor.Exit(m_objLock);
            }
            return assem;
        }
        //====================================================================================================
        // Method to add type to a hash
        public void AddType(Type value, String key)
        {
            Monitor.Enter(m_objLock);
            try
            {
                // Same locking and replace-on-duplicate rule as AddAssembly, applied to the type
                // table.
                m_Types[key] = value;
            }
            finally
            {
                Monitor.Exit(m_objLock);
            }
        }
        //====================================================================================================
        // Look up a type in the hash
        [return: MarshalAs(UnmanagedType.U1)]
        public Boolean LookUpType(String key)
        {
            bool contains = false;
            Monitor.Enter(m_objLock);
            try
            {
                contains = m_Types.Contains(key);
            }
            finally
            {
                Monitor.Exit(m_objLock);
            }
            return contains;
        }
        //====================================================================================================
        public Type RetrieveType(String key)
        {
            Type type = null;
            Monitor.Enter(m_objLock);
            try
            {
                // Returns null for a missing key, as RetrieveAssembly does.
                type = (Type)m_Types[key];
            }
            finally
            {
                Monitor.Exit(m_objLock);
            }
            return type;
        }
        //====================================================================================================
        // Get the assembly.  If already loaded, retrieve it from the hash.
        public Assembly GetAssembly(String assemblyName, String assemblyPath)
        {
            // Loads through DNObjUtils.LoadAnAssembly only on a cache miss, and caches only
            // non-null results, so a failed load is tried again on the next call. The key is the
            // name alone, so a later call with the same name but a different path gets the
            // assembly loaded first.
            Assembly assem;
            if (assemblyName == null || assemblyPath == null)
            {
                throw new DNError(DNError.kDNBadArgErr);
            }
            if (!LookUpAssembly(assemblyName))
            {
                assem = DNObjUtils.LoadAnAssembly(assemblyName, assemblyPath);
                if (assem != null)
                {
                    AddAssembly(assem, assemblyName);
                }
            }
            else
            {
                assem = RetrieveAssembly(assemblyName);
            }
            // Null is never stored in the cache, so a null here means the load failed. The method
            // then throws kDNFileNotFoundErr with the path in the message instead of returning
            // null.
            if (assem == null)
            {
				StringBuilder msg = new StringBuilder();
				msg.Append( "loading the assembly from path ");
				msg.Append( assemblyPath);
                throw new DNError(DNError.kDNFileNotFoundErr, msg.ToString());
            }
            return assem;
        }
        //====================================================================================================
        // Get the assembly.  If already loaded, retrieve it from the hash.
        public unsafe Assembly GetAssembly(LVAssemblyInfo* assembly)
        {
			StringBuilder msg;
            if (assembly == null)
            {
                throw new DNError(DNError.kDNBadArgErr);
            }
            // Copies the null-terminated name and path out of the native structure and passes them
            // to the string overload, which throws rather than returning null.
            Assembly dotNetAssembly = GetAssembly(new string(assembly->asmName),
                                                                    new string(assembly->asmPath));
            if (dotNetAssembly == null)
			{
				msg = new StringBuilder();
				msg.Append( "loading the assembly from path ");
				msg.Append( new string(assembly->asmPath));
			    throw new DNError(DNError.kDNFileNotFoundErr,  msg.ToString());
			}
            return dotNetAssembly;
        }
        //====================================================================================================
        // Get the assembly.  If already loaded, retrieve it from the hash.
        public unsafe Assembly GetAssembly(LVAssembly* assembly)
        {
            if (assembly == null)
            {
                throw new DNError(DNError.kDNBadArgErr);
            }
            Assembly assem;
            // new string on a null pointer gives an empty string, so a missing name or path
            // becomes an empty string rather than an exception. The same load-or-cache rule as the
            // string overload applies, keyed by pAssemblyName.
            string name = new string(assembly->pAssemblyName);
            string path = new string(assembly->pAssemblyPath);
            if (!LookUpAssembly(name))
            {
                assem = DNObjUtils.LoadAnAssembly(name, path);
                if (assem != null)
                {
                    AddAssembly(assem, name);
                }
            }
            else
            {
                assem = RetrieveAssembly(name);
            }

			StringBuilder msg;
            if (assem == null)
            {
				msg = new StringBuilder();
				msg.Append( "loading the assembly from path ");
				msg.Append( new string(assembly->pAssemblyPath));
                throw new DNError(DNError.kDNFileNotFoundErr,  msg.ToString());
            }
            return assem;
        }
        //====================================================================================================
        // Get the type.  If type has been obtained previously, retrieve it from the hash
        // if we have the assembly retrieve the type from the assembly
        public Type GetType( String typeName, String assemblyName, String assemblyPath)
        {
            // Resolves the assembly first, so a missing assembly reports its file-not-found error
            // before any type lookup happens.
            if (assemblyName == null || typeName == null || assemblyPath == null)
            {
                throw new DNError(DNError.kDNBadArgErr);
            }
            Type typ;
            String key;
            Assembly assem = GetAssembly(assemblyName, assemblyPath);
            // Example: assemblyName "Lib" and typeName "Lib.Widget" give the key "LibLib.Widget".
            // The name is joined directly to the type, with no separator.
            key = assemblyName + typeName;

            if (!LookUpType(key))
            {
                // Assembly.GetType(string) returns null instead of throwing when the name is
                // absent. The check below turns that null into kDNTypeNotFoundErr, and misses are
                // not cached, so a later call looks again.
                typ = assem.GetType(typeName);
                if (typ != null)
                {
                    AddType(typ, key);
                }
            }
            else
            {
                typ = RetrieveType(key);
            }

            if (typ == null)
            {
                throw new DNError(DNError.kDNTypeNotFoundErr);
            }
            return typ;
        }
        //====================================================================================================
        // Get the type.  If type has been obtained previously, retrieve it from the hash
        // if we have the assembly retrieve the type from the assembly
        public unsafe Type GetType( LVAssembly* assembly, String typeName)
        {
            if (assembly == null || typeName == null)
            {
                throw new DNError(DNError.kDNBadArgErr);
            }
            Type typ;
            String key;
            Assembly assem = GetAssembly(assembly);
            // Builds the key the same way as the string overload, so both overloads share cache
            // entries for the same assembly name and type name.
            key = new string(assembly->pAssemblyName) + typeName;

            if (!LookUpType(key))
            {
                typ = assem.GetType(typeName);
                if (typ != null)
                {
                    AddType(typ, key);
                }
            }
            else
            {
                typ = RetrieveType(key);
            }

            if (typ == null)
            {
                throw new DNError(DNError.kDNTypeNotFoundErr);
            }
            return typ;
        }

        //====================================================================================================
        // Get the Dot Net CLRVersion
        private unsafe int DNGetCLRVersion(char** CLRVersion)
        {
            *CLRVersion = DNObjUtils.ToUnicodeString(Environment.Version.ToString());
            // Returns the running CLR's version text in a string allocated by
            // DNObjUtils.ToUnicodeString. CLRVersion must point to writable storage, and the
            // caller releases the string through the DNFreeCLRVersion entry point.
            return DNError.kNoError;
        }

        //====================================================================================================
        // Free the memory used to store CLR Version		
        private unsafe int DNFreeCLRVersion(char** CLRVersion)
        {
            // Releases the string produced by DNGetCLRVersion, then clears the caller's pointer.
            DNObjUtils.FreeUnicodeString(*CLRVersion);
            *CLRVersion = null;
            return DNError.kNoError;
        }

        //====================================================================================================
        // Get all Assemblies inside the GAC
        private unsafe int DNListAssembliesInGAC(  LVAssemblyList** ppAssemblyList)
        {
            int err = DNError.kNoError;
            // A null out-pointer is rejected before anything is written. Otherwise the slot is
            // cleared first, so the finally block can tell whether a list exists that needs
            // freeing.
            if (ppAssemblyList == null)
            {
                return DNError.kDNBadArgErr;
            }

            *ppAssemblyList = null;

            try
            {
                *ppAssemblyList = DNReflect.ListGACAssemblies();
            }
            catch (Exception e)
            {
                // DNErrorFromException can return null, and then kDNUnknownErr is reported. Most
                // entry points below repeat this mapping.
                DNError dotnetError = DNError.DNErrorFromException(e);
                err = (dotnetError != null) ? dotnetError.ErrorCode : DNError.kDNUnknownErr;
            }
            finally
            {
                // On failure, any list already stored is released and the slot cleared, so the
                // caller never gets back both a list and an error code.
                if (err != DNError.kNoError && *ppAssemblyList != null)
                {
                    this.DNFreeAssemblyList(ppAssemblyList);
                    *ppAssemblyList = null;
                }
            }

            return err;
        }

        //====================================================================================================
			// This function finds the name of every assembly currently loaded for display in construct.vi
		private unsafe int DNListAllLoadedAssemblies( LVAssemblyInfoForDisplayList** ppAssemList)
		{
			// Follows the same pattern as DNListAssembliesInGAC but builds a display list, which
			// the caller releases with DNFreeAssemblyInfoForDisplayList.
			if (ppAssemList == null)
			{
				return DNError.kDNBadArgErr;
			}
			// Don't leave something in here that
			//  wasn't meant to be
			*ppAssemList = null;

			int err = DNError.kNoError;

			try
			{
				*ppAssemList = DNReflect.ListAllLoadedAssemblies();
			}
			catch (Exception e)
			{
                DNError dotnetError = DNError.DNErrorFromException(e);
				err = (dotnetError != null) ? dotnetError.ErrorCode : DNError.kDNUnknownErr;
			}
			finally
			{
				if (err != DNError.kNoError && *ppAssemList != null)
				{
					this.DNFreeAssemblyInfoForDisplayList(ppAssemList);
					*ppAssemList = null;
				}
			}
			return err;
		}

		//====================================================================================================
		// Get the referenced assemblies by this assembly
		private unsafe int DNGetReferencedAssemblies( LVAssembly* assembly, LVAssemblyList** ppAssemblyList)
		{
			int err = DNError.kNoError;
			if (ppAssemblyList == null)
			{
				return DNError.kDNBadArgErr;
			}
			*ppAssemblyList = null;
			try
			{
				// A null or unloadable descriptor makes GetAssembly throw, and that DNError's code
				// becomes the return value.
				Assembly dotNetAssembly = GetAssembly(assembly);
				*ppAssemblyList = DNReflect.GetReferencedAssemblies(dotNetAssembly);
			}
			catch (Exception e)
			{
                DNError dotnetError = DNError.DNErrorFromException(e);
				err = (dotnetError != null) ? dotnetError.ErrorCode : DNError.kDNUnknownErr;
			}
			finally
			{
				if (err != DNError.kNoError && *ppAssemblyList != null)
				{
					this.DNFreeAssemblyList(ppAssemblyList);
					*ppAssemblyList = null;
				}
			}

			return err;
		}

        //====================================================================================================
        // Function to free assembly list
		private unsafe int DNFreeAssemblyList( LVAssemblyList** ppAssemblyList)
		{
			// A null pointer or an empty slot is a no-op that returns kNoError. The double pointer
			// is passed on to DNReflect.FreeAssemblyList, which does the actual release.
			if( ppAssemblyList != null && *ppAssemblyList != null)
			{
				int err = DNError.kNoError;
				try
				{
					DNReflect.FreeAssemblyList(ppAssemblyList);
				}
				catch (Exception e)
				{
                    DNError dotnetError = DNError.DNErrorFromException(e);
                    err = (dotnetError != null) ? dotnetError.ErrorCode : DNError.kDNUnknownErr;
				}
				return err;
			}
			return DNError.kNoError;
		}

		//====================================================================================================
        // Function to free assembly list for display
		private unsafe int DNFreeAssemblyInfoForDisplayList( LVAssemblyInfoForDisplayList** ppAssemList)
		{
			// Same null handling as DNFreeAssemblyList, applied to the display list.
			if( ppAssemList != null && *ppAssemList != null)
			{
				int err = DNError.kNoError;
				try
				{
					DNReflect.FreeAssemblyInfoForDisplayList(ppAssemList);
				}
				catch (Exception e)
				{
                    DNError dotnetError = DNError.DNErrorFromException(e);
                    err = (dotnetError != null) ? dotnetError.ErrorCode : DNError.kDNUnknownErr;
				}
				return err;
			}
			return DNError.kNoError;
		}

		//====================================================================================================
        // Function to discover assembly
		private unsafe int DNDiscoverAssembly(  LVAssembly* lvAssemblyIn, LVAssembly* lvAssemblyOut,  int* pIsDifferentAssembly)
		{
            // Resolves the assembly descriptor the caller holds to the assembly actually loaded
            // now, fills lvAssemblyOut from it, and sets *pIsDifferentAssembly to kTrue when the
            // held identity no longer matches the loaded one.
            string shortName = null;
            string culture = null;
            string token = null;

            string inShortName = null;
            string inVersion = null;
            string inCulture = null;
            string inToken = null;
			string emptyString = null;

            // This function returns a numeric error code..
            int err = DNError.kNoError;
            
            // Both out pointers are required. lvAssemblyIn is checked inside GetAssembly, and its
            // error comes back as the return code.
            if (lvAssemblyOut != null && pIsDifferentAssembly != null)
            {
                try
                {
                    Assembly asm = GetAssembly(lvAssemblyIn);
                    DNReflect.GetAssembly(asm, lvAssemblyOut);

                    // Parse the Legacy Name
					emptyString = "";
                    shortName = emptyString;
                    culture = emptyString;
                    token = emptyString;

                    // Convert.ToString(0) gives the text "0", the starting version value that
                    // ParseAssemblyName may overwrite.
                    string versionString = Convert.ToString(0);
                    // Splits the held display name into short name, version, culture and public
                    // key token. Only short name and culture are compared below, so a change in
                    // version or token alone is not reported as a different assembly.
                    DNObjUtils.ParseAssemblyName(new string(lvAssemblyIn->pAssemblyName), ref shortName, ref versionString, ref culture, ref token);

                    // A null short name means the held name could not be parsed. It is then
                    // treated as a different assembly, with no further checks.
                    if (shortName == null)
                    {
                        // Assume this is a DIFFERENT assembly
                        *pIsDifferentAssembly = DNObjUtils.kTrue;
                    }
                    else
                    {
                        *pIsDifferentAssembly = DNObjUtils.kFalse;
                        // The in* variables receive the parts of asm.FullName, the identity that
                        // was actually loaded.
                        inShortName = emptyString;
                        inVersion = emptyString;
                        inCulture = emptyString;
                        inToken = emptyString;

                        // Parse the new Name
                        DNObjUtils.ParseAssemblyName(asm.FullName, ref inShortName, ref inVersion, ref inCulture, ref inToken);
            
                        // Comparisons ignore case. Once short name and culture match, the path
                        // decides: a held path with a GAC-loaded assembly, no held path with an
                        // assembly that has a location, or two paths that differ ignoring case
                        // each count as a different assembly.
                        if (String.Compare(shortName, inShortName, true) != 0)
                        {
                            *pIsDifferentAssembly = DNObjUtils.kTrue;
                        }
                        else if (String.Compare( culture,  inCulture,  true ) != 0)
                        {
                            *pIsDifferentAssembly = DNObjUtils.kTrue;
                        }
                        else if (*pIsDifferentAssembly == DNObjUtils.kFalse)
                        {
                            // We need to compare the full path versus the assembly
                            if (lvAssemblyIn->pAssemblyPath != null && asm.GlobalAssemblyCache)
                            {
                                *pIsDifferentAssembly = DNObjUtils.kTrue;
                            }
                            else if (lvAssemblyIn->pAssemblyPath == null && DNObjUtils.GetAssemblyPath(asm) != null)
                            {
                                *pIsDifferentAssembly = DNObjUtils.kTrue;
                            }
                            else if ((lvAssemblyIn->pAssemblyPath != null) && string.Compare(new string(lvAssemblyIn->pAssemblyPath), DNObjUtils.GetAssemblyPath(asm), true ) != 0)
                            {
                                *pIsDifferentAssembly = DNObjUtils.kTrue;
                            }
                        }
                    }
                }
                catch(Exception e)
                {
                    // We did not find anything that matches the LabVIEW name
                    err = DNError.DNErrorFromException(e).ErrorCode;
                }
            }
            else
            {
                // Invalid arguments
                return DNError.kDNBadArgErr;
            }
			// kNoError does not mean the assemblies match. Callers must also read
			// *pIsDifferentAssembly.
			return err;
		}

		//====================================================================================================
        // Free the assembly
		private unsafe int DNFreeAssembly(  LVAssembly* pAssembly)
		{
            // We don't free the assembly. We just free the memory used to store the names.
            if (pAssembly == null)
            {
                // A null descriptor is accepted and reported as success.
                return DNError.kNoError;
            }
			int err = DNError.kNoError;
			try
			{
				// The loaded Assembly stays in m_AssemblyHandles, so a later GetAssembly with the
				// same name is answered from the cache.
				DNReflect.FreeAssembly(pAssembly);
			}
			catch (Exception e)
			{
                DNError dotnetError = DNError.DNErrorFromException(e);
                err = (dotnetError != null) ? dotnetError.ErrorCode : DNError.kDNUnknownErr;
			}
			return err;
		}

        //====================================================================================================
        // Get the name of the assembly
        private unsafe int DNLookupAssemblyName(char* absolutePath,  char** pBstr, LStr ***errStrOut)
        {
            // Reads the identity from the file at absolutePath with AssemblyName.GetAssemblyName,
            // which inspects the manifest without loading the assembly into this domain. The full
            // display name is returned as a BSTR that the caller frees.
            int opStatus = DNError.kNoError;
            DNError err = null;

            try
            {
                if (absolutePath != null)
                {
                    IntPtr p = DNObjUtils.ToBSTR(AssemblyName.GetAssemblyName(new string(absolutePath)).FullName);
                    *pBstr = (char*)p.ToPointer();
                }
                else
                {
                    // A null path gives kDNBadArgErr with no error text, because err stays null.
                    opStatus = DNError.kDNBadArgErr;
                }
            }
            catch (FileNotFoundException f)
            {
                err = DNError.DNErrorFromException(f);
                opStatus = DNError.kDNFileNotFoundErr;
            }
            catch (BadImageFormatException b)
            {
                err = DNError.DNErrorFromException(b);
                opStatus = DNError.kDNUnknownErr;
            }
            catch (Exception e)
            {
                err = DNError.DNErrorFromException(e);
                opStatus = DNError.kDNUnknownErr;
            }
            // When an exception was caught, ExtractErrorMsg fills errStrOut, and its return value
            // replaces the code chosen in the catch block.
            if (err != null)
            {
                opStatus = DNError.ExtractErrorMsg(err, errStrOut);
            }
            return opStatus;
        }
        //====================================================================================================
        // Get the class info
        private unsafe int DNGetClassInfo(  LVAssembly* lvAssembly,  char* typeName,  LVClassInfo* pClassInfo)
        {
            // Resolves the type through the cache-backed GetType, then lets DNReflect fill the
            // caller's LVClassInfo, which DNFreeLVClassInfo releases later. This entry point has
            // no error-text parameter.
            int opStatus = DNError.kNoError;
            try
            {
                DNReflect.GetClassInfoForType(GetType(lvAssembly, new string(typeName)), pClassInfo);
            }
            catch (Exception e)
            {
                DNError dotnetError = DNError.DNErrorFromException(e);
                opStatus = (dotnetError != null) ? dotnetError.ErrorCode : DNError.kDNUnknownErr;
            }
            return opStatus;
        }
        //====================================================================================================
        // Free LV class info
        private unsafe int DNFreeLVClassInfo( LVClassInfo* pClassInfo)
        {
            if (pClassInfo == null)
            {
                // A null pointer is accepted as success.
                return DNError.kNoError;
            }
            int opStatus = DNError.kNoError;
            try
            {
                DNReflect.FreeClassInfo(pClassInfo);
            }
            catch (Exception e)
            {
                DNError dotnetError = DNError.DNErrorFromException(e);
                opStatus = (dotnetError != null) ? dotnetError.ErrorCode : DNError.kDNUnknownErr;
            }
            return opStatus;
        }
        //====================================================================================================
        // List classes in assembly
        private unsafe int DNListClassesInAssembly(   LVAssemblyInfo* pAsmInfo, int flags)
        {
            // Every failure is reported as kDNInvalidDotNetNamespaceErr. The DNError built from
            // the exception is not kept, so its own code is not returned.
            int opStatus = DNError.kNoError;
            try
            {
                // pAsmInfo serves both as the assembly to load and as the structure that
                // ListNameSpaces fills. flags is passed through unchanged.
                DNReflect.ListNameSpaces(GetAssembly(pAsmInfo), flags, pAsmInfo);
            }
            catch (Exception e)
            {
                DNError.DNErrorFromException(e);
                opStatus = DNError.kDNInvalidDotNetNamespaceErr;
            }

            return opStatus;
        }
        //====================================================================================================
			// Free the namespace array
		private unsafe int DNFreeNamespaceArray(   LVNamespaceInfo** ppNameSpaceArray, int numElems)
		{
			// A null array is accepted as success. numElems is passed as given, so it must match
			// the array that was produced.
			if (ppNameSpaceArray == null)
			{
				return DNError.kNoError;
			}
			int opStatus = DNError.kNoError;
			try
			{
				DNReflect.FreeNamespaceArray(ppNameSpaceArray, numElems);
			}
			catch (Exception e)
			{
                DNError dotnetError = DNError.DNErrorFromException(e);
                opStatus = (dotnetError != null) ? dotnetError.ErrorCode : DNError.kDNUnknownErr;
			}
			return opStatus;
		}
        //====================================================================================================
			// List methods in class
		private unsafe int DNListMethodsInClass(  LVAssembly* lvAssembly,  char* typeName,  LVMethList** ppMethodList, int bLoadMeths)
		{
			// ppMethodList must point to writable storage. Its slot is cleared inside the try, so
			// a failure in GetType leaves it null and the finally block frees nothing.
			int opStatus = DNError.kNoError;
			try
			{
				*ppMethodList =null;
				Type typeObj = GetType(lvAssembly, new string(typeName));
				// bLoadMeths is treated as a boolean: any value other than kFalse becomes true.
				DNReflect.ListMethodsInClass(typeObj, ppMethodList, (bLoadMeths != DNObjUtils.kFalse));
			}
			catch (Exception e)
			{
                DNError.DNErrorFromException(e);
				// Every failure maps to kDNTypeNotAClassErr, whatever the underlying exception
				// was.
				opStatus = DNError.kDNTypeNotAClassErr;
			}
			finally
			{
				if (opStatus != DNError.kNoError)
				{
					if (*ppMethodList != null)
					{
						// Any partial list is released through the matching free entry point and
						// the slot cleared, so an error never comes back with a list.
						this.DNFreeLVMethList(*ppMethodList);
						*ppMethodList = null;
					}
				}
			}
			return opStatus;
		}
        //====================================================================================================

			// Free the method list
		private unsafe int DNFreeLVMethList(			LVMethList* pMethodList)
		{
			if (pMethodList == null)
			{
				return DNError.kNoError;
			}
			int opStatus = DNError.kNoError;
			try
			{
				// A null list returns early above. Otherwise DNReflect releases the list, and
				// exceptions become error codes.
				DNReflect.FreeMethodList(pMethodList);
			}
			catch (Exception e)
			{
                DNError dotnetError = DNError.DNErrorFromException(e);
                opStatus = (dotnetError != null) ? dotnetError.ErrorCode : DNError.kDNUnknownErr;
			}
			return opStatus;
		}
        //====================================================================================================

			// List properties in class
		private unsafe int DNListPropsInClass(   LVAssembly* lvAssembly,  char* typeName,  LVPropList** ppPropList)
		{
			int opStatus = DNError.kNoError;
			try
			{
				*ppPropList =null;
				// Same flow as DNListMethodsInClass: clear the slot, resolve the type, then let
				// DNReflect fill the list.
				Type typeObj = GetType(lvAssembly, new string(typeName));
				DNReflect.ListPropsInClass(typeObj, ppPropList);
			}
			catch (Exception e)
			{
                DNError.DNErrorFromException(e);
				// Every failure returns the fixed code 7 instead of a named DNError constant, and
				// any partial list is freed below.
				opStatus = 7;
			}
			finally
			{
				if (opStatus != DNError.kNoError)
				{
					if (*ppPropList != null)
					{
						this.DNFreeLVPropList(*ppPropList);
						*ppPropList = null;
					}
				}
			}
			return opStatus;
		}
        //====================================================================================================

			// functions to free property list
		private unsafe int DNFreeLVPropList(		LVPropList* pPropList)
		{
			if (pPropList == null)
			{
				return DNError.kNoError;
			}
			int opStatus = DNError.kNoError;
			try
			{
				// A null list returns early above. Otherwise DNReflect releases the property list.
				DNReflect.FreePropertyList(pPropList);
			}
			catch (Exception e)
			{
                DNError dotnetError = DNError.DNErrorFromException(e);
                opStatus = (dotnetError != null) ? dotnetError.ErrorCode : DNError.kDNUnknownErr;
			}
			return opStatus;
		}
        //====================================================================================================

			// List events in class
		private unsafe int DNListEventsInClass(   LVAssembly* lvAssembly,  char* typeName,  LVEventList** ppEventList)
		{
			int opStatus = DNError.kNoError;
			try
			{
				*ppEventList=null;
				Type typeObj = GetType(lvAssembly, new string(typeName));
				DNReflect.ListEventsInClass(typeObj, ppEventList);
			}
			catch (Exception e)
			{
                DNError.DNErrorFromException(e);
				// Every failure returns the fixed code 8, and any partial event list is freed
				// below.
				opStatus = 8;
			}
			finally
			{
				if (opStatus != DNError.kNoError)
				{
					if (*ppEventList != null)
					{
						this.DNFreeLVEventList(*ppEventList);
						*ppEventList = null;
					}
				}
			}
			return opStatus;
		}
        //====================================================================================================

			// functions to free event list
		private unsafe int DNFreeLVEventList(		LVEventList* pEventList)
		{
			if (pEventList == null)
			{
				return DNError.kNoError;
			}
			int opStatus = DNError.kNoError;
			try
			{
				// A null list returns early above. Otherwise DNReflect releases the event list.
				DNReflect.FreeEventList(pEventList);
			}
			catch (Exception e)
			{
                DNError dotnetError = DNError.DNErrorFromException(e);
                opStatus = (dotnetError != null) ? dotnetError.ErrorCode : DNError.kDNUnknownErr;
			}
			return opStatus;
		}
        //====================================================================================================

			// Check whether one class can be assigned from another
		private unsafe int DNClassInheritsFrom(			LVAssembly* childAssembly,  char* childTypeName,  LVAssembly* parentAssembly,  char* parentTypeName,  int* retval)
		{
			int opStatus = DNError.kNoError;
			try
			{
				// Both types are resolved through the cache-backed GetType. *retval is kTrue when
				// a child instance can be assigned to the parent type, which also holds for
				// identical types and for implemented interfaces.
				Type childTypeObj = GetType(childAssembly, new string(childTypeName));
				Type parentTypeObj = GetType(parentAssembly, new string(parentTypeName));
				*retval = parentTypeObj.IsAssignableFrom(childTypeObj) ?  DNObjUtils.kTrue : DNObjUtils.kFalse;
			}
			catch (Exception e)
			{
                DNError dotnetError = DNError.DNErrorFromException(e);
                opStatus = (dotnetError != null) ? dotnetError.ErrorCode : DNError.kDNUnknownErr;
			}
			return opStatus;
		}
        //====================================================================================================

			// Get the toolbox icon for a type
		private unsafe int DNGetIconForType(			LVAssembly* lvAssembly,  char* typeName,  HICON__** phIcon,  LStr ***errStrOut)
		{
			int opStatus = DNError.kNoError;
            DNError err = null;
			try
			{
				Type objType = GetType(lvAssembly, new string(typeName));
				Image bmpIcon = null;
				// Inherited ToolboxBitmap attributes count too, and the first one returned
				// supplies the image.
				Object[] attrArr =  objType.GetCustomAttributes(typeof(ToolboxBitmapAttribute), true);
				if((attrArr != null) && (attrArr.Length > 0))
				{
					bmpIcon = ((ToolboxBitmapAttribute) attrArr[0]).GetImage(objType);
				}
				else
				{
					// Without an attribute, a bitmap resource is looked up for the type itself,
					// with null passed as the resource name.
					bmpIcon = ToolboxBitmapAttribute.GetImageFromResource(objType, null, false);
				}
				if(bmpIcon == null)
				{
					// couldn't get an icon for this type. 
					// so use the default control icon.
					bmpIcon = ToolboxBitmapAttribute.GetImageFromResource(typeof(System.Windows.Forms.Control),"DefaultControl.bmp",false);
				}
				IntPtr iconPtr = IntPtr.Zero;
				if(bmpIcon != null)
				{
					// GetHicon needs a Bitmap, so any other Image kind is copied into one first.
					// When the image already is a Bitmap, bmp and bmpIcon are the same object, and
					// both Dispose calls act on it.
					Bitmap bmp = bmpIcon as Bitmap;
					if(bmp == null)
					{
						bmp = new Bitmap( bmpIcon);
					}

					// The icon handle is separate from the bitmap, so disposing both images
					// afterwards leaves it usable, and the caller owns it. If no image was found
					// at all, a zero handle is returned with kNoError.
					iconPtr = bmp.GetHicon();
					bmp.Dispose();
					bmpIcon.Dispose();
				}
				
				*phIcon = (HICON__*)iconPtr;
            }
			catch (Exception e)
			{
                err = DNError.DNErrorFromException(e);
                if (err != null)
                {
                    opStatus = DNError.ExtractErrorMsg(err, errStrOut);
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
			}
			return opStatus;
		}
        //====================================================================================================

		private unsafe int DNGetRuntimeLicenseKey(  LVAssembly* lvAssembly,  char* typeName,  char** pbstrLicenseKey, LStr ***errStrOut)
		{
            // pbstrLicenseKey must be non-null. The key is looked up in m_runtime by the type's
            // full name and returned as a newly allocated BSTR that the caller frees.
            if (pbstrLicenseKey == null)
            {
                return DNError.kDNBadArgErr;
            }
            int opStatus = DNError.kNoError;
            DNError err = null;
            try
            {
                Type classType = GetType(lvAssembly, new string(typeName));
                IntPtr p = DNObjUtils.ToBSTR(m_runtime.GetRuntimeLicenseKey(classType.FullName));
				*pbstrLicenseKey = (char *)p.ToPointer(); 
            }
            catch (Exception e)
            {
                err = DNError.DNErrorFromException(e);
                if (err != null)
                {
                    opStatus = DNError.ExtractErrorMsg(err, errStrOut);
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
            }
			return opStatus;
		}
        //====================================================================================================

			// Set the runtime license key for a type
		private unsafe int DNSetRuntimeLicenseKey(  LVAssembly* lvAssembly,  char* typeName,	 char* bstrLicenseKey,  LStr ***errStrOut)
		{
            // The incoming key is a BSTR. PtrToStringBSTR reads it by its length prefix and does
            // not free it, so the caller keeps ownership of that memory.
            if (bstrLicenseKey == null)
            {
                return DNError.kDNBadArgErr;
            }
            int opStatus = DNError.kNoError;
            DNError err = null;
            try
            {
                Type classType = GetType(lvAssembly, new string(typeName));
                IntPtr p = (IntPtr)bstrLicenseKey;
                string s = System.Runtime.InteropServices.Marshal.PtrToStringBSTR(p);
                m_runtime.SetRuntimeLicenseKey(classType.FullName, s);
            }
            catch (Exception e)
            {
                err = DNError.DNErrorFromException(e);
                if (err != null)
                {
                    opStatus = DNError.ExtractErrorMsg(err, errStrOut);
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
            }
			return opStatus;
		}

        //====================================================================================================
		// Invoke set/get for a property
        private unsafe int DNInvokeProperty( int invokeType, LVAssembly* lvAssembly, char* typeName, int objectId, char* propertyName, int* pParam, LVAssembly* lvPropTypeAssembly, char* propTypeName, int getProp, IlvTypeDescriptor **td,  LStr ***errStrOut)
        {
            // Sets or gets one property on the object behind objectId. *pParam carries a value
            // handle in and, after the call, a handle to the resulting value out, so the caller's
            // handle is replaced. *td is the descriptor passed for the property's value.
            int opStatus = DNError.kNoError;
            DNError err = null;
            object propObj = null;
            try
            {
                String propName = new string(propertyName);
                Type type = GetType(lvAssembly, new string(typeName));
                Type propType = GetType(lvPropTypeAssembly, new string(propTypeName));

                // The handle in *pParam is resolved before the call. For a get, it gives the
                // starting value that InvokeProperty may overwrite through ref.
                ObjectId id = new ObjectId(*pParam);
                propObj = id.Target;

                ObjectId objId = new ObjectId(objectId);
                Object obj = objId.Target;

                IntPtr pTd = (IntPtr)(*td);
                m_runtime.InvokeProperty( invokeType, type, obj, propName, propType, (getProp != 0) ,  ref propObj, pTd);
                *pParam = new ObjectId(propObj).ToNative();
            }
            catch (Exception e)
            {
                err = DNError.DNErrorFromException(e);
                if (err != null)
                {
                    opStatus = DNError.ExtractErrorMsg(err, errStrOut);
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
            }
            return opStatus;
        }

        //====================================================================================================
		// Invoke set/get for a field
        private unsafe int DNGetSetField( int invokeType, LVAssembly* lvAssembly, char* typeName, int objectId, char* fieldName, int* pParam, int getField, LStr ***errStrOut)
        {
            // Field counterpart of DNInvokeProperty: it needs no property type or descriptor. The
            // field name is converted inline, and *pParam is likewise replaced by a handle to the
            // resulting value.
            int opStatus = DNError.kNoError;
            DNError err = null;
			object fieldObj = null;
            try
            {
                ObjectId id = new ObjectId(*pParam);
                fieldObj = id.Target;

                Type type = GetType(lvAssembly, new string(typeName));

                ObjectId objId = new ObjectId(objectId);
                Object obj = objId.Target;

                m_runtime.GetSetField( invokeType, type, obj, new string(fieldName), (getField != 0) ,  ref fieldObj);
                *pParam = new ObjectId(fieldObj).ToNative();
            }
            catch (Exception e)
            {
                err = DNError.DNErrorFromException(e);
                if (err != null)
                {
                    opStatus = DNError.ExtractErrorMsg(err, errStrOut);
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
            }
            return opStatus;
        }

        //====================================================================================================
        // Invoke a method
        private unsafe int DNInvokeMethod( int invokeType, int objectId, char* methodName, int numParams, 
                                            int *paramFlagArray, byte **LVData, int nProps, char **propArr, 
                                            int *isField, char **wcharArr, IlvTypeDescriptor **tdrArr,  LStr ***errStrOut)
        {
            // Entries 0 to 2 of wcharArr name the type that owns the method (type name, assembly
            // name, assembly path), and each parameter then takes three more entries of the same
            // form. The dotted-property chain is read from propArr and tdrArr starting at index 3.
            int opStatus = DNError.kNoError;
            DNError err = null;
            object invokeObj = null;
            try
            {
                Type typeObject = GetType(new string(wcharArr[0]), 
                                          new string(wcharArr[1]), 
                                          new string(wcharArr[2]));

                ObjectId objId = new ObjectId(objectId);
                invokeObj = objId.Target;

                // With a dotted prefix such as Calendar.DisplayDate, GetDottedProp walks it first
                // and replaces typeObject and invokeObj with the last member's type and value.
                // invokeType is then reset to kDNNoInvoke, because the chain's first access has
                // already used it.
                if (nProps != 0)
                {
                    GetDottedProp(ref typeObject, ref invokeObj, nProps, &propArr[3], invokeType, isField, &tdrArr[3]);
                    invokeType = DNObjUtils.kDNNoInvoke;
                }

                Type[] paramTypeArray = new Type[numParams];
                Object[] paramObjArray = new Object[numParams];
                int[] paramFlags = new int[numParams];
                
				// Get the parameters
				int nStoreIndex = 0;
				// Parameter strings start after the owning type's three entries. Example:
				// numParams = 2 reads wcharArr[3..5] for parameter 0 and wcharArr[6..8] for
				// parameter 1.
				char** pWCharArr = &wcharArr[3];
				int numArgs = numParams*3;
				for (int i = 0; i < numArgs; i+=3)
				{
					char** pWChars = &pWCharArr[i];
					// pWCharArr[i+2] is the same entry as pWChars[2], the assembly path of this
					// parameter's type.
					paramTypeArray[nStoreIndex] = GetType( new String(pWChars[0]),
									     new String(pWChars[1]),
									     new String(pWCharArr[i+2]));
					++nStoreIndex;
				}
                
                for (int i = 0; i < numParams; i++)
                {
                    paramFlags[i] = paramFlagArray[i];
                    // Each parameter's native data is converted up front, whatever its direction
                    // flags.
                    DNConvertToDNType(LVData[i], tdrArr[i], paramTypeArray[i], out paramObjArray[i]);
                    // Change to ref type for out semantics
                    if (i > 0)
                    {
						// A parameter flagged kAfter without kBefore is output-only. It becomes a
						// by-ref type so the method lookup matches out parameters. Index 0 is
						// never changed.
						int tmp = paramFlags[i];
                        if (((tmp & DNObjUtils.kAfter) != 0 )&& ((tmp & DNObjUtils.kBefore) == 0))
                        {
                            paramTypeArray[i] = paramTypeArray[i].MakeByRefType();
                        }
					}
                }

                // The whole tdrArr pointer array is passed to InvokeMethod, not a single
                // descriptor.
                IntPtr pTd = (IntPtr)tdrArr; // This is an array of pointers to type descriptors
                m_runtime.InvokeMethod( invokeType, typeObject, invokeObj, new string(methodName),paramTypeArray, paramFlags, paramObjArray, pTd);

                // Process post invoke
                for (int i = 0; i < numParams; i++)
                {
                    // Each parameter flagged kAfter, including those also flagged kBefore, is
                    // written back into its native buffer. A null result is skipped by
                    // DNConvertToLVType, so that buffer keeps its old contents.
                    if ((paramFlags[i] & DNObjUtils.kAfter) != 0)
                    {
                        DNConvertToLVType(paramObjArray[i], LVData[i], tdrArr[i]);
                    }
                }
            }
            catch (Exception e)
            {
                err = DNError.DNErrorFromException(e);
                if (err != null)
                {
                    opStatus = DNError.ExtractErrorMsg(err, errStrOut);
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
            }
            return opStatus;
        }

        //====================================================================================================
        private unsafe int DNPropNodeSetGet( int objectId, 
                                             int invokeType,
                                             byte **LVData, 
                                             int  *isRead, 
                                             int *isFieldArr, 
                                             int numProplists, 
                                             int *listCount,
                                             char **wcharArr, 
                                             IlvTypeDescriptor **tdrArr, 
                                             LStr ***errStrOut)
        {
            // Runs numProplists lists against the object behind objectId. Each list is a chain of
            // listCount[k] members that ends in one property or field, which is read into
            // LVData[k] or written from it depending on isRead[k].
            int opStatus = DNError.kNoError;
            DNError err = null;
			int ctr = 0;

		    try
            {
				// src skips the owning type's three strings. From there each chain element takes
				// four strings: member name, type name, assembly name, assembly path.
				char** src = &wcharArr[3];
                Type typeObject = GetType(new string(wcharArr[0]), 
                                          new string(wcharArr[1]), 
                                          new string(wcharArr[2]));

				ObjectId objId = new ObjectId(objectId);

				int currStr = 0;   // Index of the current group of property strings
				int currField = 0; // Index into the field flags

				// Each list starts again from the original object and type, so lists do not build
				// on one another.
				while (ctr < numProplists) // for each Proplist
				{
					Type invokingType = typeObject;
					object invokeObj = objId.Target;
					Type propType = null;
					object value = null;

					// The first listCount-1 elements are path steps handled by GetDottedProp, and
					// the last element is the target.
					GetDottedProp(ref invokingType, ref invokeObj, (listCount[ctr]-1), &src[currStr], invokeType, &isFieldArr[currField], &tdrArr[currStr]);

					// Example: listCount = {3, 1} puts list 0's two path steps in src[0..7] and
					// its target in src[8..11], with field flag 2. List 1's target sits in
					// src[12..15], with field flag 3.
					currStr += (listCount[ctr]-1)*4;
					currField += listCount[ctr]-1;

					char** temp = &src[currStr];
					
					propType = GetType( new String(temp[1]),
								  new String(temp[2]),
								  new String(temp[3]));
					// For a write, the new value is converted from the native buffer before the
					// call. For a read, value starts as null and the call fills it.
					if(isRead[ctr] == 0)
					{
						 DNConvertToDNType(LVData[ctr], tdrArr[ctr], propType, out value);
					}

					// The caller's invokeType applies to the target only when the list has no path
					// steps. Otherwise GetDottedProp has already applied it to the first step.
					int listInvokeType = (listCount[ctr] == 1)? invokeType : DNObjUtils.kDNNoInvoke;

					// The flag at currField, the entry after the path steps' flags, chooses field
					// access over property access.
					if(isFieldArr[currField] != 0)
					{
						m_runtime.GetSetField( listInvokeType, invokingType, invokeObj, new string(temp[0]), (isRead[ctr] != 0) ,  ref value);
                    }
					else
					{
						propType = GetType( new String(temp[1]),
								  new String(temp[2]),
								  new String(temp[3]));
						IntPtr pTd = (IntPtr)tdrArr[ctr];
						m_runtime.InvokeProperty( listInvokeType, invokingType, invokeObj, new string(temp[0]), propType, (isRead[ctr] != 0) ,  ref value, pTd);
					}

					// Read results are copied back into the list's native buffer. A null result
					// leaves the buffer unchanged.
					if(isRead[ctr] != 0)
					{
						DNConvertToLVType(value, LVData[ctr], tdrArr[ctr]);
					}
					currField++;
					currStr += 4;
					ctr++;
				}

            }
            catch (Exception e)
            {
                err = DNError.DNErrorFromException(e);
                if (err != null)
                {
                    // The message gets the 1-based list number as a prefix. Example: a failure in
                    // the second list (ctr = 1) gets "(Arg :2) ".
                    err.PrefixMessage("(Arg :" + (ctr + 1) +") ");
                    opStatus = DNError.ExtractErrorMsg(err, errStrOut);
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
            }
            return opStatus;
        }
        //====================================================================================================
        // This function gets an object by querying through a multi level nested property or field.
        // Example: Search Calendar.DisplayDate.Date --> nProps = 2, invoking_type = Calendar
        // Retrieves the Date from the DisplayDate property contained in the Calendar object
        // invoking_type, invoking object are then updated for the next query if any.
        private unsafe void GetDottedProp( ref Type invokingType, ref Object invokingObject, int nProps, char **propArr, int invokeType, int* isField, IlvTypeDescriptor **td)
        {
            // Each step reads one member from invokingObject and makes the result the object for
            // the next step, so on return both ref arguments describe the last member read.
            int i = 0;

            Object objectArr = null;

            // nProps of zero or less leaves both ref arguments unchanged.
            if ( nProps > 0  ) 
            {
				// pPropArr starts two entries in, so pPropArr[-2] is the member name, pPropArr[-1]
				// the type name, and pPropArr[0] and pPropArr[1] the assembly name and path of the
				// member's type. It advances four entries per step.
				char** pPropArr = &propArr[2];
                // Do the searching through the nested properties...
                do
                {
                    Type type = GetType(new string(pPropArr[-1]),
                                        new string(pPropArr[0]),
                                        new string(pPropArr[1]));
                    // isField[i] chooses a field read over a property read for step i. Each step
                    // reads, as the true argument shows.
                    if (isField[i] != 0)
                    {
                        m_runtime.GetSetField( invokeType, invokingType, invokingObject, new string(pPropArr[-2]), true ,  ref objectArr);
                    }
                    else
                    {
                        IntPtr pTd = (IntPtr)(*td);
                        m_runtime.InvokeProperty( invokeType, invokingType, invokingObject, new string(pPropArr[-2]), type, true ,  ref objectArr, pTd);
                    }
                    invokingObject = objectArr;
                    invokingType = type;
                    // Only the first step gets the caller's invokeType. Later steps run with
                    // kDNNoInvoke.
                    invokeType = DNObjUtils.kDNNoInvoke;
                    ++i;
					pPropArr += 4;
                }
                while (i < nProps);
            }
        }

        //====================================================================================================
        // Register event
        private unsafe int DNRegisterEvent(  int bReg,  
											 LVAssembly* lvAssembly, 
											 char* typeName,  
											 int objectId,  
											 uint eType,  
		                                     uint eFlags,  
											 char* szEventName, 
											 void* vepp, 
											 void* cookie, 
											 void* userParam,  
											 LStr ***errStrOut)
        {
            int opStatus = DNError.kNoError;
            DNError err = null;
            try
            {

				String eventName = new String(szEventName);
                Type type = GetType(lvAssembly, new string(typeName));
                ObjectId objId = new ObjectId(objectId);
                IntPtr paramData = (IntPtr)userParam;
				IntPtr cookieIntPtr = (IntPtr)cookie;
				IntPtr vi_ref = (IntPtr)vepp;
                // A nonzero bReg registers and zero unregisters. eType and eFlags are cast to int,
                // and vepp, cookie and userParam are passed through as IntPtr without being read
                // here.
                m_runtime.RegisterEvent((bReg != 0), type, objId, (int)eType, (int)eFlags, eventName, vi_ref, cookieIntPtr, paramData);
            }
            catch (Exception e)
            {
                err = DNError.DNErrorFromException(e);
                if (err != null)
                {
                    opStatus = DNError.ExtractErrorMsg(err, errStrOut);
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
            }
            return opStatus;
        }

        //====================================================================================================
        private unsafe int DNGetTypeInfoForObject(  int objectId,  LVTypeInfo* pTypeInfo, LStr ***errStrOut)
        {
            int opStatus = DNError.kNoError;
            DNError err = null;
            try
            {
                IntPtr ptInfo = (IntPtr)pTypeInfo;
                ObjectId id = new ObjectId(objectId);
                // m_runtime fills the caller's LVTypeInfo for the object behind objectId. The
                // caller releases it with DNFreeLVTypeInfo.
                m_runtime.GetTypeInfoForObject(id,  ptInfo);
            }
            catch (Exception e)
            {
                err = DNError.DNErrorFromException(e);
                if (err != null)
                {
                    opStatus = DNError.ExtractErrorMsg(err,errStrOut);
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
            }
            return opStatus;
        }

        //====================================================================================================
        private unsafe int DNFreeLVTypeInfo( LVTypeInfo* pTypeInfo)
        {
            // A null pointer is accepted as success. With no error-text parameter, errors return
            // only the DNError code.
            if (pTypeInfo == null)
            {
                return DNError.kNoError;
            }
            int opStatus = DNError.kNoError;
            DNError err = null;
            try
            {
                IntPtr ptInfo = (IntPtr)pTypeInfo;
                m_runtime.FreeTypeInfo( ptInfo);

            }
            catch (Exception e)
            {
                err = DNError.DNErrorFromException(e);
                if (err != null)
                {
                    opStatus = err.ErrorCode;
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
            }
            return opStatus;
        }

        //====================================================================================================
        private unsafe int DNGetIUnknownForObject(  int objectId,  IUnknown** ppIUnknown, LStr ***errStrOut)
        {
            int opStatus = DNError.kNoError;
            DNError err = null;
            try
            {
                ObjectId id = new ObjectId(objectId);
                // Writes the pointer produced by m_runtime.GetIUnknownForObject as the native
                // IUnknown*.
                IntPtr pun = m_runtime.GetIUnknownForObject(id);
                *ppIUnknown = (IUnknown*)pun;
            }
            catch (Exception e)
            {
                err = DNError.DNErrorFromException(e);
                if (err != null)
                {
                    opStatus = DNError.ExtractErrorMsg(err,errStrOut);
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
            }
            return opStatus;
        }

        //====================================================================================================
        private unsafe int DNGetObjectForIUnknown(   IUnknown* pIUnknown,  int* pObjectId, LStr ***errStrOut)
        {
            int opStatus = DNError.kNoError;
            DNError err = null;
            try
            {
                // The reverse of DNGetIUnknownForObject: the COM pointer becomes an object handle
                // written to *pObjectId.
                IntPtr unkn = (IntPtr)pIUnknown;
                *pObjectId = (m_runtime.GetObjectForIUnknown(unkn)).ToNative();
            }
            catch (Exception e)
            {
                err = DNError.DNErrorFromException(e);
                if (err != null)
                {
                    opStatus = DNError.ExtractErrorMsg(err,errStrOut);
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
            }
            return opStatus;
        }

        //====================================================================================================
        // Internal function ONLY
        private unsafe void DNConvertToDNType(void* pLvData, IlvTypeDescriptor* td, Type type, out Object pDNData)
        {
            // Gives back the managed object itself, not a handle, for use inside DNInvokeMethod
            // and DNPropNodeSetGet. Exceptions propagate to those callers' catch blocks.
            IntPtr ptd = (IntPtr)td;
            IntPtr pLVd = (IntPtr)pLvData;
            pDNData = m_runtime.ConvertToDNTypeNew(pLVd, ptd, type);
        }

        //====================================================================================================
        private unsafe int DNConvertToDNType(void* pLvData, IlvTypeDescriptor* td, LVAssembly* lvAssembly, char* typeName, int* pDNData, LStr ***errStrOut)
        {
            int opStatus = DNError.kNoError;
            DNError err = null;
            try
            {
                Type type =  null;
                // A null typeName leaves the target type null, and ConvertToDNType receives null.
                // The converted object is returned to the caller as a handle in *pDNData.
                if (typeName != null)
                {
                    type = GetType(lvAssembly, new string(typeName));
                }
                IntPtr ptd = (IntPtr)td;
                IntPtr pLVd = (IntPtr)pLvData;
                ObjectId id = m_runtime.ConvertToDNType(pLVd, ptd, type);
                *pDNData = id.ToNative();

            }
            catch (Exception e)
            {
                err = DNError.DNErrorFromException(e);
                if (err != null)
                {
                    opStatus = DNError.ExtractErrorMsg(err,errStrOut);
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
            }
            return opStatus;
        }

        //====================================================================================================
        // Internal function ONLY
        private unsafe void DNConvertToLVType(object pDNDataObject, void* pLvData, IlvTypeDescriptor* td)
        {
            // A null managed value is skipped, so the native buffer keeps whatever it held.
            if (pDNDataObject != null)
            {
                IntPtr ptd = (IntPtr)td;
                IntPtr pLVd = (IntPtr)pLvData;
                m_runtime.ConvertToLVTypeNew(pDNDataObject, pLVd, ptd);
            }
        }

        //====================================================================================================
        private unsafe int DNIsDownCastOK(  int objectId,  LVAssembly* lvAssembly, char* typeName, int* isOK, LStr ***errStrOut)
        {
            int opStatus = DNError.kNoError;
            DNError err = null;
            try
            {
                // *isOK becomes kTrue when m_runtime.IsDownCastOK reports that the object behind
                // objectId fits the named type.
                Type type = GetType(lvAssembly, new string(typeName));
                ObjectId id = new ObjectId(objectId);
                *isOK = (m_runtime.IsDownCastOK(id, type))? DNObjUtils.kTrue : DNObjUtils.kFalse;

            }
            catch (Exception e)
            {
                err = DNError.DNErrorFromException(e);
                if (err != null)
                {
                    opStatus = DNError.ExtractErrorMsg(err,errStrOut);
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
            }
            return opStatus;
        }

        //====================================================================================================
        private int DNCloseInstance( int instance, int removeObjFromSyncInvokeTable)
        {
            int opStatus = DNError.kNoError;
            DNError err = null;
            // Handle 0 is treated as no object and succeeds without calling m_runtime.
            if (instance == 0)
            {
                return opStatus;
            }
            try
            {
                ObjectId id = new ObjectId(instance);
                m_runtime.FreeInstance(id, removeObjFromSyncInvokeTable);
            }
            catch (Exception e)
            {
                err = DNError.DNErrorFromException(e);
                if (err != null)
                {
                    // No errStrOut is passed here, so only the code is returned.
                    opStatus = DNError.ExtractErrorMsg(err, null);
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
            }
            return opStatus;
        }
        //====================================================================================================
        unsafe int DNCreateLicenseContext( int *licenseContext, int usageMode, LStr ***errStrOut)
        {
            int opStatus = DNError.kNoError;
            DNError err = null;
            try
            {
                // usageMode 0 means Designtime, and any other value Runtime. For example, 1 gives
                // LicenseUsageMode.Runtime.
                LicenseUsageMode mode = (usageMode == 0)? LicenseUsageMode.Designtime: LicenseUsageMode.Runtime;
                LVLicenseContext lvLicenseContext = new LVLicenseContext(mode);
                ObjectId id = new ObjectId(lvLicenseContext);
                // A null pointer still creates the context, but no handle is returned for it.
                // DNDestroyLicenseContext later frees the handle.
                if (licenseContext != null)
                {
                    *licenseContext = id.ToNative();
                }
            }
            catch (Exception e)
            {
                err = DNError.DNErrorFromException(e);
                if (err != null)
                {
                    opStatus = DNError.ExtractErrorMsg(err, errStrOut);
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
            }
            return opStatus;
        }

        //====================================================================================================
        private unsafe int DNDestroyLicenseContext( int licenseContext, LStr ***errStrOut)
        {
            int opStatus = DNError.kNoError;
            DNError err = null;
            try
            {
                // Handle 0 is ignored and reported as success.
                if (licenseContext != 0)
                {
                    ObjectId objId = new ObjectId(licenseContext);
                    objId.Free();
                }
            }
            catch (Exception e)
            {
                err = DNError.DNErrorFromException(e);
                if (err != null)
                {
                    opStatus = DNError.ExtractErrorMsg(err, errStrOut);
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
            }
            return opStatus;
        }

        //====================================================================================================
        // Get the license key saved in a license context for a type
        private unsafe int DNGetSavedLicenseKey( int licenseContext, LVAssembly* lvAssembly, char* typeName, char** bstrLicenseKey, LStr ***errStrOut)
        {
            int opStatus = DNError.kNoError;
            DNError err = null;
            try
            {
                // If the handle is 0, the out pointer is null, or the handle has no target,
                // nothing is written and kNoError is returned, so the status alone does not show
                // whether a key was produced.
                if (licenseContext != 0 && bstrLicenseKey != null)
                {
                    ObjectId objId = new ObjectId(licenseContext);
                    LVLicenseContext obj = (LVLicenseContext)objId.Target;
                    if (obj != null)
                    {
                        Type classType = GetType(lvAssembly, new string(typeName));
						// Looked up by the type's FullName. The result is a new BSTR owned by the
						// caller.
						IntPtr p=DNObjUtils.ToBSTR(obj.GetSavedLicenseKey(classType.FullName));
						*bstrLicenseKey = (char *)p.ToPointer(); 
                    }
                }
            }
            catch (Exception e)
            {
                err = DNError.DNErrorFromException(e);
                if (err != null)
                {
                    opStatus = DNError.ExtractErrorMsg(err, errStrOut);
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
            }

            return opStatus;
        }

        //====================================================================================================
        // Save a license key for a type in a license context
        private unsafe int DNSetSavedLicenseKey( int licenseContext,  LVAssembly* lvAssembly, char* typeName, char* bstrLicenseKey, LStr ***errStrOut)
        {
            // A null key is rejected first. After that, a 0 handle or a handle without a target
            // succeeds without storing anything.
            if (bstrLicenseKey == null)
            {
                return DNError.kDNBadArgErr;
            }

            int opStatus = DNError.kNoError;
            DNError err = null;
            try
            {
                if (licenseContext != 0)
                {
                    ObjectId objId = new ObjectId(licenseContext);
                    LVLicenseContext obj = (LVLicenseContext)objId.Target;
                    if (obj != null)
                    {
                        Type classType = GetType(lvAssembly, new string(typeName));
						IntPtr p = (IntPtr)bstrLicenseKey;
						string s = System.Runtime.InteropServices.Marshal.PtrToStringBSTR(p);                        
						// The key is read from the BSTR without freeing it. SetSavedLicenseKey
						// takes the Type itself, while the get path passes its FullName.
						obj.SetSavedLicenseKey(classType, s);
                    }
                }
            }
            catch (Exception e)
            {
                err = DNError.DNErrorFromException(e);
                if (err != null)
                {
                    opStatus = DNError.ExtractErrorMsg(err, errStrOut);
                }
                else
                {
                    opStatus = DNError.kDNUnknownErr;
                }
            }
            return opStatus;
        }

        //====================================================================================================
        // This method registers the .Net Remoting channel    
        private void RegisterForDotNetRemoting()
        {
            // Both directions use the binary formatter. The server side uses TypeFilterLevel.Full,
            // so incoming calls may deserialize any serializable type, including object
            // references.
            BinaryClientFormatterSinkProvider clientSinkProvider = new BinaryClientFormatterSinkProvider();
            BinaryServerFormatterSinkProvider serverSinkProvider = new BinaryServerFormatterSinkProvider();
            serverSinkProvider.TypeFilterLevel = System.Runtime.Serialization.Formatters.TypeFilterLevel.Full;

            // A new GUID on each call makes the port and channel names unique, and the process id
            // is appended to the port name, so it ends in "@<guid>@<pid>".
            Guid uniqueGuid = System.Guid.NewGuid();
            string closePortNumber = uniqueGuid.ToString();
            string processId = Convert.ToString(System.Diagnostics.Process.GetCurrentProcess().Id);

            Hashtable ipcServerProperties = new Hashtable();
            ipcServerProperties.Add("portName", "NationalInstruments_LabVIEW_Server_IpcChannel_portName" + "@" + closePortNumber + "@" + processId);
            ipcServerProperties.Add("name", "NationalInstruments_LabVIEW_Server_IpcChannel_channelName" + "@" + closePortNumber);
            // Only the account this process runs under may connect to the pipe
            ipcServerProperties.Add("authorizedGroup", WindowsIdentity.GetCurrent().Name);
            IpcChannel channel = new IpcChannel(ipcServerProperties, clientSinkProvider , serverSinkProvider );
            m_channel = channel;
            // Registered with ensureSecurity set to false. The channel is kept in m_channel.
            ChannelServices.RegisterChannel(channel, false);
        }
        //CAR 202918 - Making this unsafe probably will remove a related AccessViolationException
        private unsafe IntPtr GetFunctionPointerForDelegate(Delegate d)
        {
            // strncpy with a zero length returns its destination, which the marshaller
            // has turned into the delegate's native function pointer
            return (IntPtr)strncpy(d, IntPtr.Zero, 0);
        }

        /// <summary>
        /// Declared cdecl to match the C runtime export. The first parameter is typed Delegate, so
        /// the marshaller passes the delegate's native function pointer as the destination, and a
        /// zero count copies nothing.
        /// </summary>
        [DllImport("MSVCRT.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "strncpy")]
        private static extern unsafe void* strncpy(Delegate pd, IntPtr src, int size);
    }
}
