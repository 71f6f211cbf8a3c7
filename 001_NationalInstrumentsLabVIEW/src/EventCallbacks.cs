/*
 * Turns a .NET event into calls to a native entry point. CallbackHandler compiles a delegate of
 * the event's own handler type that boxes every argument into an object array and passes it to
 * Fire. Fire turns each argument into an ObjectId and calls the function pointer held in
 * CallbackInfo.ViReference with a copy of the CallbackInfo. VeppMap counts registrations per entry
 * point in a static dictionary: the first Add creates a VeppRegInfo with count 1, and the Remove
 * that brings the count to zero drops it. The dictionary has no lock of its own; RegisterEvent
 * calls it while holding m_delegateTableLock.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;

namespace NationalInstruments.LabVIEW
{
    public struct CallbackInfo
    {
        /// <summary>
        /// Holds the native function pointer that Fire turns into a VeppCallback.
        /// </summary>
        public nint ViReference;
        public nint UserParameter;
        public int Type;
        public nint Cookie;
        public int Flags;

        /// <summary>
        /// Only the field order of the struct defines its sequential layout, not the order of these
        /// assignments.
        /// </summary>
        public CallbackInfo(nint viref, nint userParam, nint cookie, int type, int flags)
        {
            ViReference = viref;
            UserParameter = userParam;
            Type = type;
            Cookie = cookie;
            Flags = flags;
        }
    }

    // The host's entry point for events: the CallbackInfo, the number of arguments and their ObjectIds.
    public unsafe delegate void VeppCallback(CallbackInfo* info, int numArgs, int* objectIds);

    public sealed class CallbackHandler
    {
        private static Type m_typeVoid = null;
        private CallbackInfo m_info;
        private Delegate m_handler;

        /// <summary>
        /// This constructor leaves Handler null.
        /// </summary>
        public CallbackHandler() { }

        // Builds a delegate of the event's own handler type that calls the host's entry point.
        public CallbackHandler(CallbackInfo info, Type handlerType)
        {
            m_info = info;
            MethodInfo invoke = handlerType.GetMethod("Invoke");
            // Makes one lambda parameter per parameter of the handler type's Invoke, with the same
            // types and names.
            ParameterExpression[] parameters = invoke.GetParameters().Select(p => Expression.Parameter(p.ParameterType, p.Name)).ToArray();
            // Every argument is converted to object, boxing value types, and the array goes to
            // Fire on this instance. For an EventHandler the result is (sender, e) =>
            // this.Fire(new object[] { sender, e }).
            Expression body = Expression.Call(Expression.Constant(this), typeof(CallbackHandler).GetMethod("Fire", BindingFlags.NonPublic | BindingFlags.Instance),
                Expression.NewArrayInit(typeof(object), parameters.Select(p => (Expression)Expression.Convert(p, typeof(object)))));
            // A handler type that returns a value gets the default of that type, such as 0 for int
            // or null for a reference type, after Fire runs.
            if (IsNotVoid(invoke.ReturnType))
            {
                body = Expression.Block(body, Expression.Default(invoke.ReturnType));
            }
            // Compiled once for each registration; the delegate then holds this CallbackHandler
            // through the constant.
            m_handler = Expression.Lambda(handlerType, body, parameters).Compile();
        }

        public Delegate Handler
        {
            get { return m_handler; }
        }

        private unsafe void Fire(object[] args)
        {
            // Each argument, null included, is turned into a native ObjectId value, so the count
            // passed on equals the handler's parameter count.
            int[] objectIds = args.Select(a => new ObjectId(a).ToNative()).ToArray();
            // A copy is passed so the pointer refers to a local; anything the callee writes
            // through it leaves m_info unchanged.
            CallbackInfo info = m_info;
            VeppCallback callback = (VeppCallback)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer((IntPtr)m_info.ViReference, typeof(VeppCallback));
            // Pins the array so that its address stays valid for the length of the native call.
            fixed (int* pObjectIds = objectIds)
            {
                callback(&info, objectIds.Length, pObjectIds);
            }
        }

        static CallbackHandler()
        {
            m_typeVoid = typeof(void);
        }

        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        static bool IsVoid(Type t)
        {
            // A null type counts as void here and as not void in IsNotVoid.
            if (t == null)
                return true;
            else
                return m_typeVoid.Equals(t);
        }

        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        static bool IsNotVoid(Type t)
        {
            if (t == null)
                return false;
            else
                return !m_typeVoid.Equals(t);
        }
    }

    public sealed class VeppDisposer
    {
        nint m_vepp;

        public VeppDisposer(nint vepp)
        {
            m_vepp = vepp;
        }

        ~VeppDisposer()
        {
            Dispose(false);
        }

        private unsafe void ReleaseEntryPoint()
        {
            NativeMethods.ReleaseEntryPointForCallback((byte*)m_vepp);
        }

        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        protected void Dispose([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
        {
            // The entry point is released only when disposing is false, the path taken from the
            // finalizer.
            if (disposing == false)
            {
                ReleaseEntryPoint();
            }
        }
    }

    public sealed class VeppRegInfo
    {
        /// <summary>
        /// A public field, raised by VeppMap.Add and lowered by VeppMap.Remove.
        /// </summary>
        public int m_refCount;
        public VeppDisposer m_veppDisp;

        public VeppRegInfo(nint vepp)
        {
            m_refCount = 1;
            m_veppDisp = new VeppDisposer(vepp);
        }
    }

    public sealed class VeppMap
    {
        private static Dictionary<nint, VeppRegInfo> m_veppMap = null;

        static VeppMap()
        {
            m_veppMap = new Dictionary<nint, VeppRegInfo>();
        }

        public static VeppDisposer Add(nint vepp)
        {
            VeppRegInfo veppRegInfo = null; 
            // An entry point that is already registered gets its count raised and the same
            // disposer returned, so there is one VeppDisposer per vepp.
            if (m_veppMap.TryGetValue(vepp, out veppRegInfo))
            {
                veppRegInfo.m_refCount++;
                return veppRegInfo.m_veppDisp;
            }
            else
            {
                veppRegInfo = new VeppRegInfo(vepp);
                VeppDisposer dispose  = veppRegInfo.m_veppDisp;
                m_veppMap[vepp] = veppRegInfo;
                return dispose;
            }
        }

        public static void Remove(nint vepp)
        {
            VeppRegInfo veppRegInfo = null;
            // Removing a vepp that was never added, or was already dropped, does nothing.
            if (m_veppMap.TryGetValue(vepp, out veppRegInfo))
            {
                int refCount = --veppRegInfo.m_refCount;
                // At zero the entry leaves the map; Remove does not call the disposer.
                if (refCount == 0)
                {
                    m_veppMap.Remove(vepp);
                }
            }
        }
    }
}
