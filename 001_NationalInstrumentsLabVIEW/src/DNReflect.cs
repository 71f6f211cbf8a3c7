using System;
using System.Collections;
using System.Reflection;
using System.Runtime.InteropServices;

namespace NationalInstruments.LabVIEW
{
    /// <summary>
    /// <para>
    /// This class is the main class for reflecting a set of Assemblies to
    /// extract exported methods for display on the LabVIEW block diagram.
    /// </para>
    /// </summary>

    public sealed partial class DNReflect
    {
        // Marshaled from LabVIEW:
        // typedef struct
        // {
        //     DNUnicodeString *pAssemblyName;
        //     DNUnicodeString *pAssemblyPath;
        // } LVAssembly;
        public static unsafe void GetAssembly(Assembly assembly, LVAssembly* pAssembly)
        {
            if (pAssembly != null)
            {
                try
                {
                    pAssembly->pAssemblyName = DNObjUtils.ToUnicodeString(assembly.FullName);
                    pAssembly->pAssemblyPath = DNObjUtils.ToUnicodeString(DNObjUtils.GetAssemblyPath(assembly));
                }
                catch (Exception)
                {
                    FreeAssembly(pAssembly);
                    throw;
                }
            }
        }

        // Marshaled from LabVIEW:
        // typedef struct
        // {
        //     DNUnicodeString *pAssemblyName;
        //     DNUnicodeString *pAssemblyPath;
        // } LVAssembly;
        public static unsafe void GetAssembly(AssemblyName assemblyName, LVAssembly* pAssembly)
        {
            if (pAssembly != null)
            {
                try
                {
                    pAssembly->pAssemblyName = DNObjUtils.ToUnicodeString(assemblyName.FullName);
                    pAssembly->pAssemblyPath = null;
                }
                catch (Exception)
                {
                    FreeAssembly(pAssembly);
                    throw;
                }
            }
        }

        // Marshaled from LabVIEW:
        // typedef struct
        // {
        //     DNUnicodeString *pAssemblyName;
        //     DNUnicodeString *pAssemblyPath;
        // } LVAssembly;
        public static unsafe void FreeAssembly(LVAssembly* pAssembly)
        {
            if (pAssembly != null)
            {
                if (pAssembly->pAssemblyName != null)
                {
                    DNObjUtils.FreeUnicodeString(pAssembly->pAssemblyName);
                    pAssembly->pAssemblyName = null;
                }

                if (pAssembly->pAssemblyPath != null)
                {
                    DNObjUtils.FreeUnicodeString(pAssembly->pAssemblyPath);
                    pAssembly->pAssemblyPath = null;
                }
            }
        }

        /// <summary>
        /// This function fills the display information of the assembly specified
        /// </summary>
        /// <param name="assembly">
        /// Assembly that is to be probed.
        /// </param>
        /// <param name="pAssembly">
        /// The structure that receives the assembly's display information.
        /// </param>
        // Marshaled from LabVIEW
        // typedef struct
        // {
        //     DNUnicodeString* pAssemblyName;
        //     DNUnicodeString* pAssemblyVersion;
        //     DNUnicodeString* pAssemblyPath;
        //     DNUnicodeString* pAssemblyCodeBase;
        //     DNUnicodeString* pAssemblyPublicKey;
        //     DNUnicodeString* pAssemblyCultureInfo;
        // }LVAssemblyInfoForDisplay;
        public static unsafe void GetAssemblyInfoForDisplay(Assembly assembly, LVAssemblyInfoForDisplay* pAssembly)
        {
            if (pAssembly != null)
            {
                if (assembly != null)
                {
                    try
                    {
                        string name = null;
                        string version = null;
                        string culture = null;
                        string publicKeyToken = null;
                        DNObjUtils.ParseAssemblyName(assembly.FullName, ref name, ref version, ref culture, ref publicKeyToken);
                        pAssembly->pAssemblyName = DNObjUtils.ToUnicodeString(name);
                        pAssembly->pAssemblyVersion = DNObjUtils.ToUnicodeString(version);
                        pAssembly->pAssemblyCultureInfo = DNObjUtils.ToUnicodeString(culture);
                        pAssembly->pAssemblyPublicKey = DNObjUtils.ToUnicodeString(publicKeyToken);
                        pAssembly->pAssemblyPath = DNObjUtils.ToUnicodeString(assembly.Location);
                        pAssembly->pAssemblyCodeBase = DNObjUtils.ToUnicodeString(assembly.CodeBase);
                    }
                    catch (Exception)
                    {
                        FreeAssemblyInfoForDisplay(pAssembly);
                        throw;
                    }
                }
            }
        }

