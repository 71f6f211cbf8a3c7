/*
 * Per-application-domain runtime that LabVIEW calls to read and write .NET properties and fields,
 * release and look up object handles, translate data through LVConvert, exchange COM IUnknown
 * pointers and check casts. Instance property access consults a SyncInvokeTable, which earlier
 * property reads fill, so calls on objects tied to another thread are marshaled through
 * ISynchronizeInvoke.Invoke. License keys flow through two LVLicenseContext instances, one per
 * usage mode. Reflection failures other than DNError are wrapped in a DNError whose message names
 * the member. Defining DEBUG at the top keeps the Debug.Assert checks in GetObjectType active in
 * every build.
 */
#define DEBUG

using System;
using System.Collections;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.Remoting;
using System.ComponentModel;
using System.Text;
using System.Diagnostics;

namespace NationalInstruments.LabVIEW
{
    /// <summary>
    /// <para>
    /// This class is the main runtime class for .NET integration. One instance
    /// is created for each application domain.
    /// </para>
    /// </summary>
    internal sealed partial class DNRuntime
    {
        // Constructor
        public DNRuntime(int appDomain)
        {
            // Each instance creates its own converter, two license contexts (runtime and
            // design-time) and a synchronization table, and gives the guid and delegate tables a
            // separate lock object each.
            m_appDomain = appDomain;
            m_LVConvert = new LVConvert(appDomain);
            m_runtimeLicenseContext = new LVLicenseContext(LicenseUsageMode.Runtime);
            m_designtimeLicenseContext = new LVLicenseContext(LicenseUsageMode.Designtime);
            m_syncInvokeTable = new SyncInvokeTable();
            m_guidTable = new Hashtable();
            m_guidTableLock = new Object();
            m_delegateTable = new Hashtable();
            m_delegateTableLock = new Object();
        }

        public string GetRuntimeLicenseKey(string typeName)
        {
            if (m_runtimeLicenseContext == null)
            {
                throw new DNError((int)LabVIEWErrorCode.InternalError);
            }
            // The key is read from the design-time context; SetRuntimeLicenseKey writes the same
            // key into both contexts, so a key set there is returned here.
            string licenseKey = m_designtimeLicenseContext.GetSavedLicenseKey(typeName);
            return licenseKey;
        }

        public void SetRuntimeLicenseKey(string typeName, string licenseKey)
        {
            if (m_runtimeLicenseContext == null)
            {
                throw new DNError((int)LabVIEWErrorCode.InternalError);
            }
            m_runtimeLicenseContext.SetSavedLicenseKey(typeName, licenseKey);
            m_designtimeLicenseContext.SetSavedLicenseKey(typeName, licenseKey);
        }

        public void FreeInstance(ObjectId objectId, int removeObjFromSyncInvokeTable)
        {
            // A nonzero flag drops the synchronization entry keyed by the target object; the
            // target is read from objectId before Free() is called on it.
            if (removeObjFromSyncInvokeTable != 0)
            {
                m_syncInvokeTable.RemoveControl(objectId.Target);
            }
            objectId.Free();
        }

        public object GetInstance(ObjectId objectId)
        {
            object returnObject = objectId.Target;
            return returnObject;
        }

