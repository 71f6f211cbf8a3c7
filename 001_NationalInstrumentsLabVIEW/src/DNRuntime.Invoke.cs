/*
 * Creating objects, invoking methods and registering LabVIEW callbacks for .NET events.
 */
using System;
using System.ComponentModel;
using System.Reflection;
using System.Runtime.Remoting;
using System.Threading;

namespace NationalInstruments.LabVIEW
{
    // The shapes of PropertyInfo.GetValue and SetValue that InvokeProperty hands to ISynchronizeInvoke.
    internal delegate object GetValueDelegate(object obj, object[] index);
    internal delegate void SetValueDelegate(object obj, object value, object[] index);

    internal sealed partial class DNRuntime
    {
        // A refnum that comes back from a control goes into the sync table.
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        private static unsafe bool ShouldAddToSyncInvokeTable(IlvTypeDescriptor* td)
        {
            // The [return: MarshalAs(U1)] makes the result cross to native code as a single byte.
            return td != null && td->typeCode == LVConvert.kTypeRefnum;
        }

        // Creates the instance with the licence context whose ObjectId is given, else with the
        // runtime's run-time or design-time context.
        public object CreateInstance(Type type, object[] args, int licenseContext, bool isDesigntime)
        {
            // A nonzero licenseContext is an ObjectId whose Target must be a LicenseContext, or
            // the cast throws InvalidCastException; zero means no context was given, and
            // isDesigntime picks one of the two contexts the runtime keeps.
            LicenseContext context = (licenseContext != 0) ? (LicenseContext)new ObjectId(licenseContext).Target
                : isDesigntime ? (LicenseContext)m_designtimeLicenseContext : m_runtimeLicenseContext;
            return LicenseManager.CreateWithContext(type, context, args);
        }

        // Parameters match the given types; a by-reference parameter matches its element type.
        private static bool ParametersMatch(ParameterInfo[] parameters, Type[] types, int first)
        {
            // first skips the leading entries of types; InvokeMethod passes 1 so that slot 0, the
            // return type, is ignored. For example, 3 types with first = 1 need exactly 2
            // parameters.
            if (parameters.Length != types.Length - first)
            {
                return false;
            }
            for (int i = 0; i < parameters.Length; i++)
            {
                Type parameterType = parameters[i].ParameterType, given = types[i + first];
                // Apart from by-reference parameters, types must be equal, so a derived or widened
                // argument type never matches. A ref int parameter matches a given int or ref int.
                if (parameterType != given && !(parameterType.IsByRef && parameterType.GetElementType() == (given.IsByRef ? given.GetElementType() : given)))
                {
                    return false;
                }
            }
            return true;
        }