        /// <summary>
        /// This function frees the assembly info data
        /// </summary>
        public static unsafe void FreeAssemblyInfoForDisplay(LVAssemblyInfoForDisplay* pAssemblyInfo)
        {
            if (pAssemblyInfo != null)
            {
                if (pAssemblyInfo->pAssemblyName != null)
                {
                    DNObjUtils.FreeUnicodeString(pAssemblyInfo->pAssemblyName);
                    pAssemblyInfo->pAssemblyName = null;
                }

                if (pAssemblyInfo->pAssemblyCodeBase != null)
                {
                    DNObjUtils.FreeUnicodeString(pAssemblyInfo->pAssemblyCodeBase);
                    pAssemblyInfo->pAssemblyCodeBase= null;
                }

                if (pAssemblyInfo->pAssemblyPath != null)
                {
                    DNObjUtils.FreeUnicodeString(pAssemblyInfo->pAssemblyPath);
                    pAssemblyInfo->pAssemblyPath = null;
                }

                if (pAssemblyInfo->pAssemblyVersion != null)
                {
                    DNObjUtils.FreeUnicodeString(pAssemblyInfo->pAssemblyVersion);
                    pAssemblyInfo->pAssemblyVersion = null;
                }

                if (pAssemblyInfo->pAssemblyPublicKey != null)
                {
                    DNObjUtils.FreeUnicodeString(pAssemblyInfo->pAssemblyPublicKey);
                    pAssemblyInfo->pAssemblyPublicKey = null;
                }

                if (pAssemblyInfo->pAssemblyCultureInfo != null)
                {
                    DNObjUtils.FreeUnicodeString(pAssemblyInfo->pAssemblyCultureInfo);
                    pAssemblyInfo->pAssemblyCultureInfo = null;
                }
            }
        }

        public static unsafe void FreeTypeInfo(LVTypeInfo *pTypeInfo)
        {
            DNObjUtils.FreeTypeInfo(pTypeInfo);
        }

