/*
 * Resolves assemblies the runtime cannot find by looking them up in a process-wide table of
 * name-to-path entries. RegisterAssemblyPath fills the table under lowercased names. Resolver,
 * which has the signature of a ResolveEventHandler, answers requests for
 * NationalInstruments.LabVIEW with the executing assembly and loads other names from their
 * registered path. Both methods take the table's lock.
 */
using System;
using System.Reflection;
using System.Collections;
using System.Security.Policy;

namespace NationalInstruments.LabVIEW
{
	sealed class CompInfoAssemblyResolver
	{
		private static System.Collections.Hashtable m_pathRegistry = new System.Collections.Hashtable();

		public CompInfoAssemblyResolver()
		{
		}

		// RegisterAssemblyPath - Inserts an assemblyName and assemblyPath key-value pair 
		// into the path registry. 
		public static void RegisterAssemblyPath(string assemblyName, string assemblyPath)
		{
			// A null or empty path leaves any earlier entry in place, while a repeated name
			// overwrites the old path. A null name throws.
			string key = assemblyName.ToLower();
			System.Threading.Monitor.Enter(m_pathRegistry);
			try
			{
				if (null != assemblyPath)
				{
					if (0 != assemblyPath.Length)
					{
						m_pathRegistry[key] = assemblyPath;
					}
				}
			}
			finally
			{
				System.Threading.Monitor.Exit(m_pathRegistry);
			}
		}

		public static System.Reflection.Assembly Resolver(object sender, ResolveEventArgs args)
		{
			string name;
			string cname;
			string path = null;
			System.Reflection.Assembly asm = null;

			try
			{
				// if we don't know this assembly, return null because we can't resolve it
				if (null != args.Name)
				{
					name = args.Name;

					if ((0 != name.Length))
					{
						// trim off the whitespace around the assembly name so it matches the registered keys
						name = name.Trim();

						// find the NationalInstruments.LabVIEW.dll if this is what we need
						cname = name.ToLower(); 
						const string prefix = "nationalinstruments.labview,";
						// Matches only when the lowercased name begins with the short name
						// followed by a comma, as in a full display name.
						if (0 == System.String.Compare(cname, 0, prefix, 0, prefix.Length))
						{
							asm = System.Reflection.Assembly.GetExecutingAssembly();
						}
						else
						{
							// if it's not nationalinstruments.labview.dll, lookup the path and
							// make sure we actually can load that path
							System.Threading.Monitor.Enter(m_pathRegistry);
							try
							{
								// The lookup key is the whole trimmed, lowercased requested name,
								// so an entry is found only if it was registered under that same
								// text.
								path = m_pathRegistry[cname] as string;
								if ((null != path) && (0 != path.Length))
								{
									asm = System.Reflection.Assembly.LoadFrom(path);
								}
							}
							finally
							{
								System.Threading.Monitor.Exit(m_pathRegistry);
							}
						}
					}
				}
			}
			catch (System.Exception )
			{
				asm = null;
			}

			return asm;
		} // Resolver
	} // CompInfoAssemblyResolver
} // NationalInstruments.LabVIEW
