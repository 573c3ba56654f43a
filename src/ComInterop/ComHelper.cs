/*
 * Obtains COM class factories directly from a loaded library's exported class-object function,
 * creates objects from them and reads a moniker's friendly name; it also declares P/Invoke and
 * GUID values for the runtime shim library. GetIClassFactory(hModule, classId) looks up the export
 * address with NativeMethods.GetProcAddress and hands it to the pointer overload. That overload
 * emits a one-off dynamic method that calls the address with the class id and the IClassFactory
 * interface id, and returns the interface pointer. The factory it yields can be passed to
 * CreateInstance, which wraps the new object and drops the raw reference.
 */
using System;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Reflection;
using  System.Reflection.Emit;
using System.Runtime.InteropServices.ComTypes;

namespace ComInterop
{
    /// <summary>
    /// Helper class for COM Interop
    /// </summary>
    public class ComHelper
    {
        /// <summary>
        /// Delegate shape of a class-object export: the class id and the factory interface id go by
        /// reference, the interface pointer comes back through unk, and an int status is the
        /// result.
        /// </summary>
        public delegate int GetClassObject(ref Guid classId, ref Guid FactoryGuid, out IntPtr unk);

        /// <summary>
        /// Zero handle, used both as the 'not found' value when comparing addresses and pointers
        /// and as the null outer object passed to CreateInstance.
        /// </summary>
        public readonly static IntPtr NullHandle = IntPtr.Zero;
        public const int NullValue = 0;

        /// <summary>
        /// Export name passed to GetProcAddress, and also the name given to the emitted global
        /// method so that GetMethod can find it again.
        /// </summary>
        public const string DllGetClassObject = "DllGetClassObject";

        /// <summary>
        /// Get a library's IClassFactory
        /// </summary>
        ///<param name="hModule">handle to module</param>
        ///<param name="classId">class id to find</param>
        /// <returns></returns>
        public static IClassFactory GetIClassFactory(IntPtr hModule, Guid classId)
        {
            IClassFactory iFactory;
            // GetProcAddress returns zero when the module lacks this export; the overload below
            // then emits nothing and leaves the factory null.
            IntPtr procAddr = NativeMethods.GetProcAddress(hModule, DllGetClassObject);

            // The bool result is dropped, so callers of this overload see failure only as a null
            // return.
            GetIClassFactory(procAddr, classId, out iFactory);

          

            return iFactory;
           
            

        }

