/*
 * Declares P/Invoke entry points into Kernel32 and olepro32 for loading libraries, finding
 * exports, copying memory and showing OLE property frames; ComHelper calls GetProcAddress to
 * locate a library's class-object export.
 */
using System;
using System.Runtime.InteropServices;
using System.Security;

namespace ComInterop
{
    /// <summary>
    /// Native Methods definitions
    /// </summary>
    public class NativeMethods
    {
        #region Kernel32 methods

        [DllImport("Kernel32.dll")]
        [SuppressUnmanagedCodeSecurity()]
        public static extern IntPtr LoadLibrary([In()] string lpFileName);

        /// <summary>
        /// Ansi because GetProcAddress takes only ANSI export names; a zero return means the export
        /// is absent.
        /// </summary>
        [DllImport("Kernel32.dll", CharSet = CharSet.Ansi)]
        [SuppressUnmanagedCodeSecurity()]
        public static extern IntPtr GetProcAddress([In()] IntPtr hModule, [In()] string lpProcName);

        [DllImport("Kernel32.dll")]
        [SuppressUnmanagedCodeSecurity()]
        public static extern bool FreeLibrary([In()] IntPtr hModule);

        /// <summary>
        /// EntryPoint maps this name to RtlMoveMemory, which copies Length bytes and accepts
        /// overlapping ranges.
        /// </summary>
        [DllImport("kernel32.dll", EntryPoint = "RtlMoveMemory")]
        [SuppressUnmanagedCodeSecurity()]
        public static extern void CopyMemory(
            IntPtr Destination,
            IntPtr Source,
            [MarshalAs(UnmanagedType.U4)]int Length);
        #endregion

        /// <summary>
        /// ppUnk is marshaled as a C array of IUnknown pointers, one for each object, with cObjects
        /// as its length.
        /// </summary>
        [DllImport("olepro32.dll", CharSet = CharSet.Unicode, ExactSpelling = true)]
        [SuppressUnmanagedCodeSecurity()]
        public static extern int OleCreatePropertyFrame(
            [In()]IntPtr hwndOwner,
            [In()]int x,
            [In()]int y,
            [In(), MarshalAs(UnmanagedType.LPWStr)]string lpszCaption,
            [In()]int cObjects,
            [In(), MarshalAs(UnmanagedType.LPArray, ArraySubType=UnmanagedType.IUnknown)] object[] ppUnk,
            [In()]int cPages,
            [In()]IntPtr pPageClsID,
            [In()]int lcid,
            [In()]int dwReserved,
            [In()]IntPtr pvReserved);
    }
}