        public unsafe void InvokeProperty(
            int            invokeType,
            Type           type,                  // non-StaticObjectId tunnel to the Type of an object
            object         objectId,              // objectId tunnel to an object
            string         propertyName,          // property name
            Type           propertyType,          // the property's type
            [MarshalAs(UnmanagedType.U1)]
                bool           getProperty,    // true == get, false == set
            ref object     pParameter,            // for getting the object to be returned
            IntPtr         tdParam)               // Type Descriptor
        {
            ISynchronizeInvoke control = null;
            object obj = null;
            PropertyInfo property = null;
            object[] routineParameters = null;
            object objectProperty = null;

            try
            {
                IlvTypeDescriptor* pTd = (IlvTypeDescriptor*)tdParam.ToPointer();
                // An invokeType of 1 selects static access through Type.InvokeMember with a null
                // target; any other value takes the instance path below, which resolves the
                // PropertyInfo first.
                if (invokeType == 1)    // in the case of static property
                {
                    if (getProperty)
                    {
                        BindingFlags bindFlags = (BindingFlags.Static | BindingFlags.Public | BindingFlags.GetProperty | BindingFlags.FlattenHierarchy);
                        pParameter = type.InvokeMember(propertyName, bindFlags, null, null, null);
                    }
                    else
                    {
                        BindingFlags bindFlags = (BindingFlags.Static | BindingFlags.Public | BindingFlags.SetProperty | BindingFlags.FlattenHierarchy);
                        routineParameters = new object[]
                    {
                            pParameter
                    };
                        type.InvokeMember(propertyName, bindFlags, null, null, routineParameters);
                    }
                }
                 else // non-static
                 {
                     BindingFlags bindFlags = (BindingFlags.Instance | BindingFlags.Public | BindingFlags.FlattenHierarchy);

                    if (getProperty)
                    {
                        bindFlags |= BindingFlags.GetProperty;
                    }
                    else
                    {
                        bindFlags |= BindingFlags.SetProperty;
                    }

                    // The property must match both the name and the declared type, with no index
                    // parameters; a null result becomes PropertyToInvokeNotFound instead of a
                    // reflection exception.
                    property = LookupPropertyInfo(
                        type,
                        propertyName,
                        propertyType,
                        bindFlags);

                    if (property == null)
                    {
                        throw new DNError((int)LabVIEWErrorCode.PropertyToInvokeNotFound);
                    }

                    obj = objectId;
                    // cast as ISynchronizeInvoke through remoting magic
                    control = null;

                    // A transparent proxy is not cast
                    if (!RemotingServices.IsTransparentProxy(obj))
                    {
                        // Only a local object is tested for ISynchronizeInvoke directly; a
                        // transparent proxy leaves control null and always falls through to the
                        // table lookup.
                        control = obj as ISynchronizeInvoke;
                    }

                    // when raw object doesn't have a required ISynchronizeInvoke 
                    if (control == null)
                    {   // use the automated synchronization table
                        // Objects that are not themselves ISynchronizeInvoke, such as values read
                        // earlier from a control's properties, are found here by their recorded
                        // control; null means no marshaling is done.
                        control = m_syncInvokeTable.LookupControl(obj);
                    }

                    // when property is obtained
                    if (getProperty)
                    {
                        objectProperty = null;
                        // With no control, or when the caller is already on the control's thread,
                        // the getter runs directly; otherwise GetValue is wrapped in a delegate
                        // and control.Invoke runs it with (obj, null), where null stands for no
                        // index values.
                        if (control == null || control.InvokeRequired == false)
                        {
                            objectProperty = property.GetValue(obj, null);
                        }
                        else
                        {
                            GetValueDelegate del = new GetValueDelegate(property.GetValue);
                            routineParameters = new object[2];
                            routineParameters[0] = obj;
                            routineParameters[1] = null;
                            objectProperty = control.Invoke(del, routineParameters);
                        }
                        pParameter = objectProperty;
                        // A returned object that is not itself ISynchronizeInvoke is recorded
                        // under the same control, so later calls on it marshal to that control's
                        // thread; ShouldAddToSyncInvokeTable decides from the type descriptor
                        // whether to record it.
                        if (control != null && objectProperty != null && !typeof(ISynchronizeInvoke).IsAssignableFrom(objectProperty.GetType()))
                        {
                            if (ShouldAddToSyncInvokeTable(pTd))
                            {
                                m_syncInvokeTable.AddControl(objectProperty, control);
                            }
                        }
                    }
                    else
                    {
                        objectProperty = pParameter;

                        // The set path mirrors the get path: SetValue runs directly when no
                        // marshaling is needed, otherwise through control.Invoke with (obj, value,
                        // null).
                        if (control == null || control.InvokeRequired == false)
                        {
                            property.SetValue(obj, objectProperty, null);
                        }
                        else
                        {
                            SetValueDelegate del = new SetValueDelegate(property.SetValue);

                            routineParameters = new object[3];
                            routineParameters[0] = obj;
                            routineParameters[1] = objectProperty;
                            routineParameters[2] = null;

                            objectProperty = control.Invoke(del, routineParameters);
                        }
                    }
                }
            }
            catch (DNError)
            {
                // A DNError already carries a LabVIEW error code, so it passes through unchanged;
                // only other exceptions are wrapped.
                throw;
            }
            catch (Exception e)
            {
                StringBuilder builder = new StringBuilder();
                builder.Append("Error accessing");
                if (invokeType == 1)
                {
                    builder.Append(" static");
                }
                // This yields messages such as "Error accessing static property
                // System.Environment.MachineName", and the original exception is kept as the inner
                // exception.
                builder.AppendFormat(" property {0}.{1}", type.FullName, propertyName);
                throw new DNError(builder.ToString(), e);
            }
        }