         /// <summary>
        /// Get a library's IClassFactory
        /// </summary>
        ///<param name="hProcAddress">address of the library's DllGetClassObject</param>
        ///<param name="classId">class id to find</param>
       ///<param name="iFactory">class factory interface, if found</param>
        /// <returns></returns>
        public static bool GetIClassFactory(IntPtr hProcAddress, Guid classId, out IClassFactory iFactory)
        {
            // Assigned first, so every path, including a zero address, ends with a null factory
            // and a false result.
            iFactory = null;

            if (hProcAddress != ComHelper.NullHandle)
            {
                // Create a local name whose scope is valid only to the assembly that it is defined
                AssemblyName assName = new AssemblyName();
                // A fresh GUID name for each call keeps the names of the dynamic assemblies
                // distinct; each call with a nonzero address creates a new assembly.
                assName.Name = Guid.NewGuid().ToString();

                // Run access keeps the assembly in memory for execution only; it is never saved.
                AssemblyBuilder assBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(assName, AssemblyBuilderAccess.Run);

                ModuleBuilder modBuilder = assBuilder.DefineDynamicModule(Guid.NewGuid().ToString());

                Type returnType = typeof(IntPtr);
                // The emitted method takes both Guids by value, and the IL below passes their
                // addresses, which is what the native function's by-reference parameters expect.
                Type[] parameterTypes = new Type[] { typeof(Guid), typeof(Guid) };

                // A module-level static method avoids defining a type; it is invoked through
                // reflection further down.
                MethodBuilder methodBuilder = modBuilder.DefineGlobalMethod(
                    DllGetClassObject,
                    MethodAttributes.Public | MethodAttributes.Static,
                    returnType,
                    parameterTypes);

                // Interface id requested from the export, taken from the Guid attribute on the
                // IClassFactory declaration.
                Guid iid = typeof(IClassFactory).GUID;

                ILGenerator methodILGen = methodBuilder.GetILGenerator();

                // Local 0 receives the interface pointer that the native function writes through
                // its third argument.
                LocalBuilder retVal = methodILGen.DeclareLocal(typeof(IntPtr));

                // Pushes, in order, the address of argument 0 (class id), argument 1 (interface
                // id) and local 0, matching the three pointer parameters of the calli signature
                // below.
                methodILGen.Emit(OpCodes.Ldarga_S, 0);
                methodILGen.Emit(OpCodes.Ldarga_S, 1);
                methodILGen.Emit(OpCodes.Ldloca_S, 0);

                // calli expects the target address on the stack after the arguments, so the
                // address is embedded as a constant of pointer width: Ldc_I4 in a 4-byte process,
                // Ldc_I8 in an 8-byte one. The emitted method is therefore tied to this one
                // address.
                if (IntPtr.Size == 4)
                {
                    methodILGen.Emit(OpCodes.Ldc_I4, hProcAddress.ToInt32());
                }
                else if (IntPtr.Size == 8)
                {
                    methodILGen.Emit(OpCodes.Ldc_I8, hProcAddress.ToInt64());
                }
                else
                {
                    // Any other pointer size is rejected before the method is completed.
                    throw new PlatformNotSupportedException();
                }

                
                // Unmanaged stdcall through the embedded address with three pointer-sized
                // arguments; the declared pointer-sized return carries the native status.
                methodILGen.EmitCalli(OpCodes.Calli, System.Runtime.InteropServices.CallingConvention.StdCall, returnType, new Type[] { typeof(IntPtr), typeof(IntPtr), typeof(IntPtr) });

                // The status is discarded, so success is judged only from the pointer left in
                // local 0.
                methodILGen.Emit(OpCodes.Pop);
                methodILGen.Emit(OpCodes.Ldloc, 0);

                methodILGen.Emit(OpCodes.Ret);
                // The module's global methods are completed here, after all IL is emitted and
                // before GetMethod looks the method up.
                modBuilder.CreateGlobalFunctions();

                MethodInfo methodInfo = modBuilder.GetMethod(DllGetClassObject);

                IntPtr ptrObj = IntPtr.Zero;

                try
                {

                    // The Guids are boxed into the argument array and unboxed by reflection; any
                    // exception from the invocation or from the native call is caught below.
                    ptrObj = (IntPtr)methodInfo.Invoke(null, new object[] { classId, iid });
                   
                }
                catch (Exception ex)
                {
                    // The exception is only traced, so ptrObj stays zero and the method returns
                    // false instead of throwing.
                    Trace.WriteLine(ex.ToString());
                }

                if (ptrObj != ComHelper.NullHandle)
                {
                    // GetObjectForIUnknown takes its own reference for the wrapper, so the
                    // reference from the native call is released right after. If the object does
                    // not support IClassFactory, 'as' yields null and the method returns false.
                    iFactory = Marshal.GetObjectForIUnknown(ptrObj) as IClassFactory;

                    Marshal.Release(ptrObj);
                }
            }
   
            return iFactory != null;

        }


        /// <summary>
        /// Create an instance from an IClassFactory
        /// </summary>
       ///<param name="classFactory">class factory interface</param>
        ///<param name="clsId">id to request</param>
        /// <returns></returns>
        public static object CreateInstance(IClassFactory classFactory, Guid clsId)
        {
            IntPtr ppvObj;