        // pMethList is an output
        public static unsafe void GetMethodsOrConstrsInClass(
            Type type,
            LVMethList* pMethList,
            [MarshalAs(UnmanagedType.U1)]
                bool bLoadMeths)
        {
            int i, num_methods;
            int numOfProps;
            MethodInfo methInfo;
            ConstructorInfo[] constrInfoArr = null;
            MethodInfo[] methInfoArr = null;
            PropertyInfo[] allPropList = null;
            PropertyInfo propertyInfo;
            MethodInfo tmpmethInfo;
            ConstructorInfo constrInfo;

            // When listing the constructors of a value type, the type itself is added as a method too.
            // This is done so that the type can be initialized by calling default constructor.
            ArrayList parentClasses;
            ArrayList classMethods;
            ArrayList classProperties;
            ArrayList listPropertyMethods = new ArrayList();
            int parentIndex;
            bool canCheckGenerics = true;


            if (m_IsGenericMethodDefinitionInfo == null)
            {
                // This property was added to .NET in .NET 2.0,
                // so if this isn't a .NET 2.0 CLR, we can't check for generic methods.
                // In this case, we docilely ignore the property and don't return anything special for generic methods.
                // LabVIEW will not be able to call these methods, anyway.
                canCheckGenerics = false;
            }

            if (bLoadMeths)
            {
                if (type.IsInterface)
                {
                    // attempt to get all the methods in the interface and any bases
                    parentClasses = new ArrayList();
                    parentClasses.Add(type);

                    GetBaseClasses(type, parentClasses);

                    classMethods = new ArrayList();
                    classProperties = new ArrayList();

                    for (parentIndex = 0; parentIndex < parentClasses.Count; parentIndex++)
                    {
                        Type parentClass = (Type)parentClasses[parentIndex];
                        int methodIndex, PropIndex;

                        MethodInfo[] parentmethInfoArr = parentClass.GetMethods();
                        for (methodIndex = 0; methodIndex < parentmethInfoArr.Length; methodIndex++)
                        {
                            if (!classMethods.Contains(parentmethInfoArr[methodIndex]))
                            {
                                classMethods.Add(parentmethInfoArr[methodIndex]);
                            }
                        }

                        PropertyInfo[] parentPropertyInfoArr = parentClass.GetProperties();
                        for (PropIndex = 0; PropIndex < parentPropertyInfoArr.Length; PropIndex++)
                        {
                            if (!classProperties.Contains(parentPropertyInfoArr[PropIndex]))
                            {
                                classProperties.Add(parentPropertyInfoArr[PropIndex]);
                            }
                        }
                    }

                    // Now let's fill all the arrays
                    methInfoArr = (MethodInfo[])classMethods.ToArray(typeof(MethodInfo));
                    num_methods = methInfoArr.Length;

                    allPropList = (PropertyInfo[])classProperties.ToArray(typeof(PropertyInfo));
                    numOfProps = allPropList.Length;
                }
                else
                {
                    methInfoArr = type.GetMethods();
                    num_methods = methInfoArr.Length;

                    allPropList = type.GetProperties();
                    numOfProps = allPropList.Length;
                }

                // Collect the accessors of the indexed properties
                int propertyListIndex = 0;
                if (propertyListIndex < numOfProps)
                {
                    do
                    {
                        propertyInfo = allPropList[propertyListIndex];
                        if (propertyInfo.GetIndexParameters().Length != 0)
                        {
                            tmpmethInfo = propertyInfo.GetGetMethod();
                            if (tmpmethInfo != null)
                            {
                                listPropertyMethods.Add(tmpmethInfo);
                            }
                            tmpmethInfo = propertyInfo.GetSetMethod();
                            if (tmpmethInfo != null)
                            {
                                listPropertyMethods.Add(tmpmethInfo);
                            }
                        }
                        propertyListIndex++;
                    }
                    while (propertyListIndex < numOfProps);
                }
            }
            else    // constructors
            {
                constrInfoArr = type.GetConstructors();
                num_methods = constrInfoArr.Length;
            }

            // Create the structure to be returned
            pMethList->iMethLStIndex = 0;   // LVMethodListIndex
            if (!bLoadMeths && type.IsValueType)
            {
                pMethList->pMepList = DNObjUtils.Malloc((uint)((num_methods + 1) * sizeof(LVMethod*)));
                AddMethod(pMethList, type.Name, type, null, 0);
            }
            else
            {
                pMethList->pMepList = DNObjUtils.Malloc((uint)(num_methods * sizeof(LVMethod*)));
            }

            for (i = 0; i < num_methods; ++i)
            {
                int methodFlags;

                if (bLoadMeths)
                {
                    methInfo = methInfoArr[i];
                    bool IsPropertyAccessor = methInfo.IsSpecialName && listPropertyMethods.IndexOf(methInfo) >= 0;

                    if (methInfo.IsPublic && !methInfo.IsConstructor &&
                       (!methInfo.IsSpecialName || IsPropertyAccessor) &&     // methInfo.IsSpecialname = true, when Property Accessor, Event Accessor Or, Operator Overloading
                       (!canCheckGenerics || !IsGeneric(methInfo)))              // We do not like generics
                    {
                        methodFlags = (methInfo.IsStatic ? kMemberStatic : 0);
                        AddMethod(pMethList, methInfo.Name, methInfo.ReturnType, methInfo.GetParameters(), methodFlags);
                    }
                } // End loadMeths
                else
                {
                    constrInfo = constrInfoArr[i];
                    if (constrInfo.IsPublic)
                    {
                        if (!canCheckGenerics || !IsGeneric(constrInfo))  // We do not like generics
                        {
                            methodFlags = (constrInfo.IsStatic ? kMemberStatic : 0);

                            AddMethod(pMethList, type.Name, type, constrInfo.GetParameters(), methodFlags);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// This function lists all the methods or constructors in the type specified.
        /// Each MethodInfo instance will be contained in an instance of
        /// LVMethod and an array of such LVMethod objects is being returned.
        /// </summary>
        /// <param name="type">
        /// The type or class name that is to be reflected.
        /// </param>
        /// <param name="ppMethList">
        /// Receives the newly allocated method list.
        /// </param>
        /// <param name="bLoadMeths">
        /// True to list the methods, false to list the constructors.
        /// </param>
        // Marshaled from LabVIEW:
        // typedef struct
        // {
        //     Int32              iMethLStIndex;
        //     LVMethod**         pMepList;
        // } LVMethList;
        public static unsafe void ListMethodsInClass(
            Type type,
            LVMethList** ppMethList,
            [MarshalAs(UnmanagedType.U1)]
                bool bLoadMeths)
        {
            if (type == null)
            {
                throw new ArgumentNullException("type");
            }

            LVMethList *pMethList = (LVMethList*)DNObjUtils.Calloc((uint)sizeof(LVMethList));
            *ppMethList = pMethList;
            GetMethodsOrConstrsInClass(type, pMethList, bLoadMeths);
        }

        public static unsafe void ListPropsInClass(
            Type type,
            LVPropList** ppPropList)
        {
            if (type == null)
            {
                throw new ArgumentNullException("type");
            }

            LVPropList *pPropList = (LVPropList*)DNObjUtils.Calloc((uint)sizeof(LVPropList));
            *ppPropList = pPropList;
            GetPropertiesInClass(type, pPropList);
        }

        public static unsafe void ListEventsInClass(
            Type type,
            LVEventList** ppEventList)
        {
            if (type == null)
            {
                throw new ArgumentNullException("type");
            }

            LVEventList *pEventList = (LVEventList*)DNObjUtils.Calloc((uint)sizeof(LVEventList));
            *ppEventList = pEventList;
            GetEventsInClass(type, pEventList);
        }

        private static void GetBaseClasses(Type myType, ArrayList collection)
        {
            if (myType != null)
            {
                Type parentType = myType.BaseType;
                if (parentType != null)
                {
                    collection.Add(parentType);
                    GetBaseClasses(parentType, collection);
                }

                Type[] interfacesArray = myType.GetInterfaces();
                int interfaceIndex;
                for (interfaceIndex = 0; interfaceIndex < interfacesArray.Length; interfaceIndex++)
                {
                    if (!collection.Contains(interfacesArray[interfaceIndex]))
                    {
                        collection.Add(interfacesArray[interfaceIndex]);
                    }
                    GetBaseClasses(interfacesArray[interfaceIndex], collection);
                }
            }
        }

        private static void GetNestedType(Type declaringType, ref string nestedTypeName)
        {
            if (declaringType != null)
            {
                nestedTypeName = declaringType.Name + "+" + nestedTypeName;
                if ((declaringType.MemberType & MemberTypes.NestedType) == MemberTypes.NestedType)
                {
                    GetNestedType(declaringType.DeclaringType, ref nestedTypeName);
                }
            }
        }

        private static unsafe LVParamInfo* GetParameterInfo(string parameterName, Type parameterType, int parameterFlags)
        {
            LVParamInfo *pParam = (LVParamInfo*)DNObjUtils.Calloc((uint)sizeof(LVParamInfo));
            pParam->pParamName = DNObjUtils.ToUnicodeString(parameterName);
            pParam->iParamFlags = parameterFlags;
            DNObjUtils.FillTypeInfo(parameterType, &pParam->paramTypeInfo);
            return pParam;
        }

        private static unsafe LVParamInfo *GetParameterInfo(ParameterInfo parameterInfo)
        {
            int paramFlags = 0;
            string paramName = parameterInfo.Name;

            if (paramName == null || paramName.Length == 0)
            {
                paramName = "p" + parameterInfo.Position;
            }

            Type paramType = parameterInfo.ParameterType;
            if (paramType.IsByRef)
            {
                paramFlags = (parameterInfo.IsOut) ? s_kParamFlagOut : 0;

                if (parameterInfo.IsIn)
                {
                    paramFlags |= s_kParamFlagIn;
                }

                // passed by ref, but whether in or out is unknown
                if (paramFlags == 0)
                {
                    paramFlags = s_kParamFlagIn | s_kParamFlagOut;
                }
            }
            else
            {
                paramFlags = s_kParamFlagIn;
            }

            // pass-by-val && arg isn't a value type (i.e. a struct)
            // && the runtime will make a copy && it's not a string (like a value type, strings are immutable)
            if ((paramFlags & s_kParamFlagOut) == 0 && !paramType.IsValueType &&
                LVConvert.CreatesCopy(paramType) && !paramType.Equals(typeof(System.String)))
            {
                paramFlags |= s_kParamFlagCopy;
            }

            if (parameterInfo.IsLcid)
            {
                paramFlags |= s_kParamFlagLCID;
            }

            if (parameterInfo.IsOptional)
            {
                paramFlags |= s_kParamFlagOptional;
            }

            LVParamInfo *pParam = (LVParamInfo*)DNObjUtils.Calloc((uint)sizeof(LVParamInfo));
            pParam->pParamName = DNObjUtils.ToUnicodeString(paramName);
            pParam->iParamFlags = paramFlags;
            DNObjUtils.FillTypeInfo(paramType, &pParam->paramTypeInfo);
            return pParam;
        }

        // Check the API compat of anything added to this list.
        private const int s_kParamFlagIn = 0x00000001;
        private const int s_kParamFlagOut = 0x00000002;
        private const int s_kParamFlagLCID = 0x00000004;
        private const int s_kParamFlagOptional = 0x00000010;
        private const int s_kParamFlagCopy = 0x00000020;

        private static PropertyInfo m_IsGenericTypeDefinitionInfo = typeof(Type).GetProperty("IsGenericTypeDefinition", BindingFlags.Instance | BindingFlags.Public);
        private static PropertyInfo m_IsGenericMethodDefinitionInfo = typeof(MethodBase).GetProperty("IsGenericMethodDefinition", BindingFlags. Instance | BindingFlags.Public);
    }
}