        public void GetSetField(
            int        invokeType,
            Type       type,        // actually a non-StaticObjectId tunnel to the Type of an object
            object     @object,
            string     fieldName,
            [MarshalAs(UnmanagedType.U1)]
                bool       getField,    // true == get, false == set
            ref object pParameter)
        {
            FieldInfo field = null;
            object[] routineParameters = null;
            StringBuilder strBuilder = null;
            Exception ex = null;

            try
            {
                // The field is resolved with the default public lookup before either path runs, so
                // a missing or non-public field yields PropertyToInvokeNotFound for static and
                // instance access alike.
                field = type.GetField(fieldName);
                if (field == null)
                {
                    throw new DNError((int)LabVIEWErrorCode.PropertyToInvokeNotFound);
                }

                // Static fields go through InvokeMember with a null target; instance fields use
                // the FieldInfo found above directly on @object, with no thread marshaling.
                if (invokeType == 1)
                {
                    BindingFlags bindFlags = (BindingFlags.Static | BindingFlags.Public | BindingFlags.FlattenHierarchy);

                    if (getField)
                    {
                        bindFlags |= BindingFlags.GetField;
                        pParameter = type.InvokeMember(fieldName, bindFlags, null, null, null);
                    }
                    else
                    {
                        bindFlags |= BindingFlags.SetField;
                        routineParameters = new object[1];
                        routineParameters[0] = pParameter;
                        type.InvokeMember(fieldName, bindFlags, null, null, routineParameters);
                    }
                }
                else
                {
                    if (getField)
                    {
                        pParameter = field.GetValue(@object);
                    }
                    else
                    {
                        field.SetValue(@object, pParameter);
                    }
                }
            }
            catch (DNError)
            {
                throw;
            }
            catch (Exception e)
            {
                ex = e;
                strBuilder = new StringBuilder();
                strBuilder.Append("Error accessing");
                if (invokeType == 1)
                {
                    strBuilder.Append(" static");
                }
                // The message names the field as Type.FullName.fieldName, with "static" inserted
                // when invokeType is 1.
                strBuilder.AppendFormat(" field {0}.{1}", type.FullName, fieldName);
                throw new DNError(strBuilder.ToString(), ex);
            }
        }

        public unsafe void GetTypeInfoForObject(ObjectId objectId, IntPtr pTypeInfo)
        {
            Type tempType = null;
            object obj = null;

            LVTypeInfo* typeInfo = (LVTypeInfo*)pTypeInfo.ToPointer();

            obj = objectId.Target;
            tempType = obj.GetType();
            // An abstract runtime type raises a plain Exception that names the type, before
            // anything is written to typeInfo.
            if (tempType.IsAbstract)
            {
                throw new Exception(string.Format("Type of object was returned as {0}, which is an abstract type.", tempType.FullName));
            }
            DNObjUtils.FillTypeInfo(tempType, typeInfo);
        }

        public unsafe void FreeTypeInfo(IntPtr pTypeInfo)
        {
            LVTypeInfo* typeInfo = (LVTypeInfo*)pTypeInfo.ToPointer();
            DNObjUtils.FreeTypeInfo(typeInfo);
        }

        public IntPtr GetIUnknownForObject(ObjectId objectId)
        {
            object tempObject = objectId.Target;
            // Marshal.GetIUnknownForObject adds a COM reference to the returned pointer, which the
            // caller has to release.
            IntPtr iunknown = Marshal.GetIUnknownForObject(tempObject);

            return iunknown;
        }

        public ObjectId GetObjectForIUnknown(IntPtr pIUnknown)
        {
            object obj = Marshal.GetObjectForIUnknown(pIUnknown);

            // The managed wrapper for the COM object is handed back inside a new ObjectId.
            ObjectId objectId = new ObjectId(obj);

            return objectId;
        }

        public unsafe ObjectId ConvertToDNType(IntPtr iPLvData, IntPtr iTd, Type type)
        {
            // Each of the four conversion methods only turns its IntPtr arguments into raw
            // pointers and delegates to this domain's LVConvert; the New variants return or take
            // plain objects instead of ObjectId.
            ObjectId objectId = Converter.ConvertToDNType(iPLvData.ToPointer(), (IlvTypeDescriptor*)iTd.ToPointer(), type);
            return objectId;
        }

        public unsafe object ConvertToDNTypeNew(IntPtr iPLvData, IntPtr iTd, Type type)
        {
            object pDnObject = Converter.ConvertToDNTypeNew(iPLvData.ToPointer(), (IlvTypeDescriptor*)iTd.ToPointer(), type);
            return pDnObject;
        }

        public unsafe void ConvertToLVType(ObjectId* pDNDataObject, IntPtr iPLvData, IntPtr iTd, [MarshalAs(UnmanagedType.U1)] bool freeData)
        {
            // The bool is passed on as the byte 1 or 0.
            Converter.ConvertToLVType(pDNDataObject, iPLvData.ToPointer(), (IlvTypeDescriptor*)iTd.ToPointer(), (freeData ? (byte)1 : (byte)0));
        }