            // A null outer pointer means no aggregation, and clsId is passed as the interface id
            // asked of the factory. Only a status of exactly zero counts as success; any other
            // value returns null.
            if (classFactory.CreateInstance(ComHelper.NullHandle, ref clsId, out ppvObj) == 0)
            {
                // The wrapper holds its own reference, so the raw one from CreateInstance is
                // released next.
                object obj = Marshal.GetObjectForIUnknown(ppvObj);

                Marshal.Release(ppvObj);

                return obj;
            }

            return null;
        }
 
        /// <summary>
        /// Gets the friendly moniker name
        /// </summary>
        /// <param name="moniker">moniker to use</param>
        /// <param name="friendName">friendly name</param>
        /// <returns>true if successful</returns>
        public static bool GetIMonikerFriendlyName(IMoniker moniker, out string friendName)
        {
            // friendName stays null on every failure path.
            friendName = null;

            IPropertyBag iProperty = null;
            object iObjectPropertyBag = null;
            object oFriendlyName = null;
            

            try
            {
                 Guid iidContentType = typeof(IPropertyBag).GUID;

                 // Uses a null bind context and a null left moniker, and requests the storage
                 // through the IPropertyBag interface id.
                 moniker.BindToStorage(null, null, ref iidContentType, out iObjectPropertyBag);
                
                 // If the bound object is not a property bag, iProperty is null and the Read call
                 // throws, which the catch turns into false.
                 iProperty = iObjectPropertyBag as IPropertyBag;
                
                 // Read throws on a failing status, and no error log is passed.
                 iProperty.Read("FriendlyName", out oFriendlyName, null);

                 // A value that is not a string leaves friendName null while the method still
                 // returns true.
                 friendName = oFriendlyName as string;
               

            }
            catch
            {
                // Every exception, of any type, becomes false; the finally block still runs before
                // the return.
                return false;

            }
            finally
            {
                iProperty = null;

                if (iObjectPropertyBag != null)
                {
                    // ReleaseComObject drops the wrapper's hold on the bag at once instead of
                    // waiting for finalization, on both the success and the failure path.
                    Marshal.ReleaseComObject(iObjectPropertyBag);

                    iObjectPropertyBag = null;

                }

            }
            return true;
        }

  
    }

    namespace MSCOREE
    {
        /// <summary>
        /// Class of GUIDS for managed COM Interop
        /// </summary>
        public class GUIDS
        {
            /// <summary>
            /// Named GUID values used with the binding and activation calls in API; they are parsed
            /// once, when the class is first used.
            /// </summary>
            public static readonly Guid mscoree = new Guid(@"5477469e-83b1-11d2-8b49-00a0c9b7c9c4");
            public static readonly Guid CorRuntimeHost = new Guid(@"CB2F6723-AB3A-11d2-9C40-00C04FA30A3E");
            public static readonly Guid ComCallUnmarshal = new Guid(@"3F281000-E95A-11d2-886B-00C04F869F04");
            public static readonly Guid IObjectHandle = new Guid(@"C460E2B4-E199-412a-8456-84DC3E4838C3");
            public static readonly Guid IManagedObject = new Guid(@"C3FCC19E-A970-11d2-8B5A-00A0C9B7C9C4");
            public static readonly Guid IApartmentCallback = new Guid(@"178E5337-1528-4591-B1C9-1C6E484686D8");
            public static readonly Guid ICatalogServices = new Guid(@"04C6BE1E-1DB1-4058-AB7A-700CCCFBF254");
            public static readonly Guid ICorRuntimeHost = new Guid(@"CB2F6722-AB3A-11d2-9C40-00C04FA30A3E");
            public static readonly Guid ICorThreadpool = new Guid(@"84680D3A-B2C1-46e8-ACC2-DBC0A359159A");
            public static readonly Guid IDebuggerThreadControl = new Guid(@"23d86786-0bb5-4774-8fb5-e3522add6246");
        }

