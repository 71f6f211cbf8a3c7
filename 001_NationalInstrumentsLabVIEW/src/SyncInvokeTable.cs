using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;
using System.ComponentModel;

namespace NationalInstruments.LabVIEW
{
    /// <summary>
    /// <para>
    /// This class contains a table of ISynchronizeInvoke objects. The table
    /// is used to figure out if the control is cross-threaded and therefore if
    /// it needs to be synchronized. 
    /// </para>
    /// </summary>
    internal sealed class SyncInvokeTable
    {
        // Constructor
        public SyncInvokeTable()
        {

            m_syncInvokeTable = new Hashtable();
            m_lock = new Object();
        }

        /// <summary>
        /// <para>
        /// Add a control to the synchronous invoke table. 
        /// </para>
        /// </summary>
        /// <param name="key">
        /// The control's key (control is itself the key).
        /// </param>
        /// <param name="control">
        /// The control to add as an ISynchronizeInvoke
        /// </param>
        public void AddControl(object key, ISynchronizeInvoke control)
        {
            object target = GCHandle.Alloc(control, GCHandleType.Weak);
            Monitor.Enter(m_lock);
            try
            {
                m_syncInvokeTable[key] = target;
            }
            finally
            {
                Monitor.Exit(m_lock);
            }
        }

        /// <summary>
        /// <para>
        /// Remove a control from the table.
        /// </para>
        /// </summary>
        /// <param name="key">
        /// Key (object) is removed from the table.
        /// </param>
        public void RemoveControl(object key)
        {
            Monitor.Enter(m_lock);
            try
            {
                object target = m_syncInvokeTable[key];
                if (target != null)
                {
                    GCHandle tempTarget = (GCHandle)target;
                    tempTarget.Free();
                }
                m_syncInvokeTable.Remove(key);
            }
            finally
            {
                Monitor.Exit(m_lock);
            }
        }

        /// <summary>
        /// <para>
        /// Find the control looking up the key.
        /// </para>
        /// </summary>
        /// <param name="key">
        /// The key to lookup as a System.Object.
        /// </param>
        /// <returns>
        /// An ISynchronizeInvoke reference if a control with that key is found.
        /// </returns>
        public ISynchronizeInvoke LookupControl(object key)
        {
            ISynchronizeInvoke control = null;

            Monitor.Enter(m_lock);
            try
            {
                object target = m_syncInvokeTable[key];
                if (target != null)
                {
                    GCHandle gcTarget = (GCHandle)target;
                    control = gcTarget.Target as ISynchronizeInvoke;
                    if (control == null)
                    {
                        RemoveControl(key);
                    }
                }
            }
            finally
            {

                Monitor.Exit(m_lock);
            }
            return control;
        }
        private object m_lock;
        Hashtable m_syncInvokeTable;
    }
}