        public unsafe void ConvertToLVTypeNew(object pDNDataObject, IntPtr iPLvData, IntPtr iTd)
        {
            Converter.ConvertToLVTypeNew(pDNDataObject, iPLvData.ToPointer(), (IlvTypeDescriptor*)iTd.ToPointer());
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public bool IsDownCastOK(ObjectId objectId, Type type)
        {
            bool downCast;
            object obj = objectId.Target;

            // IsInstanceOfType also accepts subclasses and implemented interfaces, and it returns
            // false when the target is null.
            if (type.IsInstanceOfType(obj))
            {
                downCast = true;
            }
            else
            {
                downCast = false;
            }

            return downCast;
        }

        private static Type GetObjectType(string assemblyName, string assemblyPath, string typeName, ObjectId objectId)
        {
            Type returnType = null;
            Assembly assembly = null;
            object obj = null;

            // The live object's own type is preferred. If typeName names a different type, that
            // name is resolved within the object's assembly; when it is absent there, the result
            // is null and the assembly load below is tried.
            if (objectId.IsNonNull)
            {
                obj = objectId.Target;
                if (obj != null)
                {
                    returnType = obj.GetType();
                    Debug.Assert(returnType != null, "All objects have a Type");

                    // Is it really what we requested?
                    if (typeName != null && !String.Equals(typeName, returnType.FullName))
                    {
                        Debug.Assert(returnType.Assembly != null, "All Types live in an Assembly");
                        returnType = returnType.Assembly.GetType(typeName);
                    }
                }
            }
            // Without a usable object, the type is loaded from the assembly given by name or path;
            // with neither of these, or with no typeName, the result is null.
            if (returnType == null && typeName != null)
            {
                if (assemblyName != null || assemblyPath != null)
                {
                    assembly = DNObjUtils.LoadAnAssembly(assemblyName, assemblyPath);
                    if (assembly != null)
                    {
                        returnType = assembly.GetType(typeName);
                    }
                }
            }
            return returnType;
        }

        // Lookup generically handles the magic of inheritance and interface implementation.
        // Most times you don't have to check to see if something's an interface for our needs.
        private static PropertyInfo LookupPropertyInfo(
            Type type,
            string propertyName,
            Type propertyType,
            BindingFlags flags)
        {
            PropertyInfo property = null;

            // All three inputs are required; a null raises an ArgumentException that carries no
            // parameter name.
            if (type == null || propertyName == null || propertyType == null)
            {
                throw new ArgumentException();
            }

            // Passing Type.EmptyTypes matches only properties without index parameters, so an
            // indexer is never returned here.
            property = type.GetProperty(
                propertyName,
                flags,
                null, // default binder
                propertyType,
                Type.EmptyTypes, // no args for prop
                null); // no param modifiers

            // if it's an interface && we didn't find anything && ...
            if (property == null && type.IsInterface)
            {
                // Type.GetProperty on an interface does not search the interfaces it inherits, so
                // each inherited interface is searched recursively, depth-first, in GetInterfaces
                // order.
                Type[] implementsArr = type.GetInterfaces();
                int i;

                // ... and recursively search any interfaces.
                for (i = 0; i < implementsArr.Length; i++)
                {
                    property = LookupPropertyInfo(
                        implementsArr[i], propertyName, propertyType, flags);

                    // first match wins
                    if (property != null)
                    {
                        break;
                    }
                }
            }

            return property;
        }

        private static EventInfo LookupEventInfo(
            Type type,
            string eventName,
            BindingFlags flags)
        {
            EventInfo event_ = null;

            // Events match by name and flags alone, with no type check; interfaces get the same
            // depth-first search over their inherited interfaces.
            event_ = type.GetEvent(eventName, flags);

            if (event_ == null && type.IsInterface)
            {
                Type[] implementsArr = type.GetInterfaces();
                int i;

                // ... and recursively search any interfaces.
                for (i = 0; i < implementsArr.Length; i++)
                {
                    event_ = LookupEventInfo(
                        implementsArr[i], eventName, flags);

                    // first match wins
                    if (event_ != null)
                    {
                        break;
                    }
                }
            }

            return event_;
        }

        private int m_appDomain;
        private LVConvert m_LVConvert;
        private LVConvert Converter
        {
            get
            {
                return m_LVConvert;
            }

        }
        private LVLicenseContext m_runtimeLicenseContext;
        private LVLicenseContext m_designtimeLicenseContext;
        /// <summary>
        /// Maps objects to the ISynchronizeInvoke control whose thread they belong to;
        /// InvokeProperty reads and fills it, and FreeInstance removes entries.
        /// </summary>
        private SyncInvokeTable m_syncInvokeTable;
        // to store guid, in GetDemandPermission
        private Hashtable m_guidTable;
        private Object m_guidTableLock;
        // to store the delegates to be used in LV
        private Hashtable m_delegateTable;
        private Object m_delegateTableLock;
    }
}
