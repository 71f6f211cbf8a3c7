/*
 * Keeps license keys for licensed components in a table keyed by the type's full name, with a
 * usage mode fixed at construction. The LicenseContext overrides that take a Type reduce to the
 * string-keyed methods through Type.FullName, so keys stored by name are found by .NET license
 * lookups, and the reverse also holds.
 */
using System;
using System.Reflection;
using System.ComponentModel;
using System.Collections;

namespace NationalInstruments.LabVIEW
{
    // LVLicenseContext class stores the license keys of licensed
    // components by type name.
    internal sealed class LVLicenseContext : LicenseContext
    {
        private Hashtable m_savedLicenseKeys;
        private LicenseUsageMode m_usageMode;
        public LVLicenseContext(LicenseUsageMode mode)
        {
            m_savedLicenseKeys = null;
            m_usageMode = mode;
        }

        public string GetSavedLicenseKey(string typeName)
        {
            Hashtable licenseKeyTable = m_savedLicenseKeys;
            // Before any key is set the table is null, so every lookup returns null; an unknown
            // name also returns null.
            return (licenseKeyTable != null) ? (string)licenseKeyTable[typeName] : null;
        }

        public sealed override string GetSavedLicenseKey(
            System.Type type,
            System.Reflection.Assembly resourceAssembly)
        {
            return GetSavedLicenseKey(type.FullName);
        }

        public void SetSavedLicenseKey(string typeName, string key)
        {
            if (m_savedLicenseKeys == null)
            {
                m_savedLicenseKeys = new Hashtable();
            }
            // Setting a key for the same type again replaces the earlier key.
            m_savedLicenseKeys[typeName] = key;
        }

        public sealed override void SetSavedLicenseKey(System.Type type, string key)
        {
            SetSavedLicenseKey(type.FullName, key);
        }

        public override LicenseUsageMode UsageMode
        {
            get
            {
                return m_usageMode;
            }

        }
    }
}
