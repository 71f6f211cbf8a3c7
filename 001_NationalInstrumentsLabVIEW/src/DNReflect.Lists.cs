/*
 * The listings that LabVIEW browses .NET with: assemblies, namespaces and classes, methods,
 * properties and events, each built in native memory with DNObjUtils.Malloc/Calloc and released
 * by its matching Free method.
 */
using System;
using System.Collections;
using System.IO;
using System.Reflection;

namespace NationalInstruments.LabVIEW
{
    public sealed partial class DNReflect
    {
        // Class flags; a non-zero flags argument to ListNameSpaces keeps the classes with all of them.
        public const int kClassCreatable = 0x01;
        /// <summary>
        /// The flags combine: an enum gets Creatable|ValueType|Enum = 0x07, and an interface gets
        /// only 0x08, because IsAbstract is true for it and Abstract is kept for non-interfaces.
        /// </summary>
        public const int kClassValueType = 0x02;
        public const int kClassEnum = 0x04;
        public const int kClassInterface = 0x08;
        public const int kClassAbstract = 0x10;
        /// <summary>
        /// This flag is set for System.Windows.Forms.Control itself and for every type derived from
        /// it.
        /// </summary>
        public const int kClassControl = 0x20;

        // Property and event flags; kMemberStatic is the static flag of methods too.
        public const int kMemberReadable = 0x01;
        /// <summary>
        /// For example, a read-write instance property is 0x03, and a const or static readonly
        /// field is Field|Readable|Static = 0x0D.
        /// </summary>
        public const int kMemberWritable = 0x02;
        public const int kMemberField = 0x04;
        public const int kMemberStatic = 0x08;

        // The assemblies by full name, as GetAssembly(AssemblyName, LVAssembly*) fills them.
        private static unsafe LVAssemblyList* NewAssemblyList(IList names)
        {
            // Calloc zeroes the list, so count starts at 0 and also serves as the loop index. It
            // therefore always equals the number of entries filled.
            LVAssemblyList* pList = (LVAssemblyList*)DNObjUtils.Calloc((uint)sizeof(LVAssemblyList));
            pList->pAssemblies = (LVAssembly*)DNObjUtils.Calloc((uint)(names.Count * sizeof(LVAssembly)));
            for (; pList->count < names.Count; pList->count++)
            {
                // Each item must be an AssemblyName. The GAC's ArrayList and the AssemblyName[] of
                // references both arrive here through IList.
                GetAssembly((AssemblyName)names[pList->count], &pList->pAssemblies[pList->count]);
            }
            return pList;
        }