        // Slot 0 of paramTypes, paramFlags and parameters is the return value, the rest the
        // arguments; ref and out values and the return value come back in parameters.
        public unsafe void InvokeMethod(int invokeType, Type type, object obj, string methodName, Type[] paramTypes, int[] paramFlags, object[] parameters, IntPtr tdArray)
        {
            // invokeType 1 selects static methods; any other value selects instance methods.
            BindingFlags bindFlags = BindingFlags.Public | BindingFlags.FlattenHierarchy | ((invokeType == 1) ? BindingFlags.Static : BindingFlags.Instance);
            MethodInfo method = null;
            // GetMethods on an interface does not return the members of the interfaces it extends,
            // so those are searched as well. t = -1 stands for the type itself, which is searched
            // first.
            Type[] searched = type.IsInterface ? type.GetInterfaces() : new Type[0];
            for (int t = -1; method == null && t < searched.Length; t++)
            {
                // The first candidate whose name and exact parameter list match is used; no
                // ranking between overloads is done.
                foreach (MethodInfo candidate in (t < 0 ? type : searched[t]).GetMethods(bindFlags))
                {
                    if (candidate.Name == methodName && ParametersMatch(candidate.GetParameters(), paramTypes, 1))
                    {
                        method = candidate;
                        break;
                    }
                }
            }
            if (method == null)
            {
                throw new DNError(DNError.kDNUnknownErr, string.Format("Method {0}.{1} with the given parameters was not found", type.FullName, methodName));
            }

            object target = (invokeType == 1) ? null : obj;
            // Slot 0 of parameters is dropped here. MethodBase.Invoke writes ref and out results
            // back into args, and the copy below returns them to the caller's slots 1 and up.
            object[] args = new object[parameters.Length - 1];
            Array.Copy(parameters, 1, args, 0, args.Length);
            ISynchronizeInvoke control = null;
            if (target != null)
            {
                // A transparent proxy is never tested for ISynchronizeInvoke. Such an object, like
                // any other that is not a control, falls back to the table that maps objects
                // returned by a control to that control.
                control = RemotingServices.IsTransparentProxy(target) ? null : target as ISynchronizeInvoke;
                if (control == null)
                {
                    control = m_syncInvokeTable.LookupControl(target);
                }
            }
            object result;
            try
            {
                // The call runs directly when there is no control or the current thread is already
                // the control's. Otherwise control.Invoke runs method.Invoke on the control's
                // thread and waits for it, with target and args as its two arguments.
                if (control == null || control.InvokeRequired == false)
                {
                    result = method.Invoke(target, args);
                }
                else
                {
                    Func<object, object[], object> del = method.Invoke;
                    result = control.Invoke(del, new object[] { target, args });
                }
            }
            catch (Exception e)
            {
                // The TargetInvocationException that reflection wraps around the method's own
                // exception is unwrapped, so the DNError carries what the method threw.
                Exception cause = (e is TargetInvocationException && e.InnerException != null) ? e.InnerException : e;
                throw new DNError(string.Format("Error invoking method {0}.{1}", type.FullName, methodName), cause);
            }
            Array.Copy(args, 0, parameters, 1, args.Length);
            parameters[0] = result;
            // tdArray[0] is the descriptor of the return value in slot 0. A refnum result that is
            // not itself a control is tied to this control, so later calls on it are marshalled to
            // the same thread.
            if (control != null && result != null && !(result is ISynchronizeInvoke) &&
                ShouldAddToSyncInvokeTable(((IlvTypeDescriptor**)tdArray)[0]))
            {
                m_syncInvokeTable.AddControl(result, control);
            }
        }

        // Registers (or unregisters) the host's entry point vepp for the event; the delegate is
        // kept by cookie so that unregistering finds it.
        public void RegisterEvent(bool reg, Type type, ObjectId objectId, int eType, int eFlags, string eventName, IntPtr vepp, IntPtr cookie, IntPtr userParam)
        {
            object target = objectId.Target;
            // A null target from the ObjectId means a static event.
            BindingFlags bindFlags = BindingFlags.Public | BindingFlags.FlattenHierarchy | ((target == null) ? BindingFlags.Static : BindingFlags.Instance);
            EventInfo eventInfo = LookupEventInfo(type, eventName, bindFlags);
            if (eventInfo == null)
            {
                throw new DNError(DNError.kDNUnknownErr, string.Format("Event {0}.{1} was not found", type.FullName, eventName));
            }
            // The lock covers both the cookie table and VeppMap's reference counts, which must
            // change together.
            Monitor.Enter(m_delegateTableLock);
            try
            {
                if (reg)
                {
                    CallbackHandler handler = new CallbackHandler(new CallbackInfo(vepp, userParam, cookie, eType, eFlags), eventInfo.EventHandlerType);
                    eventInfo.AddEventHandler(target, handler.Handler);
                    // The delegate is kept because RemoveEventHandler needs the same delegate
                    // instance that was added.
                    m_delegateTable[cookie] = handler.Handler;
                    // Several events can share one vepp; Add raises its count so that the entry
                    // point outlives any single registration.
                    VeppMap.Add(vepp);
                }
                else
                {
                    Delegate handler = m_delegateTable[cookie] as Delegate;
                    if (handler == null)
                    {
                        // A cookie with no stored delegate is reported as a bad argument, and no
                        // handler is removed.
                        throw new DNError(DNError.kDNBadArgErr, string.Format("No callback for event {0}.{1} is registered under that cookie", type.FullName, eventName));
                    }
                    eventInfo.RemoveEventHandler(target, handler);
                    m_delegateTable.Remove(cookie);
                    VeppMap.Remove(vepp);
                }
            }
            finally
            {
                Monitor.Exit(m_delegateTableLock);
            }
        }
    }
}
