/*
 * Holds the static state that every part of Module1 shares, along with the externs it calls into.
 * _Module points to the block that InitModule allocates and that every offset-based member reads
 * through. m_WaitList heads the CWaitClass list, and the parameter pointers hold ANSI copies of
 * the startup text. Each extern has no managed body: the Unmanaged and PreserveSig options bind it
 * to native code, with the return taken as it is, and SuppressUnmanagedCodeSecurity skips the
 * permission stack walk on each call.
 */
using System;
using System.Runtime.CompilerServices;
using System.Security;

// The fields of the host image that Module1.cs reads and writes, and the image's own native
// functions that it calls and that nothing here runs (declared the way Module1.cs declares AllocStdCallThunk).
internal partial class Module1
{
	/// <summary>
	/// Null until InitModule runs; every property read by byte offset goes through it.
	/// </summary>
	internal static unsafe CServiceModule* _Module;
	/// <summary>
	/// Set by ServiceMain from its joined argv entries; it may be built from null when there are no
	/// parameters.
	/// </summary>
	internal static unsafe sbyte* StartupParams;
	/// <summary>
	/// Filled only by Main's service branch.
	/// </summary>
	internal static unsafe sbyte* m_Param;
	/// <summary>
	/// Head of a singly linked list chained through m_NextClass; CWaitClass.RemoveFromList unlinks
	/// entries while holding a lock on typeof(CWaitClass).
	/// </summary>
	internal static CWaitClass m_WaitList;
	internal static unsafe ATL.CAtlModule* _pAtlModule;
	internal static bool m_bInitFailed;
	internal static unsafe sbyte* rl;
	internal static int domainCount;
	internal static bool sf;
	internal static bool sh;
	internal static bool sl;
	internal static uint __exit_list_size;
	/// <summary>
	/// Both fields are typed as pointers to parameterless function pointers, the same kind of
	/// function pointer that _atexit_m accepts.
	/// </summary>
	internal static unsafe delegate*<void>* __onexitbegin_m;
	internal static unsafe delegate*<void>* __onexitend_m;
	internal static uint __native_dllmain_reason;
	internal static uint __native_vcclrit_reason;
	/// <summary>
	/// Starts at uninitialized, which is the only member of its enum and also its default value.
	/// </summary>
	internal static __enative_startup_state __native_startup_state;

	/// <summary>
	/// Each extern here takes raw pointers to the opaque types of NativeTypes.cs, so managed code
	/// never sees their layout.
	/// </summary>
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void ConstructWindowImplBase(ATL.CWindowImplBaseT* p0);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void DestroyClientMonitor(ClientMonitor* p0);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CreateInstance(int p0, _GUID* p1, void** p2);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void DestroyComObject(ATL.CComObject* p0);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int LoadTypeInfo(ATL.CComTypeInfoHolder* p0, uint p1);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void AtlThrow(int p0);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void AssignComPtrBase(ATL.CComPtrBase* p0, int p1);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void ReleaseComPtr(ATL.CComPtrBase* p0);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void ReleaseComQIPtr(ATL.an* p0);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void vv(ATL.cl* p0);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void DestroyAtlModule(ATL.CAtlModule* p0);

	/// <summary>
	/// UpdateRegistryFromResourceD has two overloads, which differ only in p1: a ushort number or
	/// an ANSI string pointer.
	/// </summary>
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int UpdateRegistryFromResourceD(ATL.CAtlModule* p0, ushort p1, int p2, ATL._ATL_REGMAP_ENTRY* p3);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void yj(ATL.df* p0);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int UpdateRegistryFromResourceD(ATL.CAtlModule* p0, sbyte* p1, int p2, ATL._ATL_REGMAP_ENTRY* p3);

	/// <summary>
	/// ModuleInit takes a module, an object map entry, an instance handle and a GUID pointer, and
	/// returns an int result.
	/// </summary>
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int ModuleInit(ATL.CComModule* p0, ATL._ATL_OBJMAP_ENTRY30* p1, HINSTANCE__* p2, _GUID* p3);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void ModuleTerm(ATL.CComModule* p0);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe uint ApartmentRun(ATL.CComApartment* p0);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void SimpleListAdd(SimpleList* p0, void* p1);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void SimpleListRemove(SimpleList* p0, void* p1);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void aci();

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void adb();

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void adf(ResourceBlob* p0);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int adm(CryptClass* p0);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern bool adq();

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern bool adr();

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void InitializeDefaultAppDomain();

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void aeh(LanguageSupport* p0);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void aek();

	/// <summary>
	/// These three pass a managed object reference rather than a pointer.
	/// </summary>
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void SetLockObject(object p0);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern object GetLockObject();

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void FreeLockHandle();

	/// <summary>
	/// Takes one parameterless function pointer and returns an int.
	/// </summary>
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int _atexit_m(delegate*<void> p0);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void _app_exit_callback();

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void _exit_callback();
}
