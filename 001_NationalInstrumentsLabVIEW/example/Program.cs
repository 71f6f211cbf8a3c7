/*
 * The host's walk through the .NET side: the CLR version, the namespaces and classes of the
 * assembly named on the command line, and a StringBuilder created, appended to, read and closed.
 * Usage: LabVIEWExample.exe ASSEMBLY-NAME ASSEMBLY-PATH TEXT
 */
using System;
using System.Text;
using NationalInstruments.LabVIEW;

/// <summary>
/// Each step calls an entry point through the pointer that Initialize wrote into the setup. Every
/// native result it gets back (the CLR version string, the namespace listing, the instance refnums)
/// is handed to its matching free or close entry point once it has been printed.
/// </summary>
public static unsafe class Program
{
    /// <summary>
    /// args[0] is the assembly name, args[1] its path and args[2] the text to append. Error codes
    /// are only printed, and the return value is 0 whatever they are.
    /// </summary>
    public static int Main(string[] args)
    {
        // No resolve paths are passed, so resolveAssemblyCount is 0. Alloc still reserves one byte
        // for the empty array because it uses Math.Max(size, 1).
        LabVIEWHost host = LabVIEWHost.Get();
        LVAppDomainSetup* setup = host.Setup;
        // This handle is passed by address to every call, so an error's text lands in this one
        // handle and later errors reuse it.
        LStr** errStr = null;

        char* version = null;
        // The version pointer must be read before FreeCLRVersion is called, since that call gets
        // the pointer's address in order to release it.
        LabVIEWHost.Entry<CrossDomainServer.dGetCLRVersion>(setup->p_GetCLRVersion)(&version);
        Console.WriteLine("CLR version: " + new string(version));
        LabVIEWHost.Entry<CrossDomainServer.dFreeCLRVersion>(setup->p_FreeCLRVersion)(&version);

        // Alloc zeroes the block, so numNamespaces and pNamespaces start at 0 and null until the
        // listing fills them. The flag argument 0 asks for no class filter.
        LVAssemblyInfo* asmInfo = (LVAssemblyInfo*)LabVIEWHost.Alloc(sizeof(LVAssemblyInfo));
        asmInfo->asmName = LabVIEWHost.Text(args[0]);
        asmInfo->asmPath = LabVIEWHost.Text(args[1]);
        int err = LabVIEWHost.Entry<CrossDomainServer.dListClassesInAssembly>(setup->p_ListClassesInAssembly)(asmInfo, 0);
        Console.WriteLine("Classes in " + args[0] + " (error " + err + "):");
        for (int n = 0; n < asmInfo->numNamespaces; n++)
        {
            Console.WriteLine("  namespace " + new string(asmInfo->pNamespaces[n].pNamespaceName));
            for (int c = 0; c < asmInfo->pNamespaces[n].numClasses; c++)
            {
                Console.WriteLine("    " + new string(asmInfo->pNamespaces[n].pClasses[c].pClassName));
            }
        }
        // This uses numNamespaces as the listing wrote it. The free takes the field's address and
        // sets pNamespaces back to null.
        LabVIEWHost.Entry<CrossDomainServer.dFreeNamespaceArray>(setup->p_FreeNamespaceArray)(&asmInfo->pNamespaces, asmInfo->numNamespaces);

        int builder = 0;
        // No constructor arguments are passed (numParams 0, null arrays), and licenseContext is 0.
        // On success the new object's ObjectId is written into builder.
        err = LabVIEWHost.Entry<CrossDomainServer.dCreateInstanceInDomain>(setup->p_CreateInstanceInDomain)(0, LabVIEWHost.Assembly(typeof(StringBuilder)),
            LabVIEWHost.Text(typeof(StringBuilder).FullName), 0, null, null, &builder, 0, &errStr);
        Console.WriteLine("StringBuilder created (error " + err + ")");

        // There are two pointer-sized slots. Slot 0 receives the return value and slot 1 holds the
        // LStr** handle of the string argument, in the same order as types and tds.
        byte** data = LabVIEWHost.Slots(2);
        *(LStr***)data[1] = LabVIEWHost.NewString(args[2]);
        // Entry 0 of types is the return type, flagged kAfter so it is written back into slot 0.
        // The string argument is kBefore, so it is only read in.
        err = host.InvokeMethod(LabVIEWHost.kInstance, builder, typeof(StringBuilder), "Append", new[] { typeof(StringBuilder), typeof(string) },
            new[] { LabVIEWHost.kAfter, LabVIEWHost.kBefore }, data,
            LabVIEWHost.Tds((IntPtr)LabVIEWHost.Td(LabVIEWHost.kTypeRefnum), (IntPtr)LabVIEWHost.Td(LabVIEWHost.kTypeString)), &errStr);
        Console.WriteLine("Append(\"" + args[2] + "\") (error " + err + ")");
        // This closes the refnum that Append wrote into slot 0 for its return value, while builder
        // stays open for the steps below.
        LabVIEWHost.Entry<CrossDomainServer.dCloseInstance>(setup->p_CloseInstance)(*(int*)data[0], 0);

        // The call reads (isRead 1) a property, not a field, and lists one property. Texts holds
        // the class triple first, then the four strings for Length, and the int result lands in
        // slot 0.
        int isRead = 1, isField = 0, listCount = 1;
        err = LabVIEWHost.Entry<CrossDomainServer.dPropNodeSetGet>(setup->p_PropNodeSetGet)(builder, LabVIEWHost.kInstance, data, &isRead, &isField, 1, &listCount,
            LabVIEWHost.Texts(typeof(StringBuilder).FullName, typeof(StringBuilder).Assembly.FullName, "", "Length", typeof(int).FullName, typeof(int).Assembly.FullName, ""),
            LabVIEWHost.Tds((IntPtr)LabVIEWHost.Td(LabVIEWHost.kTypeIL)), &errStr);
        Console.WriteLine("Length: " + *(int*)data[0] + " (error " + err + ")");

        // Passing data + 1 makes slot 1 the return slot, so the string ToString returns replaces
        // the handle that held args[2]. types holds only the return type, since there are no
        // arguments.
        err = host.InvokeMethod(LabVIEWHost.kInstance, builder, typeof(StringBuilder), "ToString", new[] { typeof(string) }, new[] { LabVIEWHost.kAfter }, data + 1,
            LabVIEWHost.Tds((IntPtr)LabVIEWHost.Td(LabVIEWHost.kTypeString)), &errStr);
        Console.WriteLine("ToString(): " + LabVIEWHost.ReadString(*(LStr***)data[1]) + " (error " + err + ")");

        err = LabVIEWHost.Entry<CrossDomainServer.dCloseInstance>(setup->p_CloseInstance)(builder, 0);
        Console.WriteLine("StringBuilder closed (error " + err + ")");
        return 0;
    }
}