        // Every assembly in the global assembly cache: under Mono, the gac folder beside the
        // framework's assemblies.
        public static unsafe LVAssemblyList* ListGACAssemblies()
        {
            // Two GetDirectoryName calls climb from the core library's file to the folder above
            // its version folder. For example, .../mono/4.5/mscorlib.dll gives .../mono/gac.
            string gac = Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(typeof(object).Assembly.Location)), "gac");
            ArrayList names = new ArrayList();
            // If there is no gac folder, the result is an empty list with count 0.
            if (Directory.Exists(gac))
            {
                foreach (string file in Directory.GetFiles(gac, "*.dll", SearchOption.AllDirectories))
                {
                    try
                    {
                        // GetAssemblyName reads the file's manifest without loading it. DLLs that
                        // are not .NET assemblies throw BadImageFormatException and are skipped,
                        // while any other exception propagates.
                        names.Add(AssemblyName.GetAssemblyName(file));
                    }
                    catch (BadImageFormatException)
                    {
                    }
                }
            }
            return NewAssemblyList(names);
        }

        /// <summary>
        /// The listing comes from the assembly's manifest references, so the referenced assemblies
        /// are not loaded here.
        /// </summary>
        public static unsafe LVAssemblyList* GetReferencedAssemblies(Assembly assembly)
        {
            return NewAssemblyList(assembly.GetReferencedAssemblies());
        }

        /// <summary>
        /// The method takes the caller's pointer by address so it can clear it. A null or
        /// already-cleared pointer does nothing, so a second call is harmless.
        /// </summary>
        public static unsafe void FreeAssemblyList(LVAssemblyList** ppAssemblyList)
        {
            LVAssemblyList* pList = (ppAssemblyList == null) ? null : *ppAssemblyList;
            if (pList != null)
            {
                for (int i = 0; i < pList->count; i++)
                {
                    // The entries sit inside one array, so only their contents are released here,
                    // and the array itself is freed once afterwards.
                    FreeAssembly(&pList->pAssemblies[i]);
                }
                DNObjUtils.Free(pList->pAssemblies);
                DNObjUtils.Free(pList);
                *ppAssemblyList = null;
            }
        }

        public static unsafe LVAssemblyInfoForDisplayList* ListAllLoadedAssemblies()
        {
            ArrayList loaded = new ArrayList();
            foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
            {
                // Dynamic assemblies are left out of the display list.
                if (!assembly.IsDynamic)
                {
                    loaded.Add(assembly);
                }
            }
            LVAssemblyInfoForDisplayList* pList = (LVAssemblyInfoForDisplayList*)DNObjUtils.Calloc((uint)sizeof(LVAssemblyInfoForDisplayList));
            pList->pAssemblies = (LVAssemblyInfoForDisplay*)DNObjUtils.Calloc((uint)(loaded.Count * sizeof(LVAssemblyInfoForDisplay)));
            // As in NewAssemblyList, count serves as the loop index, starting from Calloc's zero.
            for (; pList->count < loaded.Count; pList->count++)
            {
                GetAssemblyInfoForDisplay((Assembly)loaded[pList->count], &pList->pAssemblies[pList->count]);
            }
            return pList;
        }

        /// <summary>
        /// This follows the same pattern as FreeAssemblyList: the entries' contents, then the
        /// array, then the list, and the caller's pointer is set to null.
        /// </summary>
        public static unsafe void FreeAssemblyInfoForDisplayList(LVAssemblyInfoForDisplayList** ppAssemblyList)
        {
            LVAssemblyInfoForDisplayList* pList = (ppAssemblyList == null) ? null : *ppAssemblyList;
            if (pList != null)
            {
                for (int i = 0; i < pList->count; i++)
                {
                    FreeAssemblyInfoForDisplay(&pList->pAssemblies[i]);
                }
                DNObjUtils.Free(pList->pAssemblies);
                DNObjUtils.Free(pList);
                *ppAssemblyList = null;
            }
        }

        /// <summary>
        /// Creatable means non-abstract and either a value type or a type with a public
        /// constructor. A static class is abstract and sealed, so it gets Abstract 0x10 without
        /// Creatable.
        /// </summary>
        private static int GetClassFlags(Type type)
        {
            int flags = 0;
            if (!type.IsAbstract && (type.IsValueType || type.GetConstructors().Length > 0))
            {
                flags |= kClassCreatable;
            }
            if (type.IsValueType)
            {
                flags |= kClassValueType;
            }
            if (type.IsEnum)
            {
                flags |= kClassEnum;
            }
            if (type.IsInterface)
            {
                flags |= kClassInterface;
            }
            if (type.IsAbstract && !type.IsInterface)
            {
                flags |= kClassAbstract;
            }
            if (typeof(System.Windows.Forms.Control).IsAssignableFrom(type))
            {
                flags |= kClassControl;
            }
            return flags;
        }

        // The assembly's public types by namespace, both sorted by name; generic type
        // definitions are left out.
        public static unsafe void ListNameSpaces(Assembly assembly, int flags, LVAssemblyInfo* pAsmInfo)
        {
            ArrayList namespaces = new ArrayList();
            Hashtable byName = new Hashtable();
            foreach (Type type in assembly.GetExportedTypes())
            {
                // When m_IsGenericTypeDefinitionInfo is null, no type is skipped as generic.
                if (m_IsGenericTypeDefinitionInfo != null && (bool)m_IsGenericTypeDefinitionInfo.GetValue(type, null))
                {
                    continue;
                }
                int classFlags = GetClassFlags(type);
                // Every requested bit must be present. For example, flags 0x03 keeps a struct
                // (0x03) and an enum (0x07) but drops an ordinary class (0x01). With flags 0,
                // nothing is dropped.
                if ((classFlags & flags) != flags)
                {
                    continue;
                }
                string name = type.Name;
                if (type.IsNested)
                {
                    // A nested type's name is adjusted by GetNestedType from its declaring type
                    // before the namespace is put in front of it.
                    GetNestedType(type.DeclaringType, ref name);
                }
                // Types in the global namespace have a null Namespace and are grouped under "",
                // with no prefix on their class name.
                string nameSpace = type.Namespace ?? "";
                MyClassInfo classInfo = new MyClassInfo(nameSpace.Length > 0 ? nameSpace + "." + name : name, classFlags);
                // The Hashtable finds an existing namespace by name, and the ArrayList keeps the
                // same NSpaceInfo objects in a form that can be sorted.
                NSpaceInfo nspaceInfo = (NSpaceInfo)byName[nameSpace];
                if (nspaceInfo == null)
                {
                    byName[nameSpace] = nspaceInfo = new NSpaceInfo(nameSpace, classInfo);
                    namespaces.Add(nspaceInfo);
                }
                else
                {
                    nspaceInfo.Append(classInfo);
                }
            }
            namespaces.Sort();

            // numNamespaces serves as the loop index. numClasses has no initializer in its loop
            // and relies on Calloc having zeroed each LVNamespaceInfo.
            pAsmInfo->pNamespaces = (LVNamespaceInfo*)DNObjUtils.Calloc((uint)(namespaces.Count * sizeof(LVNamespaceInfo)));
            for (pAsmInfo->numNamespaces = 0; pAsmInfo->numNamespaces < namespaces.Count; pAsmInfo->numNamespaces++)
            {
                NSpaceInfo nspaceInfo = (NSpaceInfo)namespaces[pAsmInfo->numNamespaces];
                // Classes are sorted per namespace only at copy time, so they are in order in
                // native memory.
                nspaceInfo.ClassInformationList.Sort();
                LVNamespaceInfo* pNamespace = &pAsmInfo->pNamespaces[pAsmInfo->numNamespaces];
                // These names are Unicode copies, unlike the ANSI strings in FillTypeInfo, and
                // FreeNamespaceArray releases them with FreeUnicodeString.
                pNamespace->pNamespaceName = DNObjUtils.ToUnicodeString(nspaceInfo.NameSpace);
                pNamespace->pClasses = (LVClassInfo*)DNObjUtils.Calloc((uint)(nspaceInfo.ClassInformationList.Count * sizeof(LVClassInfo)));
                for (; pNamespace->numClasses < nspaceInfo.ClassInformationList.Count; pNamespace->numClasses++)
                {
                    MyClassInfo classInfo = (MyClassInfo)nspaceInfo.ClassInformationList[pNamespace->numClasses];
                    pNamespace->pClasses[pNamespace->numClasses].pClassName = DNObjUtils.ToUnicodeString(classInfo.Name);
                    pNamespace->pClasses[pNamespace->numClasses].iClassFlags = classInfo.Flags;
                }
            }
        }

        /// <summary>
        /// numElems must be the numNamespaces that ListNameSpaces wrote, because the array itself
        /// carries no count.
        /// </summary>
        public static unsafe void FreeNamespaceArray(LVNamespaceInfo** ppNameSpaceArray, int numElems)
        {
            LVNamespaceInfo* pArray = (ppNameSpaceArray == null) ? null : *ppNameSpaceArray;
            if (pArray != null)
            {
                for (int i = 0; i < numElems; i++)
                {
                    for (int j = 0; j < pArray[i].numClasses; j++)
                    {
                        FreeClassInfo(&pArray[i].pClasses[j]);
                    }
                    DNObjUtils.Free(pArray[i].pClasses);
                    DNObjUtils.FreeUnicodeString(pArray[i].pNamespaceName);
                }
                DNObjUtils.Free(pArray);
                *ppNameSpaceArray = null;
            }
        }

        /// <summary>
        /// The name, flags and type info filled here are what FreeClassInfo releases. It frees the
        /// two native parts and not the struct, which may sit inside an array.
        /// </summary>
        public static unsafe void GetClassInfoForType(Type type, LVClassInfo* pClassInfo)
        {
            pClassInfo->pClassName = DNObjUtils.ToUnicodeString(type.FullName);
            pClassInfo->iClassFlags = GetClassFlags(type);
            DNObjUtils.FillTypeInfo(type, &pClassInfo->classTypeInfo);
        }

        /// <summary>
        /// The pointer is cleared after freeing so that a repeat call does not release the same
        /// name twice.
        /// </summary>
        public static unsafe void FreeClassInfo(LVClassInfo* pClassInfo)
        {
            if (pClassInfo == null)
            {
                return;
            }
            DNObjUtils.FreeUnicodeString(pClassInfo->pClassName);
            pClassInfo->pClassName = null;
            DNObjUtils.FreeTypeInfo(&pClassInfo->classTypeInfo);
        }

        // Adds one method or constructor at iMethLStIndex of the list.
        private static unsafe void AddMethod(LVMethList* pMethList, string name, Type returnType, ParameterInfo[] parameters, int flags)
        {
            // Each method is its own Calloc block, and only its pointer goes into pMepList. The
            // caller must have sized pMepList so that iMethLStIndex stays in range.
            LVMethod* pMethod = (LVMethod*)DNObjUtils.Calloc((uint)sizeof(LVMethod));
            pMethod->pMethName = DNObjUtils.ToUnicodeString(name);
            pMethod->iMethFlags = flags;
            DNObjUtils.FillTypeInfo(returnType, &pMethod->returnTypeInfo);
            // Null parameters count as zero, which gives an empty pParams block.
            int numParams = (parameters == null) ? 0 : parameters.Length;
            pMethod->pParams = (LVParamInfo**)DNObjUtils.Calloc((uint)(numParams * sizeof(LVParamInfo*)));
            for (; pMethod->numParams < numParams; pMethod->numParams++)
            {
                // Each LVParamInfo comes from GetParameterInfo, and FreeMethodList releases its
                // name, its type info and the block itself.
                pMethod->pParams[pMethod->numParams] = GetParameterInfo(parameters[pMethod->numParams]);
            }
            ((LVMethod**)pMethList->pMepList)[pMethList->iMethLStIndex++] = pMethod;
        }

        /// <summary>
        /// The bool is marshalled as a single byte.
        /// </summary>
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        private static bool IsGeneric(MethodBase method)
        {
            // This reads the reflected generic-method-definition property, so
            // m_IsGenericMethodDefinitionInfo must be set before any call.
            return (bool)m_IsGenericMethodDefinitionInfo.GetValue(method, null);
        }

        /// <summary>
        /// This releases what AddMethod built, innermost first: each parameter, then the parameter
        /// array, the method name, the return type info and the method. Last come the pointer array
        /// and the list.
        /// </summary>
        public static unsafe void FreeMethodList(LVMethList* pMethList)
        {
            if (pMethList == null)
            {
                return;
            }
            LVMethod** pMethods = (LVMethod**)pMethList->pMepList;
            // A null pMepList skips the loop, and iMethLStIndex bounds it, as that many methods
            // were added.
            for (int i = 0; pMethods != null && i < pMethList->iMethLStIndex; i++)
            {
                for (int j = 0; j < pMethods[i]->numParams; j++)
                {
                    DNObjUtils.FreeUnicodeString(pMethods[i]->pParams[j]->pParamName);
                    DNObjUtils.FreeTypeInfo(&pMethods[i]->pParams[j]->paramTypeInfo);
                    DNObjUtils.Free(pMethods[i]->pParams[j]);
                }
                DNObjUtils.Free(pMethods[i]->pParams);
                DNObjUtils.FreeUnicodeString(pMethods[i]->pMethName);
                DNObjUtils.FreeTypeInfo(&pMethods[i]->returnTypeInfo);
                DNObjUtils.Free(pMethods[i]);
            }
            DNObjUtils.Free(pMethods);
            DNObjUtils.Free(pMethList);
        }

        // The public properties that take no index (indexed ones are listed as methods) and the
        // public fields, which the property node reads and writes too.
        private static unsafe void GetPropertiesInClass(Type type, LVPropList* pPropList)
        {
            ArrayList properties = new ArrayList();
            // For a class, GetProperties already includes inherited public properties. Only an
            // interface gets extra types to walk.
            foreach (Type listedType in TypeAndBaseInterfaces(type))
            {
                foreach (PropertyInfo property in listedType.GetProperties())
                {
                    // Indexers take parameters, so they are excluded here.
                    if (property.GetIndexParameters().Length == 0)
                    {
                        properties.Add(property);
                    }
                }
            }
            // Fields are read from the type alone and are appended after all the properties, so
            // the list order is properties first, then fields.
            properties.AddRange(type.GetFields());
            pPropList->pProps = (LVPropInfo*)DNObjUtils.Calloc((uint)(properties.Count * sizeof(LVPropInfo)));
            for (; pPropList->count < properties.Count; pPropList->count++)
            {
                LVPropInfo* pProp = &pPropList->pProps[pPropList->count];
                PropertyInfo property = properties[pPropList->count] as PropertyInfo;
                FieldInfo field = properties[pPropList->count] as FieldInfo;
                if (property != null)
                {
                    MethodInfo getter = property.GetGetMethod(), setter = property.GetSetMethod();
                    // A public property has at least one public accessor, so getter ?? setter
                    // gives the method that decides the static flag. For example, a get-only
                    // instance property gives 0x01.
                    pProp->iPropFlags = (getter != null ? kMemberReadable : 0) | (setter != null ? kMemberWritable : 0) |
                                        ((getter ?? setter).IsStatic ? kMemberStatic : 0);
                    pProp->pPropName = DNObjUtils.ToUnicodeString(property.Name);
                    DNObjUtils.FillTypeInfo(property.PropertyType, &pProp->propTypeInfo);
                }
                else
                {
                    // Readonly and const fields are not writable. A const also counts as static,
                    // so it gives 0x0D.
                    pProp->iPropFlags = kMemberField | kMemberReadable | (field.IsInitOnly || field.IsLiteral ? 0 : kMemberWritable) |
                                        (field.IsStatic ? kMemberStatic : 0);
                    pProp->pPropName = DNObjUtils.ToUnicodeString(field.Name);
                    DNObjUtils.FillTypeInfo(field.FieldType, &pProp->propTypeInfo);
                }
            }
        }

        /// <summary>
        /// This is null-safe. The name and type info are freed per entry, then the array and the
        /// list.
        /// </summary>
        public static unsafe void FreePropertyList(LVPropList* pPropList)
        {
            if (pPropList == null)
            {
                return;
            }
            for (int i = 0; i < pPropList->count; i++)
            {
                DNObjUtils.FreeUnicodeString(pPropList->pProps[i].pPropName);
                DNObjUtils.FreeTypeInfo(&pPropList->pProps[i].propTypeInfo);
            }
            DNObjUtils.Free(pPropList->pProps);
            DNObjUtils.Free(pPropList);
        }

        // An interface's own GetProperties and GetEvents leave out what the interfaces it extends
        // declare; as in the method listing, those are walked too, each once.
        private static ArrayList TypeAndBaseInterfaces(Type type)
        {
            // A class or struct is returned alone. Only an interface has its base interfaces
            // added.
            ArrayList types = new ArrayList();
            types.Add(type);
            if (type.IsInterface)
            {
                GetBaseClasses(type, types);
            }
            return types;
        }

        private static unsafe void GetEventsInClass(Type type, LVEventList* pEventList)
        {
            ArrayList eventList = new ArrayList();
            foreach (Type listedType in TypeAndBaseInterfaces(type))
            {
                eventList.AddRange(listedType.GetEvents());
            }
            // The events are copied into a typed EventInfo array so that they can be indexed by
            // count below.
            EventInfo[] events = (EventInfo[])eventList.ToArray(typeof(EventInfo));
            pEventList->pEvents = (LVEventInfo*)DNObjUtils.Calloc((uint)(events.Length * sizeof(LVEventInfo)));
            // count serves as the loop index, starting from the zero that Calloc gives, as in the
            // other listings.
            for (; pEventList->count < events.Length; pEventList->count++)
            {
                EventInfo eventInfo = events[pEventList->count];
                LVEventInfo* pEvent = &pEventList->pEvents[pEventList->count];
                pEvent->pEventName = DNObjUtils.ToUnicodeString(eventInfo.Name);
                // The static flag is taken from the event's public add accessor.
                pEvent->iEventFlags = eventInfo.GetAddMethod().IsStatic ? kMemberStatic : 0;
                DNObjUtils.FillTypeInfo(eventInfo.EventHandlerType, &pEvent->handlerTypeInfo);
            }
        }

        /// <summary>
        /// This is null-safe and mirrors GetEventsInClass: each entry's name and handler type info,
        /// then the array and the list.
        /// </summary>
        public static unsafe void FreeEventList(LVEventList* pEventList)
        {
            if (pEventList == null)
            {
                return;
            }
            for (int i = 0; i < pEventList->count; i++)
            {
                DNObjUtils.FreeUnicodeString(pEventList->pEvents[i].pEventName);
                DNObjUtils.FreeTypeInfo(&pEventList->pEvents[i].handlerTypeInfo);
            }
            DNObjUtils.Free(pEventList->pEvents);
            DNObjUtils.Free(pEventList);
        }
    }
}
