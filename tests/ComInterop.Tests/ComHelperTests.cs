/*
 * Tests ComHelper's COM helpers against in-process fakes. A managed IClassFactory is reached
 * through a delegate with the signature of a class-object export. A hand-built native property bag
 * gets its vtable from delegates. A managed IMoniker can do nothing but bind to that bag.
 * Factory's Answer chooses between success and a returned HRESULT, while PropertyBag counts
 * references so a test can check they balance after a read. Delegates behind function pointers
 * must stay reachable while native code may call them, hence GC.KeepAlive and the methods field.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using ComInterop;
using Xunit;
using FILETIME = System.Runtime.InteropServices.ComTypes.FILETIME;

public class ComHelperTests
{
    /// <summary>
    /// HRESULT failure codes returned by the fakes below.
    /// </summary>
    const int E_FAIL = unchecked((int)0x80004005), E_NOINTERFACE = unchecked((int)0x80004002);

    class Factory : IClassFactory
    {
        public int Answer;
        public readonly object Made = new object();

        public int CreateInstance(IntPtr pUnkOuter, ref Guid riid, out IntPtr ppvObject)
        {
            // Only an Answer of zero yields an object; any other Answer comes back as the result
            // with a null pointer.
            ppvObject = Answer == 0 ? Marshal.GetIUnknownForObject(Made) : IntPtr.Zero;
            return Answer;
        }

        public int LockServer(bool fLock) => 0;
    }

    [Fact]
    public void ExportedClassFactoryCreatesTheObject()
    {
        var factory = new Factory();
        Guid classId = Guid.NewGuid(), seen = Guid.Empty;
        // Records the class id it receives so the test can check that GetIClassFactory forwards it
        // unchanged.
        ComHelper.GetClassObject export = (ref Guid id, ref Guid iid, out IntPtr unk) =>
        {
            seen = id;
            // Hands out a COM interface pointer for the managed factory, which ComHelper marshals
            // back as IClassFactory.
            unk = Marshal.GetComInterfaceForObject(factory, typeof(IClassFactory));
            return 0;
        };

        // GetFunctionPointerForDelegate turns the lambda into a native-callable pointer, called as
        // an export would be.
        Assert.True(ComHelper.GetIClassFactory(Marshal.GetFunctionPointerForDelegate(export), classId, out IClassFactory found));
        Assert.Equal(classId, seen);
        // Assert.Same passes only if the object survives the IUnknown round trip as the very same
        // instance.
        Assert.Same(factory.Made, ComHelper.CreateInstance(found, classId));
        // Without this the delegate could be collected during the calls above, leaving the
        // function pointer dangling.
        GC.KeepAlive(export);
    }

    [Fact]
    public void NoExportOrAFailingFactoryGivesNothing()
    {
        // With a zero function pointer, GetIClassFactory returns false and sets found to null.
        Assert.False(ComHelper.GetIClassFactory(IntPtr.Zero, Guid.NewGuid(), out IClassFactory found));
        Assert.Null(found);
        Assert.Null(ComHelper.CreateInstance(new Factory { Answer = E_FAIL }, Guid.NewGuid()));
    }

    /// <summary>
    /// Each native vtable method takes the object pointer as an explicit first argument.
    /// </summary>
    delegate int QueryInterfaceMethod(IntPtr self, ref Guid iid, out IntPtr obj);
    delegate int CountMethod(IntPtr self);
    delegate int ReadMethod(IntPtr self, [MarshalAs(UnmanagedType.LPWStr)] string name, IntPtr value, IntPtr errorLog);

    /// <summary>
    /// A native COM property bag: a vtable of QueryInterface, AddRef, Release and Read.
    /// </summary>
    class PropertyBag
    {
        /// <summary>
        /// The COM object itself: one pointer-sized cell holding the address of the vtable.
        /// </summary>
        public readonly IntPtr Pointer = Marshal.AllocHGlobal(IntPtr.Size);
        /// <summary>
        /// Starts at 1 for the bag's own reference; QueryInterface, AddRef and Release change it.
        /// </summary>
        public int References = 1;
        /// <summary>
        /// Keeps the delegates reachable so the function pointers written into the vtable stay
        /// valid.
        /// </summary>
        readonly Delegate[] methods;

        public PropertyBag(string friendlyName)
        {
            methods = new Delegate[]
            {
                new QueryInterfaceMethod((IntPtr self, ref Guid iid, out IntPtr obj) =>
                {
                    obj = IntPtr.Zero;
                    // Only IPropertyBag and IUnknown are served; other requests get E_NOINTERFACE
                    // with a null obj.
                    if (iid != typeof(IPropertyBag).GUID && iid != typeof(IUnknown).GUID) return E_NOINTERFACE;
                    obj = self;
                    // A successful QueryInterface adds a reference, just as AddRef would.
                    References++;
                    return 0;
                }),
                new CountMethod(self => ++References),
                new CountMethod(self => --References),
                new ReadMethod((self, name, value, errorLog) =>
                {
                    // Read knows only FriendlyName; any other name fails with E_FAIL.
                    if (name != "FriendlyName") return E_FAIL;
                    // Writes a VARIANT holding the string into the buffer the caller supplied.
                    Marshal.GetNativeVariantForObject(friendlyName, value);
                    return 0;
                }),
            };
            // Slot order matters: 0 QueryInterface, 1 AddRef, 2 Release, 3 Read, matching IUnknown
            // followed by IPropertyBag.
            IntPtr vtable = Marshal.AllocHGlobal(IntPtr.Size * methods.Length);
            for (int i = 0; i < methods.Length; i++)
                Marshal.WriteIntPtr(vtable, i * IntPtr.Size, Marshal.GetFunctionPointerForDelegate(methods[i]));
            Marshal.WriteIntPtr(Pointer, vtable);
        }
    }

    class Moniker : IMoniker
    {
        public PropertyBag Storage;

        public void BindToStorage(IBindCtx pbc, IMoniker pmkToLeft, ref Guid riid, out object ppvObj) =>
            ppvObj = Storage == null ? null : Marshal.GetObjectForIUnknown(Storage.Pointer);

        /// <summary>
        /// The tests use only BindToStorage, so every other member throws.
        /// </summary>
        public void GetClassID(out Guid pClassID) => throw new NotSupportedException();
        public int IsDirty() => throw new NotSupportedException();
        public void Load(IStream pStm) => throw new NotSupportedException();
        public void Save(IStream pStm, bool fClearDirty) => throw new NotSupportedException();
        public void GetSizeMax(out long pcbSize) => throw new NotSupportedException();
        public void BindToObject(IBindCtx pbc, IMoniker pmkToLeft, ref Guid riidResult, out object ppvResult) => throw new NotSupportedException();
        public void Reduce(IBindCtx pbc, int dwReduceHowFar, ref IMoniker ppmkToLeft, out IMoniker ppmkReduced) => throw new NotSupportedException();
        public void ComposeWith(IMoniker pmkRight, bool fOnlyIfNotGeneric, out IMoniker ppmkComposite) => throw new NotSupportedException();
        public void Enum(bool fForward, out IEnumMoniker ppenumMoniker) => throw new NotSupportedException();
        public int IsEqual(IMoniker pmkOtherMoniker) => throw new NotSupportedException();
        public void Hash(out int pdwHash) => throw new NotSupportedException();
        public int IsRunning(IBindCtx pbc, IMoniker pmkToLeft, IMoniker pmkNewlyRunning) => throw new NotSupportedException();
        public void GetTimeOfLastChange(IBindCtx pbc, IMoniker pmkToLeft, out FILETIME pFileTime) => throw new NotSupportedException();
        public void Inverse(out IMoniker ppmk) => throw new NotSupportedException();
        public void CommonPrefixWith(IMoniker pmkOther, out IMoniker ppmkPrefix) => throw new NotSupportedException();
        public void RelativePathTo(IMoniker pmkOther, out IMoniker ppmkRelPath) => throw new NotSupportedException();
        public void GetDisplayName(IBindCtx pbc, IMoniker pmkToLeft, out string ppszDisplayName) => throw new NotSupportedException();
        public void ParseDisplayName(IBindCtx pbc, IMoniker pmkToLeft, string pszDisplayName, out int pchEaten, out IMoniker ppmkOut) => throw new NotSupportedException();
        public int IsSystemMoniker(out int pdwMksys) => throw new NotSupportedException();
    }

    [Fact]
    public void MonikerGivesTheFriendlyNameOfItsPropertyBag()
    {
        var moniker = new Moniker { Storage = new PropertyBag("Camera") };

        Assert.True(ComHelper.GetIMonikerFriendlyName(moniker, out string name));
        Assert.Equal("Camera", name);
        // A count back at 1 means every reference taken while reading the name was released again.
        Assert.Equal(1, moniker.Storage.References);
    }

    [Fact]
    public void MonikerBoundToNothingGivesFalse()
    {
        // With no Storage the bind returns null, so the helper gives false and a null name.
        Assert.False(ComHelper.GetIMonikerFriendlyName(new Moniker(), out string name));
        Assert.Null(name);
    }
}
