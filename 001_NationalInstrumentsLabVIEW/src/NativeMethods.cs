/*
 * Native functions: the C runtime's allocator, and LabVIEW's run-time engine exports (lvrt)
 * named after LabVIEW's extcode API. A handle is a pointer to a pointer to the block.
 */
using System.Runtime.InteropServices;

namespace NationalInstruments.LabVIEW
{
    /// <summary>
    /// Every member is a bare cdecl extern with raw pointer arguments and results, so the caller
    /// keeps ownership and lifetime of every block they touch.
    /// </summary>
    internal static unsafe class NativeMethods
    {
        /// <summary>
        /// Pairs with malloc and calloc below: blocks from those go back through free, while
        /// handles from DSNewHandle go back through DSDisposeHandle.
        /// </summary>
        [DllImport("MSVCRT.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern void free(void* p);
        [DllImport("MSVCRT.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern void* malloc(nuint size);
        /// <summary>
        /// Unlike malloc, calloc zero-fills count times size bytes, e.g. calloc(4, 8) gives 32 zero
        /// bytes.
        /// </summary>
        [DllImport("MSVCRT.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern void* calloc(nuint count, nuint size);

        [DllImport("lvrt", CallingConvention = CallingConvention.Cdecl)]
        public static extern int FIsAPath(PathRef* path);
        [DllImport("lvrt", CallingConvention = CallingConvention.Cdecl)]
        public static extern byte** PathToCString(PathRef* path);
        [DllImport("lvrt", CallingConvention = CallingConvention.Cdecl)]
        public static extern int FTextToPath(byte* text, int tlen, PathRef** path);
        /// <summary>
        /// Returns a handle whose block holds size bytes; DSSetHandleSize resizes that block and
        /// DSDisposeHandle releases it.
        /// </summary>
        [DllImport("lvrt", CallingConvention = CallingConvention.Cdecl)]
        public static extern byte** DSNewHandle(nuint size);
        [DllImport("lvrt", CallingConvention = CallingConvention.Cdecl)]
        public static extern int DSSetHandleSize(void* handle, nuint size);
        [DllImport("lvrt", CallingConvention = CallingConvention.Cdecl)]
        public static extern int DSDisposeHandle(void* handle);
        [DllImport("lvrt", CallingConvention = CallingConvention.Cdecl)]
        public static extern int ReleaseEntryPointForCallback(byte* vepp);
    }
}
