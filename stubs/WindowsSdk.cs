// Stand-in for the Windows SDK types and the COM object model the library uses (IUnknown, _GUID,
// HWND__, tWAVEFORMATEX). A stand-in COM object is a small unmanaged block {vtable, GCHandle}: the
// vtable holds QueryInterface, AddRef and Release, so Marshal.QueryInterface and Marshal.Release
// work on it as on real COM, and the GCHandle leads to the managed object that does the work.
using System;
using System.Runtime.InteropServices;
using System.Threading;

/// <summary>The head of every stand-in COM object.</summary>
public unsafe struct IUnknown
{
    public void** lpVtbl;
    public IntPtr handle;
}

/// <summary>A GUID, laid out as in memory (same bytes as System.Guid).</summary>
public unsafe struct _GUID
{
    public uint Data1;
    public ushort Data2;
    public ushort Data3;
    public fixed byte Data4[8];
}

/// <summary>A window handle's target; never dereferenced.</summary>
public struct HWND__
{
    public int unused;
}

/// <summary>WAVEFORMATEX: 18 bytes, packed.</summary>
[StructLayout(LayoutKind.Sequential, Pack = 1)]
public struct tWAVEFORMATEX
{
    public ushort wFormatTag;
    public ushort nChannels;
    public uint nSamplesPerSec;
    public uint nAvgBytesPerSec;
    public ushort nBlockAlign;
    public ushort wBitsPerSample;
    public ushort cbSize;
}

/// <summary>
/// The managed side of a stand-in COM object. Create gives the unmanaged pointer with one
/// reference; the last Release calls OnFinalRelease and frees the block.
/// </summary>
public abstract unsafe class ComObject
{
    [UnmanagedFunctionPointer(CallingConvention.StdCall)]
    delegate int QueryInterfaceFn(IntPtr self, IntPtr iid, IntPtr ppv);
    [UnmanagedFunctionPointer(CallingConvention.StdCall)]
    delegate uint RefCountFn(IntPtr self);

    static readonly QueryInterfaceFn queryInterface = QueryInterfaceImpl;
    static readonly RefCountFn addRef = self => (uint)Interlocked.Increment(ref Of<ComObject>((void*)self).references);
    static readonly RefCountFn release = ReleaseImpl;
    static readonly IntPtr vtable = MakeVtable();

    int references = 1;
    IntPtr native;

    static IntPtr MakeVtable()
    {
        IntPtr table = Marshal.AllocHGlobal(IntPtr.Size * 3);
        Marshal.WriteIntPtr(table, 0, Marshal.GetFunctionPointerForDelegate(queryInterface));
        Marshal.WriteIntPtr(table, IntPtr.Size, Marshal.GetFunctionPointerForDelegate(addRef));
        Marshal.WriteIntPtr(table, IntPtr.Size * 2, Marshal.GetFunctionPointerForDelegate(release));
        return table;
    }

    /// <summary>Wraps the object in a new unmanaged COM-shaped block holding one reference.</summary>
    public static void* Create(ComObject obj)
    {
        IUnknown* p = (IUnknown*)Marshal.AllocHGlobal(sizeof(IUnknown));
        p->lpVtbl = (void**)vtable;
        p->handle = GCHandle.ToIntPtr(GCHandle.Alloc(obj));
        obj.native = (IntPtr)p;
        return p;
    }

    /// <summary>The managed object behind a stand-in COM pointer.</summary>
    public static T Of<T>(void* p) where T : class
    {
        return (T)GCHandle.FromIntPtr(((IUnknown*)p)->handle).Target;
    }

    /// <summary>The unmanaged pointer of this object.</summary>
    public void* Pointer { get { return (void*)native; } }

    /// <summary>Runs when the last reference is released.</summary>
    protected virtual void OnFinalRelease() { }

    /// <summary>Every stand-in answers for any interface with itself: its members all reach one object.</summary>
    static int QueryInterfaceImpl(IntPtr self, IntPtr iid, IntPtr ppv)
    {
        ComObject obj = Of<ComObject>((void*)self);
        Interlocked.Increment(ref obj.references);
        *(IntPtr*)ppv = self;
        return 0;
    }

    static uint ReleaseImpl(IntPtr self)
    {
        IUnknown* p = (IUnknown*)self;
        ComObject obj = Of<ComObject>(p);
        int left = Interlocked.Decrement(ref obj.references);
        if (left == 0)
        {
            obj.OnFinalRelease();
            GCHandle.FromIntPtr(p->handle).Free();
            Marshal.FreeHGlobal(self);
        }
        return (uint)left;
    }
}