        /// <summary>
        /// Flags for CorBindToRuntimeEx. No member is declared, since no caller names one.
        /// </summary>
        public enum STARTUP_FLAGS
        {
        }

        /// <summary>
        /// Declares no members, so a reference received from CorBindToRuntimeEx can be held or
        /// released but no host method can be called through it.
        /// </summary>
        [ComImport()]
        [Guid("CB2F6722-AB3A-11d2-9C40-00C04FA30A3E")]
        [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
        public interface ICorRuntimeHost
        {
        }

        /// <summary>
        /// API Calls to mscoree.dll
        /// </summary>
        public class API
        {

            /// <summary>
            /// This overload returns the host as a runtime wrapper of ICorRuntimeHost. Strings
            /// marked LPWStr are passed as UTF-16 even though the import sets no CharSet.
            /// </summary>
            [DllImport("Mscoree.dll")]
            [PreserveSig]
            public static extern int CorBindToRuntimeEx([MarshalAs(UnmanagedType.LPWStr)]string pwszVersion,
                [MarshalAs(UnmanagedType.LPWStr)]string pwszBuildFlavor,
                STARTUP_FLAGS flags,
                ref Guid rclsid,
                ref Guid riid,
                [Out()]out ICorRuntimeHost ppv);

            /// <summary>
            /// Buffer-style call: the caller supplies unmanaged memory and its capacity in
            /// cchBuffer, and dwLength receives a length from the native side.
            /// </summary>
            [DllImport("Mscoree.dll")]
            [PreserveSig]
            public static extern int GetCORSystemDirectory(IntPtr pbuffer,
                int cchBuffer,
                out int dwLength);


            [DllImport("Mscoree.dll")]
            [PreserveSig]
            public static extern int GetCORVersion(IntPtr pbBuffer,
                int cchBuffer,
                out int dwLength);

            [DllImport("Mscoree.dll")]
            [PreserveSig]
            public static extern int GetFileVersion([MarshalAs(UnmanagedType.LPWStr)]String szFilename,
                IntPtr pbBuffer,
                int cchBuffer,
                [Out()]out int dwLength);


            [DllImport("Mscoree.dll")]
            [PreserveSig]
            public static extern int GetCORRequiredVersion(IntPtr pbuffer,
                int cchBuffer,
                out int dwLength);


            /// <summary>
            /// Two caller-owned output buffers, each with its own capacity and returned length: the
            /// directory (pDirectory, dwDirectory, dwDirectoryLength) and the version (pVersion,
            /// cchBuffer, dwLength).
            /// </summary>
            [DllImport("Mscoree.dll")]
            [PreserveSig]
            public static extern int GetRequestedRuntimeInfo([MarshalAs(UnmanagedType.LPWStr)]string pExe,
                [MarshalAs(UnmanagedType.LPWStr)]string pwszVersion,
                [MarshalAs(UnmanagedType.LPWStr)]string pConfigurationFile,
                int startupFlags,
                int reserved,
                IntPtr pDirectory,
                int dwDirectory,
                [Out()] out int dwDirectoryLength,
                IntPtr pVersion,
                int cchBuffer,
                [Out()] out int dwLength);

            [DllImport("Mscoree.dll")]
            [PreserveSig]
            public static extern int GetRequestedRuntimeVersion([MarshalAs(UnmanagedType.LPWStr)]string pExe,
                IntPtr pVersion,
                int cchBuffer,
                [Out()] out int dwLength);


            /// <summary>
            /// Raw pointer out: the caller owns the returned reference and must release it, for
            /// example with Marshal.Release.
            /// </summary>
            [DllImport("Mscoree.dll")]
            [PreserveSig]
            public static extern int CorBindToRuntimeHost([MarshalAs(UnmanagedType.LPWStr)]string pwszVersion,
            [MarshalAs(UnmanagedType.LPWStr)]string pwszBuildFlavor,
            [MarshalAs(UnmanagedType.LPWStr)]string pwszHostConfigFile,
            IntPtr pReserved,
            int startupFlags,
            ref Guid rclsid,
            ref Guid riid,
            [Out()] out IntPtr ppv);

            /// <summary>
            /// Differs from the first CorBindToRuntimeEx by its int flags and IntPtr output, and
            /// returns a raw reference that the caller must release.
            /// </summary>
            [DllImport("Mscoree.dll")]
            [PreserveSig]
            public static extern int CorBindToRuntimeEx(
                [MarshalAs(UnmanagedType.LPWStr)]string pwszVersion,
                [MarshalAs(UnmanagedType.LPWStr)]string pwszBuildFlavor,
                int startupFlags,
                ref Guid clsid,
                ref Guid riid,
                [Out()] out IntPtr ppv);



            /// <summary>
            /// There is no PreserveSig attribute, but DllImport signatures still return the status
            /// as an int instead of throwing it.
            /// </summary>
            [DllImport("Mscoree.dll")]
            public static extern int CorBindToRuntimeByCfg(
                UCOMIStream pCfgStream,
                int reserved,
                int startupFlags,
                ref Guid rclsid,
                ref Guid riid,
                [Out()]out IntPtr ppv);

            [DllImport("Mscoree.dll")]
            public static extern int CorBindToRuntime([MarshalAs(UnmanagedType.LPWStr)]string pwszVersion,
                [MarshalAs(UnmanagedType.LPWStr)]string pwszBuildFlavor,
                ref Guid rclsid,
                ref Guid riid,
                [Out()]out IntPtr ppv);

            [DllImport("Mscoree.dll")]
            public static extern int CorBindToCurrentRuntime([MarshalAs(UnmanagedType.LPWStr)]string pwszFileName,
                ref Guid rclsid,
                ref Guid riid,
                [Out()]out IntPtr ppv);

            /// <summary>
            /// Takes the type by name in pTypeName and returns the requested interface as a raw
            /// pointer.
            /// </summary>
            [DllImport("Mscoree.dll")]
            public static extern int ClrCreateManagedInstance([MarshalAs(UnmanagedType.LPWStr)]string pTypeName,
                ref Guid riid,
                [Out()]out IntPtr ppObject);

            [DllImport("Mscoree.dll")]
            [PreserveSig]
            public static extern int CorMarkThreadInThreadPool();

            [DllImport("Mscoree.dll")]
            public static extern int RunDll32ShimW(IntPtr hwnd,
                IntPtr hinst,
                [MarshalAs(UnmanagedType.LPWStr)]string lpszCmdLine,
                int nCmdShow);

            /// <summary>
            /// phModDll receives a module handle of the kind ComHelper.GetIClassFactory(IntPtr,
            /// Guid) accepts.
            /// </summary>
            [DllImport("Mscoree.dll")]
            [PreserveSig]
            public static extern int LoadLibraryShim([MarshalAs(UnmanagedType.LPWStr)]string szDllName,
                [MarshalAs(UnmanagedType.LPWStr)]string szVersion,
                IntPtr pvReserved,
                [Out()] out IntPtr phModDll);

            [DllImport("Mscoree.dll")]
            [PreserveSig]
            public static extern int CallFunctionShim([MarshalAs(UnmanagedType.LPWStr)]string szDllName,
                [MarshalAs(UnmanagedType.LPWStr)]string szFunctionName,
                IntPtr lpvArgument1, 
                IntPtr lpvArgument2,
                [MarshalAs(UnmanagedType.LPWStr)]string szVersion,
                IntPtr pvReserved);


            [DllImport("Mscoree.dll")]
            public static extern int GetRealProcAddress([MarshalAs(UnmanagedType.LPWStr)] string pwszProcName,
                [Out()]out IntPtr ppv);

            [DllImport("Mscoree.dll")]
            public static extern int CorExitProcess(int exitCode);

 
        }
    }
}
