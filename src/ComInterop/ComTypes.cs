/*
 * Declares managed versions of COM and Win32 structures, enumerations and interfaces for
 * marshaling; none of them has behaviour. The structs use C#'s default sequential layout, so field
 * order is the order in native memory and must not be rearranged. The interfaces are ComImport
 * declarations whose method order is their vtable order. ComHelper uses IClassFactory to create
 * objects and IPropertyBag to read a moniker's friendly name.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
#pragma warning disable 1591
namespace ComInterop 
{
    public struct ACL
    {
        public char AclRevision;
        public char Sbz1;
        public short AclSize;
        public short AceCount;
        public short Sbz2;
    }

    /// <summary>
    /// cbSize gives the byte count of the data at pBlobData, and that memory belongs to whoever
    /// fills the struct.
    /// </summary>
    public struct BLOB
    {
        public int cbSize;
        public IntPtr pBlobData;
    }

    public struct BSTRBLOB
    {
        public int cbSize;

        public IntPtr pData;
    }

    public struct BYTE_BLOB
    {
        public int clSize;
        public byte abData;
    }

    public struct BYTE_SIZEDARR
    {
        public int clSize;
        public IntPtr pData;
    }

    /// <summary>
    /// Counted array: cElems is the element count and pElems points at unmanaged memory that this
    /// struct neither allocates nor frees. The same pairing appears in the other CA structs below.
    /// </summary>
    public struct CABOOL
    {
        public uint cElems;
        public IntPtr pElems;
    }

    public struct CABSTR
    {
        public uint cElems;
        [MarshalAs(UnmanagedType.BStr)]
        public string pElems;
    }

    public struct CABSTRBLOB
    {
        public uint cElems;
        public IntPtr pElems;
    }

    public struct CAC
    {
        public uint cElems;
        public IntPtr pElems;
    }
    public struct CACLIPDATA
    {
        public uint cElems;
        public IntPtr pElems;
    }

    public struct CACLSID
    {
        public uint cElems;
        public IntPtr pElems;
    }

    public struct CACY
    {
        public uint cElems;
        public IntPtr pElems;
    }

    public struct CADATE
    {
        public uint cElems;
        public IntPtr pElems;
    }
    public struct CADBL
    {
        public uint cElems;
        public IntPtr pElems;
    }
    public struct CAFILETIME
    {
        public uint cElems;
        public IntPtr pElems;
    }
    public struct CAFLT
    {
        public uint cElems;
        public IntPtr pElems;
    }
    public struct CAH
    {
        public uint cElems;
        public IntPtr pElems;
    }

    public struct CAI
    {
        public uint cElems;
        public IntPtr pElems;
    }

    public struct CAL
    {
        public uint cElems;
        public IntPtr pElems;
    }

    public struct CALPSTR
    {
        public uint cElems;
        [MarshalAs(UnmanagedType.LPStr)]
        public string pElems;
    }

    public struct CALPWSTR
    {
        public uint cElems;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pElems;
    }
    public struct CAPROPVARIANT
    {
        public uint cElems;
        public IntPtr pElems;
    }

    public struct CASCODE
    {
        public uint cElems;
        public IntPtr pElems;
    }

    public struct CAUB
    {
        public uint cElems;
        public IntPtr pElems;
    }

    public struct CAUH
    {
        public uint cElems;
        public IntPtr pElems;
    }
    public struct CAUI
    {
        public uint cElems;
        public IntPtr pElems;
    }
    public struct CAUL
    {
        public uint cElems;
        public IntPtr pElems;
    }
    public struct CLIPDATA
    {
        public int cbSize;
        public int ulClipFmt;
        public IntPtr pClipData;
    }

    /// <summary>
    /// pwszServerPrincName is marshaled as a UTF-16 string, while pAuthIdentityData stays a raw
    /// pointer the caller manages.
    /// </summary>
    public struct COAUTHINFO
    {
        public int dwAuthnSvc;
        public int dwAuthzSvc;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pwszServerPrincName;
        public int dwAuthnLevel;
        public int dwImpersonationLevel;
        public IntPtr pAuthIdentityData;
        public int dwCapabilities;
    }

    /// <summary>
    /// Each member is one more than the one before, giving 0, 1, 2 and 3.
    /// </summary>
    public enum CONDITION_TYPE
    {
        CT_AND_CONDITION = 0,
        CT_OR_CONDITION = (CT_AND_CONDITION + 1),
        CT_NOT_CONDITION = (CT_OR_CONDITION + 1),
        CT_LEAF_CONDITION = (CT_NOT_CONDITION + 1)
    }

    public struct CSPLATFORM
    {
        public int dwPlatformId;
        public int dwVersionHi;
        public int dwVersionLo;
        public int dwProcessorArch;

    }
    /// <summary>
    /// The fields take 2 + 1 + 1 + 4 = 8 bytes before Lo64, so Lo64 starts at offset 8 with no
    /// padding, for 16 bytes in all.
    /// </summary>
    public struct DECIMAL
    {
        public short wReserved;
        public byte scale;
        public byte sign;
        public int Hi32;
        public long Lo64;
    }

    /// <summary>
    /// Each value is a separate bit: 1, 2, 4 and 8.
    /// </summary>
    public enum DVASPECT
    {
        DVASPECT_CONTENT = 1,
        DVASPECT_THUMBNAIL = 2,
        DVASPECT_ICON = 4,
        DVASPECT_DOCPRINT = 8
    }

    public struct DWORD_BLOB
    {
        public int clSize;
        public int alData;
    }

    public struct DWORD_SIZEDARR
    {
        public int clSize;
        public IntPtr pData;
    }

    /// <summary>
    /// The two signed halves form one 64-bit value as ((long)dwHighDateTime &lt;&lt; 32) |
    /// (uint)dwLowDateTime, and the low half must be read unsigned. For example, high 1 and low -1
    /// give 4294967296 + 4294967295 = 8589934591.
    /// </summary>
    public struct FILETIME
    {
        public int dwLowDateTime;
        public int dwHighDateTime;
    }

    public struct FLAGGED_BYTE_BLOB
    {
        public int fFlags;
        public int clSize;
        public byte abData;
    }

    public struct FLAGGED_WORD_BLOB
    {
        public int fFlags;
        public int clSize;
        public short asData;
    }

    public struct GDI_NONREMOTE
    {
        public int fContext;
        public int u;
    }
    public struct HYPER_SIZEDARR
    {
        public int clSize;
        public IntPtr pData;
    }
    /// <summary>
    /// PreserveSig makes both methods return the HRESULT as an int instead of throwing, which lets
    /// ComHelper.CreateInstance test for zero.
    /// </summary>
    [ComImport()]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [Guid("00000001-0000-0000-C000-000000000046")]
    public interface IClassFactory
    {
        [MethodImpl(MethodImplOptions.PreserveSig)]
        [return: MarshalAs(UnmanagedType.Error)]
        int CreateInstance(IntPtr pUnkOuter, ref Guid riid, out IntPtr ppvObject);

        [MethodImpl(MethodImplOptions.PreserveSig)]
        [return: MarshalAs(UnmanagedType.Error)]
        int LockServer(bool fLock);
    }
    [ComImport()]
    [Guid("3127CA40-446E-11CE-8135-00AA004BB851")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IErrorLog
    {
        /// <summary>
        /// The status stays a return value, and pExcepInfo is passed by reference as input only.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig)]
        [return: MarshalAs(UnmanagedType.Error)]
        int AddError(
            [In(), MarshalAs(UnmanagedType.LPWStr)]
            string pszPropName,
            [In()]
            ref System.Runtime.InteropServices.EXCEPINFO pExcepInfo);
    }

    public enum INTERVAL_LIMIT_KIND
    {
        ILK_EXPLICIT_INCLUDED = 0,
        ILK_EXPLICIT_EXCLUDED = 1,
        ILK_NEGATIVE_INFINITY = 2,
        ILK_POSITIVE_INFINITY = 3
    }

    /// <summary>
    /// Only Read, its first method, is declared. A failing HRESULT from Read is thrown.
    /// </summary>
    [ComImport()]
    [Guid("55272A00-42CB-11CE-8135-00AA004BB851")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IPropertyBag
    {
        /// <summary>
        /// pVar receives the property converted from a VARIANT to an object, and pErrorLog may be
        /// null, as ComHelper passes it.
        /// </summary>
        void Read(
            [In(), MarshalAs(UnmanagedType.LPWStr)]
            string pszPropName,
            out object pVar,
            [In()]
            IErrorLog pErrorLog);
    }

    [ComImport()]
    [Guid("00000000-0000-0000-C000-000000000046")]
    [ComVisibleAttribute(false)]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IUnknown
    {
        [PreserveSig]
        int QueryInterface(ref Guid riid, out IntPtr ppvObject);

        [PreserveSig]
        int AddRef();

        [PreserveSig]
        int Release();
    }
    /// <summary>
    /// Only the 64-bit whole of the value is exposed, as one field.
    /// </summary>
    public struct LARGE_INTEGER
    {
        public long QuadPart;
    }

    public struct LOGPALETTE
    {
        public short palVersion;
        public short palNumEntries;
        public PALETTEENTRY palPalEntry;
    }

    /// <summary>
    /// MEMCTX_UNKNOWN and MEMCTX_SAME are negative (-1 and -2), so code must not assume
    /// non-negative values or treat them as bit flags.
    /// </summary>
    public enum MEMCTX
    {
        MEMCTX_TASK = 1,
        MEMCTX_SHARED = 2,
        MEMCTX_MACSYSTEM = 3,
        MEMCTX_UNKNOWN = -1,
        MEMCTX_SAME = -2
    }

    /// <summary>
    /// hwnd, wParam and lParam are IntPtr, so their sizes and the struct's total size follow the
    /// process's pointer width.
    /// </summary>
    public struct MSG
    {
        public IntPtr hwnd;
        public int message;
        public IntPtr wParam;
        public IntPtr lParam;
        public int time;
        public POINT pt;
    }

    /// <summary>
    /// The chained increments give 0 through 4.
    /// </summary>
    public enum MSHCTX
    {
        MSHCTX_LOCAL = 0,
        MSHCTX_NOSHAREDMEM = (MSHCTX_LOCAL + 1),
        MSHCTX_DIFFERENTMACHINE = (MSHCTX_NOSHAREDMEM + 1),
        MSHCTX_INPROC = (MSHCTX_DIFFERENTMACHINE + 1),
        MSHCTX_CROSSCTX = (MSHCTX_INPROC + 1)
    }

    public enum NAMED_ENTITY_CERTAINTY
    {
        NEC_LOW = 0,
        NEC_MEDIUM = 1,
        NEC_HIGH = 2
    }

    public struct OBJECTID
    {
        public Guid Lineage;
        public int Uniquifier;
    }

    public struct PALETTEENTRY
    {
        public byte peRed;
        public byte peGreen;
        public byte peBlue;
        public byte peFlags;
    }

    public struct POINT
    {
        public int x;
        public int y;
    }
    #pragma warning restore 1591
}
