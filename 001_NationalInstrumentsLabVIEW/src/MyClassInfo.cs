using System;
using System.Runtime.InteropServices;

namespace NationalInstruments.LabVIEW
{
    // MyClassInfo class is used to contain type's full name and flags
    internal sealed class MyClassInfo : IComparable
    {
        /// <summary>
        /// Type's full name.
        /// </summary>
        public string Name
        {
            get { return this.m_name; }
        }

        /// <summary>
        /// Object Flags.
        /// </summary>
        public int Flags
        {
            get { return this.m_flags; }
        }

        public MyClassInfo(string name, int flag)
        {
            m_name = name;
            m_flags = flag;
        }
        public int CompareTo(object obj)
        { 
            MyClassInfo other = obj as MyClassInfo;
            if (other == null)
            {
                throw new ArgumentException();
            }
            return m_name.CompareTo(other.m_name);
        }
        [return: MarshalAs(UnmanagedType.U1)]
        public sealed override bool Equals(object obj)
        { 
            MyClassInfo other = obj as MyClassInfo;
            if (other == null)
            {
                return false;
            }
            else
	        {
                return (m_name.CompareTo(other.m_name) == 0);
	        }
        }
        // string data member contains full name of type
        string m_name;
        // integer contains flags
        int m_flags;
    }
}
