using System;
using System.Collections;
using System.Runtime.InteropServices;

namespace NationalInstruments.LabVIEW
{
    // NamespaceInfo class is used to contain the namespace names and classlist
    // present in the each name space in the assembly
    internal sealed class NSpaceInfo : IComparable
    {
        /// <summary>
        /// NameSpace string.
        /// </summary>
        public string NameSpace
        {
            get { return m_namespace; }
        }

        /// <summary>
        /// Classes List.
        /// </summary>
        public ArrayList ClassInformationList
        {
            get { return m_classInformationList; }
        }

        public NSpaceInfo(string namespaceString, MyClassInfo classInfo)
        {
            m_namespace = namespaceString;
            m_classInformationList = new ArrayList();
            m_classInformationList.Add(classInfo);
        }

        public void Append(MyClassInfo classInfo)
        {
            m_classInformationList.Add(classInfo);
        }

        public int CompareTo(object obj)
        { 
            NSpaceInfo other = obj as NSpaceInfo;
            if (other == null)
            {
                throw new ArgumentException();
            }
            return m_namespace.CompareTo(other.m_namespace);
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public sealed override bool Equals(object obj)
        {
            NSpaceInfo other = obj as NSpaceInfo;
            if (other == null)
            {
                return false;
            }
            else
            {
                return (m_namespace.CompareTo(other.m_namespace) == 0);
            }
    
        }
        // string data member contains name of namespace
        string m_namespace;
        // ArrayList of MyClassInfo
        ArrayList m_classInformationList;
    }
}
