/*
 * Provides the native side of a Windows service host. It declares Win32, COM, ATL and C runtime
 * entry points, and it drives service status, control and shutdown on a CServiceModule by reading
 * and writing fixed byte offsets. Native structs reach managed objects through GCHandle values
 * kept in their first four bytes, and each root type has its own Init, Set, Get and Free methods.
 * Init must come first and Free last, with exactly one Free for each Init. Static callbacks such
 * as ServiceMainThunk and HandlerThreadFunc carry no module pointer, so they work on the shared
 * _Module instance. Per-domain start-up, exit-list and lock bookkeeping rests on the
 * FixedAddressValueType statics declared at the top.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;
using System.Threading;
using Microsoft.VisualC;

internal partial class Module1
{
	/// <summary>
	/// FixedAddressValueType keeps each of these statics at one address for the life of the domain,
	/// so native code can hold pointers to them. This flag is swapped to 1 by the
	/// Interlocked.Exchange in DomainUnload, which makes the unload work run once, and
	/// ResetDomainUninitialized puts it back to 0.
	/// </summary>
	[FixedAddressValueType]
	internal static int domainUninitialized;

	/// <summary>
	/// These Progress.State markers are each returned to 0 by the matching Reset method further
	/// down.
	/// </summary>
	[FixedAddressValueType]
	internal static Progress.State initializedVtables;

	[FixedAddressValueType]
	internal static bool isDefaultDomain;

	[FixedAddressValueType]
	internal static Progress.State initializedNative;

	/// <summary>
	/// DomainUnload does nothing while this is 0, so a domain that never set it skips the exit
	/// callbacks and the domainCount decrement.
	/// </summary>
	[FixedAddressValueType]
	internal static int domainInitialized;

	[FixedAddressValueType]
	internal static Progress.State initializedPerProcess;

	[FixedAddressValueType]
	internal static Progress.State initializedPerAppDomain;

	/// <summary>
	/// Capacity of the per-domain exit list, counted in entries; _initatexit_app_domain sets it to
	/// 32 for its 128-byte block.
	/// </summary>
	[FixedAddressValueType]
	internal static uint __exit_list_size_app_domain;

	/// <summary>
	/// Start of the per-domain exit list, stored in encoded form through _encode_pointer; the end
	/// pointer starts equal to it, which marks the list as empty.
	/// </summary>
	[FixedAddressValueType]
	internal static unsafe delegate*<void>* __onexitbegin_app_domain;

	[FixedAddressValueType]
	internal static unsafe delegate*<void>* __onexitend_app_domain;

	/// <summary>
	/// Raw GCHandle value of the object that EnterLock and ExitLock synchronise on; GetLockHandle
	/// turns it back into a GCHandle and treats null as no handle.
	/// </summary>
	[FixedAddressValueType]
	internal static unsafe void* lockHandle;

	/// <summary>
	/// Counts InitializeLock calls not yet matched by ReleaseLock; when it drops back to 0, the
	/// lock handle is freed.
	/// </summary>
	[FixedAddressValueType]
	internal static int lockRefCount;

	/// <summary>
	/// The exit-list begin pointers are stored through _encode_pointer, so they must pass through
	/// _decode_pointer before they are used as addresses.
	/// </summary>
	[DllImport("MSVCR80.dll", CallingConvention = CallingConvention.Cdecl)]
	[SuppressUnmanagedCodeSecurity]
	[global::System.Runtime.ConstrainedExecution.ReliabilityContract(global::System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, global::System.Runtime.ConstrainedExecution.Cer.Success)]
	public static extern unsafe void* _encode_pointer(void* p0);

	[DllImport("MSVCR80.dll", CallingConvention = CallingConvention.Cdecl)]
	[global::System.Runtime.ConstrainedExecution.ReliabilityContract(global::System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, global::System.Runtime.ConstrainedExecution.Cer.Success)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* _decode_pointer(void* p0);

	[DllImport("MSVCR80.dll", CallingConvention = CallingConvention.Cdecl)]
	[SuppressUnmanagedCodeSecurity]
	[global::System.Runtime.ConstrainedExecution.ReliabilityContract(global::System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, global::System.Runtime.ConstrainedExecution.Cer.Success)]
	public static extern unsafe void* _encoded_null();

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[STAThread]
	public static extern uint _WinMainCRTStartup();

	/// <summary>
	/// The user32, kernel32 and advapi32 imports use the ANSI forms, so every string handed to them
	/// is an sbyte* byte string, not a managed string.
	/// </summary>
	[DllImport("user32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int GetWindowLongA(HWND__* p0, int p1);

	[DllImport("user32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int SetWindowLongA(HWND__* p0, int p1, int p2);

	[DllImport("user32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int DestroyWindow(HWND__* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void SetLastError(uint p0);

	/// <summary>
	/// _recalloc takes the element count and the element size separately; SimpleArrayAdd calls it
	/// with a size of 2 when it grows its buffer.
	/// </summary>
	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* _recalloc(void* p0, uint p1, uint p2);

	/// <summary>
	/// Both interlocked imports return the new value. ServiceUnlock, ModuleLock and the COM
	/// reference counts use that value to detect when it reaches zero.
	/// </summary>
	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int InterlockedDecrement(int* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int InterlockedIncrement(int* p0);

	[DllImport("atl80.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* AtlWinModuleExtractCreateWndData(ATL._ATL_WIN_MODULE70* p0);

	/// <summary>
	/// AllocStdCallThunk pairs with FreeStdCallThunk below: InitDynamicThunk allocates the thunk
	/// memory and DestroyWndProcThunk releases it.
	/// </summary>
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* AllocStdCallThunk();

	/// <summary>
	/// InitStdCallThunk calls this after writing bytes that will run as code, so the processor does
	/// not run stale instructions.
	/// </summary>
	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int FlushInstructionCache(void* p0, void* p1, uint p2);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* GetCurrentProcess();

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern int _resetstkoflw();

	[DllImport("oleaut32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int LoadTypeLib(char* p0, ITypeLib** p1);

	[DllImport("oleaut32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int LoadRegTypeLib(_GUID* p0, ushort p1, ushort p2, uint p3, ITypeLib** p4);

	[DllImport("atl80.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe IUnknown* AtlComQIPtrAssign(IUnknown** p0, IUnknown* p1, _GUID* p2);

	[DllImport("oleaut32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void SysFreeString(char* p0);

	[DllImport("oleaut32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe uint SysStringLen(char* p0);

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* memset(void* p0, int p1, uint p2);

	[DllImport("atl80.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void AtlWinModuleAddCreateWndData(ATL._ATL_WIN_MODULE70* p0, ATL._AtlCreateWndData* p1, void* p2);

	[DllImport("user32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe HICON__* LoadCursorA(HINSTANCE__* p0, sbyte* p1);

	[DllImport("user32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int GetClassInfoExA(HINSTANCE__* p0, sbyte* p1, tagWNDCLASSEXA* p2);

	[DllImport("user32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe ushort RegisterClassExA(tagWNDCLASSEXA* p0);

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void _CxxThrowException(void* p0, _s__ThrowInfo* p1);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void GetSystemInfo(_SYSTEM_INFO* p0);

	[DllImport("atl80.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void AtlCallTermFunc(ATL._ATL_MODULE70* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void DeleteCriticalSection(_RTL_CRITICAL_SECTION* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CloseHandle(void* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* CreateEventA(_SECURITY_ATTRIBUTES* p0, int p1, int p2, sbyte* p3);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int RegQueryValueExA(HKEY__* p0, sbyte* p1, uint* p2, uint* p3, byte* p4, uint* p5);

	[DllImport("user32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int MessageBoxA(HWND__* p0, sbyte* p1, sbyte* p2, uint p3);

	[DllImport("ole32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CLSIDFromString(char* p0, _GUID* p1);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void InitializeCriticalSection(_RTL_CRITICAL_SECTION* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int GetVersionExA(_OSVERSIONINFOA* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe sbyte* GetCommandLineA();

	[DllImport("ole32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CoCreateInstance(_GUID* p0, IUnknown* p1, uint p2, _GUID* p3, void** p4);

	[DllImport("atl80.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int AtlCreateRegistrar(IRegistrar** p0);

	[DllImport("atl80.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int AtlUpdateRegistryFromResourceD(HINSTANCE__* p0, char* p1, int p2, ATL._ATL_REGMAP_ENTRY* p3, IRegistrar* p4);

	[DllImport("ole32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CoMarshalInterThreadInterfaceInStream(_GUID* p0, IUnknown* p1, IStream** p2);

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int _get_errno(int* p0);

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern int _set_errno(int p0);

	[DllImport("user32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe uint RegisterWindowMessageA(sbyte* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe uint WaitForSingleObject(void* p0, uint p1);

	[DllImport("ole32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CoGetInterfaceAndReleaseStream(IStream* p0, _GUID* p1, void** p2);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void FreeStdCallThunk(void* p0);

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void afg(void* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int SetEvent(void* p0);

	[DllImport("ole32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern int CoRevokeClassObject(uint p0);

	[DllImport("atl80.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int AtlComModuleRevokeClassObjects(ATL._ATL_COM_MODULE70* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void LeaveCriticalSection(_RTL_CRITICAL_SECTION* p0);

	[DllImport("ole32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CoDisconnectObject(IUnknown* p0, uint p1);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void EnterCriticalSection(_RTL_CRITICAL_SECTION* p0);

	[DllImport("ole32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CoRegisterClassObject(_GUID* p0, IUnknown* p1, uint p2, uint p3, uint* p4);

	[DllImport("atl80.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int AtlComModuleRegisterClassObjects(ATL._ATL_COM_MODULE70* p0, uint p1, uint p2);

	[DllImport("user32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int SetRectEmpty(tagRECT* p0);

	[DllImport("ole32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CoInitializeSecurity(void* p0, int p1, tagSOLE_AUTHENTICATION_SERVICE* p2, void* p3, uint p4, uint p5, void* p6, uint p7, void* p8);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int OpenThreadToken(void* p0, uint p1, int p2, void** p3);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* GetCurrentThread();

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int GetTokenInformation(void* p0, int p1, void* p2, uint p3, uint* p4);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int IsValidSid(void* p0);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe uint GetLengthSid(void* p0);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CopySid(uint p0, void* p1, void* p2);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int OpenProcessToken(void* p0, uint p1, void** p2);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int SetSecurityDescriptorOwner(void* p0, void* p1, int p2);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int SetSecurityDescriptorGroup(void* p0, void* p1, int p2);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int InitializeSecurityDescriptor(void* p0, uint p1);

	[DllImport("atl80.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int AtlWaitWithMessageLoop(void* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int ResetEvent(void* p0);

	[DllImport("user32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int PostMessageA(HWND__* p0, uint p1, uint p2, int p3);

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void __CxxUnregisterExceptionObject(void* p0, int p1);

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern int __CxxQueryExceptionSize();

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int __CxxDetectRethrow(void* p0);

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int __CxxRegisterExceptionObject(void* p0, void* p1);

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int __CxxExceptionFilter(void* p0, void* p1, int p2, void* p3);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int lstrcmpiA(sbyte* p0, sbyte* p1);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int ControlService(SC_HANDLE__* p0, uint p1, _SERVICE_STATUS* p2);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int FreeLibrary(HINSTANCE__* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe HINSTANCE__* LoadLibraryA(sbyte* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe sbyte* lstrcatA(sbyte* p0, sbyte* p1);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe uint GetModuleFileNameA(HINSTANCE__* p0, sbyte* p1, uint p2);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void Sleep(uint p0);

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int memcmp(void* p0, void* p1, uint p2);

	[DllImport("atl80.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int AtlRegisterClassCategoriesHelper(_GUID* p0, ATL._ATL_CATMAP_ENTRY* p1, int p2);

	[DllImport("atl80.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int AtlComModuleUnregisterServer(ATL._ATL_COM_MODULE70* p0, int p1, _GUID* p2);

	[DllImport("atl80.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int AtlComModuleRegisterServer(ATL._ATL_COM_MODULE70* p0, int p1, _GUID* p2);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int RegSetValueExA(HKEY__* p0, sbyte* p1, uint p2, uint p3, byte* p4, uint p5);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int RegDeleteValueA(HKEY__* p0, sbyte* p1);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int RegOpenKeyExA(HKEY__* p0, sbyte* p1, uint p2, uint p3, HKEY__** p4);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int RegCloseKey(HKEY__* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int MultiByteToWideChar(uint p0, uint p1, sbyte* p2, int p3, char* p4, int p5);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void afi([MarshalAs(UnmanagedType.U1)] bool p0);

	[DllImport("atl80.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int AtlInternalQueryInterface(void* p0, ATL._ATL_INTMAP_ENTRY* p1, _GUID* p2, void** p3);

	[DllImport("user32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CloseWindowStation(HWINSTA__* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* LocalFree(void* p0);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int LookupAccountSidA(sbyte* p0, void* p1, sbyte* p2, uint* p3, sbyte* p4, uint* p5, int* p6);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe uint GetExplicitEntriesFromAclA(_ACL* p0, uint* p1, _EXPLICIT_ACCESS_A** p2);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int GetSecurityDescriptorDacl(void* p0, int* p1, _ACL** p2, int* p3);

	[DllImport("user32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int GetUserObjectSecurity(void* p0, uint* p1, void* p2, uint p3, uint* p4);

	[DllImport("user32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe HWINSTA__* OpenWindowStationA(sbyte* p0, int p1, uint p2);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int GetDateFormatA(uint p0, uint p1, _SYSTEMTIME* p2, sbyte* p3, sbyte* p4, int p5);

	[DllImport("user32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int LoadStringA(HINSTANCE__* p0, uint p1, sbyte* p2, int p3);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CompareFileTime(_FILETIME* p0, _FILETIME* p1);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int SystemTimeToFileTime(_SYSTEMTIME* p0, _FILETIME* p1);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void GetSystemTime(_SYSTEMTIME* p0);

	[DllImport("user32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CallNextHookEx(HHOOK__* p0, int p1, uint p2, int p3);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe uint FormatMessageA(uint p0, void* p1, uint p2, uint p3, sbyte* p4, uint p5, sbyte** p6);

	[DllImport("user32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int UnhookWindowsHookEx(HHOOK__* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int lstrlenW(char* p0);

	[DllImport("atl80.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int AtlSetErrorInfo(_GUID* p0, char* p1, uint p2, char* p3, _GUID* p4, int p5, HINSTANCE__* p6);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* LockResource(void* p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* LoadResource(HINSTANCE__* p0, HRSRC__* p1);

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* memmove(void* p0, void* p1, uint p2);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe HRSRC__* FindResourceExA(HINSTANCE__* p0, sbyte* p1, sbyte* p2, ushort p3);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CryptDecrypt(uint p0, uint p1, int p2, uint p3, byte* p4, uint* p5);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern uint GetTickCount();

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CryptDeriveKey(uint p0, uint p1, uint p2, uint p3, uint* p4);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern int CryptDestroyHash(uint p0);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CryptHashData(uint p0, byte* p1, uint p2, uint p3);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CryptCreateHash(uint p0, uint p1, uint p2, uint p3, uint* p4);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int CryptAcquireContextA(uint* p0, sbyte* p1, sbyte* p2, uint p3, uint p4);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern int CryptReleaseContext(uint p0, uint p1);

	[DllImport("advapi32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern int CryptDestroyKey(uint p0);

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern ushort GetSystemDefaultLangID();

	[DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern ushort GetUserDefaultLangID();

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* _getFiberPtrId();

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void _amsg_exit(int p0);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void __security_init_cookie();

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void ThrowModuleLoadException(string p0, Exception p1);

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void ThrowModuleLoadException(string p0);

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void afk();

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void ThrowNestedModuleLoadException(Exception p0, Exception p1);

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void RegisterModuleUninitializer(EventHandler p0);

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void _cexit();

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern void terminate();

	[DllImport("MSVCR80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int __FrameUnwindFilter(_EXCEPTION_POINTERS* p0);

	internal static void EmptyStub1()
	{
	}

	internal static void EmptyStub2()
	{
	}

	/// <summary>
	/// Checks that COM can be initialised on the calling thread and undoes a successful
	/// initialisation at once. The return value is 0 whatever CoInitialize reported, so callers
	/// learn nothing from it.
	/// </summary>
	internal unsafe static int ProbeComInit(CServiceModule* self)
	{
		// A failed CoInitialize, for a thread already in another apartment, is not undone.
		if (CoInitialize(null) >= 0)
		{
			// A non-negative result, which includes S_FALSE when the thread was already
			// initialised in the same apartment, still needs one CoUninitialize to balance it.
			CoUninitialize();
		}
		return 0;
	}

	/// <summary>
	/// Fills the service settings from the managed object when it implements IlanviLorConfig.
	/// Otherwise only the defaults below apply: no dependencies, and error control 1.
	/// </summary>
	internal unsafe static void ReadServiceConfig(CServiceModule* self, object servptr)
	{
		*(int*)((long)self + 1624L) = 0;
		*(int*)((long)self + 1720L) = 1;
		Ralnorix.ServiceToolkit.IlanviLorConfig ilanviLorConfig = servptr as Ralnorix.ServiceToolkit.IlanviLorConfig;
		if (ilanviLorConfig != null)
		{
			// An automatic start gives start type 2 and any other answer gives 3, using the
			// service control manager's numbering. The value is stored at +1620, a field this
			// method does not set when the interface is missing.
			int num = (ilanviLorConfig.AutoStart() ? 2 : 3);
			*(int*)((long)self + 1620L) = num;
			// Ignoring start-up errors gives error control 0 and otherwise 1, overwriting the
			// default just written at +1720.
			num = (ilanviLorConfig.IgnoreStartupErrors() ? 0 : 1);
			*(int*)((long)self + 1720L) = num;
			// Pointer fields in the module are four bytes wide, so the dependency string returned
			// here is stored as an int at +1624.
			string text = ilanviLorConfig.ServiceDependencies();
			*(int*)((long)self + 1624L) = (int)GetDependencyString(text);
			// An account already stored at +1628 is kept; the interface is asked for one only when
			// that field is zero.
			if (*(int*)((long)self + 1628L) == 0)
			{
				text = ilanviLorConfig.ServiceAccount();
				*(int*)((long)self + 1628L) = (int)GetFromBSTR(text);
			}
			// The password is read only when an account exists and no password is stored yet, so
			// this path never stores a password without an account.
			if (*(int*)((long)self + 1628L) != 0 && *(int*)((long)self + 1632L) == 0)
			{
				text = ilanviLorConfig.ServiceAccountPassword();
				*(int*)((long)self + 1632L) = (int)GetFromBSTR(text);
			}
		}
	}

	/// <summary>
	/// Lowers the lock count at +8 and returns the new value. When it reaches 0 and the flag at
	/// +1684 is clear, message 18 (WM_QUIT) is posted to the thread whose id is at +1680, ending
	/// that thread's message loop. The same flag decides elsewhere whether SetServiceStatus is
	/// called.
	/// </summary>
	internal unsafe static int ServiceUnlock(CServiceModule* self)
	{
		int result = InterlockedDecrement((int*)((long)self + 8L));
		if (result == 0 && *(int*)((long)self + 1684L) == 0)
		{
			PostThreadMessageA((uint)(*(int*)((long)self + 1680L)), 18u, 0u, 0);
		}
		return result;
	}

	/// <summary>
	/// Returns 1 only when both the service control manager and the service named by the ANSI
	/// string at +68 can be opened. The service handle is closed before the manager handle. Any
	/// failure returns 0, with no way to tell which step failed.
	/// </summary>
	internal unsafe static int IsServiceInstalled(CServiceModule* self)
	{
		int result = 0;
		SC_HANDLE__* ptr = OpenSCManagerA(null, null, 983103u);
		if (ptr != null)
		{
			SC_HANDLE__* ptr2 = OpenServiceA(ptr, (sbyte*)((long)self + 68L), 1u);
			if (ptr2 != null)
			{
				result = 1;
				CloseServiceHandle(ptr2);
			}
			CloseServiceHandle(ptr);
		}
		return result;
	}

	/// <summary>
	/// Delivers the message to each client in the list. The count is read again on every pass, so
	/// clients added during the loop are included. A client that throws, or is not a message
	/// source, misses the message; the remaining clients still get it.
	/// </summary>
	internal unsafe static void BroadcastServiceMessage(CServiceModule* self, Ralnorix.ServiceToolkit.SCMessage newMessage)
	{
		// If the list itself cannot be read, the outer catch ends the broadcast quietly; for
		// example, a handle with no list target makes Count throw.
		try
		{
			int num = 0;
			while (true)
			{
				// The client list is the ArrayList behind the GCHandle at +1772, and it is fetched
				// again on each pass.
				CServiceModule* p = (CServiceModule*)((long)self + 1772L);
				if (num >= GetClientListRoot((ClientListRoot*)p).Count)
				{
					break;
				}
				try
				{
					(GetClientListRoot((ClientListRoot*)p)[num] as Ralnorix.ServiceToolkit.ServiceMessageSource).AddMessage(newMessage);
				}
				catch (Exception)
				{
				}
				num++;
			}
		}
		catch (Exception)
		{
		}
	}

	/// <summary>
	/// Service callbacks arrive without a module pointer, so these three thunks hand the shared
	/// _Module instance to ServiceMain and Handler.
	/// </summary>
	internal unsafe static void ServiceMainThunk(uint dwArgc, sbyte** lpszArgv)
	{
		ServiceMain(_Module, dwArgc, lpszArgv);
	}

	/// <summary>
	/// The plain handler form carries no event data, so zeros and nulls fill Handler's extra
	/// parameters and its return value is dropped.
	/// </summary>
	internal unsafe static void HandlerThunk(uint dwOpcode)
	{
		Handler(_Module, dwOpcode, 0u, null, null);
	}

	internal unsafe static uint HandlerExThunk(uint dwOpcode, uint dwEventType, void* lpEventData, void* lpContext)
	{
		return Handler(_Module, dwOpcode, dwEventType, lpEventData, lpContext);
	}

	/// <summary>
	/// The SERVICE_STATUS block starts at +1652, so +1656 is the current state, +1672 the
	/// checkpoint and +1676 the wait hint. A new state resets the checkpoint and the wait hint to
	/// 0. The simulator form, when its handle holds one, sees the change first. SetServiceStatus,
	/// using the handle at +1648, is called only when +1684 is non-zero.
	/// </summary>
	internal unsafe static void SetServiceState(CServiceModule* self, uint dwState)
	{
		*(int*)((long)self + 1656L) = (int)dwState;
		*(int*)((long)self + 1672L) = 0;
		*(int*)((long)self + 1676L) = 0;
		CServiceModule* p = (CServiceModule*)((long)self + 1760L);
		if (PeekSimulatorRoot((SimulatorRoot*)p) != null)
		{
			GetSimulatorRoot((SimulatorRoot*)p).UpdateStatus((int)dwState);
		}
		if (*(int*)((long)self + 1684L) != 0)
		{
			SetServiceStatus((SERVICE_STATUS_HANDLE__*)(*(int*)((long)self + 1648L)), (_SERVICE_STATUS*)((long)self + 1652L));
		}
	}

	/// <summary>
	/// Same as the two-argument form except that the wait hint takes the given value instead of 0:
	/// a call with waithint 3000 leaves checkpoint 0 and hint 3000.
	/// </summary>
	internal unsafe static void SetServiceState(CServiceModule* self, uint dwState, uint waithint)
	{
		*(int*)((long)self + 1656L) = (int)dwState;
		*(int*)((long)self + 1672L) = 0;
		*(int*)((long)self + 1676L) = (int)waithint;
		CServiceModule* p = (CServiceModule*)((long)self + 1760L);
		if (PeekSimulatorRoot((SimulatorRoot*)p) != null)
		{
			GetSimulatorRoot((SimulatorRoot*)p).UpdateStatus((int)dwState);
		}
		if (*(int*)((long)self + 1684L) != 0)
		{
			SetServiceStatus((SERVICE_STATUS_HANDLE__*)(*(int*)((long)self + 1648L)), (_SERVICE_STATUS*)((long)self + 1652L));
		}
	}

	/// <summary>
	/// Stores the new wait hint first, then bumps the checkpoint through the other overload, so one
	/// status report carries both values.
	/// </summary>
	internal unsafe static void SendCheckpoint(CServiceModule* self, uint waithint)
	{
		*(int*)((long)self + 1676L) = (int)waithint;
		SendCheckpoint(self);
	}

	/// <summary>
	/// Adds one to the checkpoint and keeps the state and wait hint, so repeated calls report 1, 2,
	/// 3 and so on. When +1684 is zero nothing is sent, but the count still grows.
	/// </summary>
	internal unsafe static void SendCheckpoint(CServiceModule* self)
	{
		*(int*)((long)self + 1672L) = *(int*)((long)self + 1672L) + 1;
		if (*(int*)((long)self + 1684L) != 0)
		{
			SetServiceStatus((SERVICE_STATUS_HANDLE__*)(*(int*)((long)self + 1648L)), (_SERVICE_STATUS*)((long)self + 1652L));
		}
	}

	/// <summary>
	/// The teardown passes through the ATL window chain down to the window-procedure thunk held at
	/// +8 of the window root.
	/// </summary>
	internal unsafe static void DestroyServWindow(CServWindow* self)
	{
		DestroyWindowImpl((ATL.CWindowImpl*)self);
	}

	internal unsafe static ATL.CWindowImpl* ConstructWindowImpl(ATL.CWindowImpl* self)
	{
		ConstructWindowImplBase((ATL.CWindowImplBaseT*)self);
		return self;
	}

	internal unsafe static void DestroyWindowImpl(ATL.CWindowImpl* self)
	{
		DestroyWindowImplRoot((ATL.CWindowImplRoot*)self);
	}

	/// <summary>
	/// Runs PerformStop on its own thread with COM initialised around it, then posts message 18
	/// (WM_QUIT) to the thread whose id came in as the parameter. That thread's loop therefore ends
	/// only after the stop work is done. The parameter holds a thread id, not an address.
	/// </summary>
	internal unsafe static uint HandlerThreadFunc(void* lpParam)
	{
		CoInitialize(null);
		PerformStop(_Module);
		CoUninitialize();
		PostThreadMessageA((uint)lpParam, 18u, 0u, 0);
		return 0u;
	}

	/// <summary>
	/// Bit 1 of flags decides whether the memory is released after destruction: flags 1 destroys
	/// and deletes, while flags 0 only destroys. self is returned in both cases.
	/// </summary>
	internal unsafe static void* ClientMonitorDeletingDestructor(ClientMonitor* self, uint flags)
	{
		DestroyClientMonitor(self);
		if ((flags & 1) != 0)
		{
			delete(self);
		}
		return self;
	}

	/// <summary>
	/// Replaces only the target of the handle already stored in the first four bytes; the handle
	/// itself stays the same, so InitEasyServiceRoot must have run first.
	/// </summary>
	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static EasyServiceRoot* SetEasyServiceRoot(EasyServiceRoot* self, Ralnorix.ServiceToolkit.IlanviLorice t)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		gCHandle.Target = t;
		return self;
	}

	/// <summary>
	/// The cast throws InvalidCastException when the target has another type; a null target comes
	/// back as null.
	/// </summary>
	internal unsafe static Ralnorix.ServiceToolkit.IlanviLorice GetEasyServiceRoot(EasyServiceRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		return (Ralnorix.ServiceToolkit.IlanviLorice)gCHandle.Target;
	}

	/// <summary>
	/// HandleBrokenLink reaches the CServiceCtl stored here through +1696 of _Module.
	/// </summary>
	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static ServiceCtlRoot* SetServiceCtlRoot(ServiceCtlRoot* self, Ralnorix.ServiceToolkit.CServiceCtl t)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		gCHandle.Target = t;
		return self;
	}

	internal unsafe static Ralnorix.ServiceToolkit.CServiceCtl GetServiceCtlRoot(ServiceCtlRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		return (Ralnorix.ServiceToolkit.CServiceCtl)gCHandle.Target;
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static WaitClassRoot* SetWaitClassRoot(WaitClassRoot* self, CWaitClass t)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		gCHandle.Target = t;
		return self;
	}

	internal unsafe static CWaitClass GetWaitClassRoot(WaitClassRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		return (CWaitClass)gCHandle.Target;
	}

	/// <summary>
	/// SetServiceState checks this handle on every state change, so a form set here starts
	/// receiving status updates.
	/// </summary>
	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static SimulatorRoot* SetSimulatorRoot(SimulatorRoot* self, frmSimulator t)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		gCHandle.Target = t;
		return self;
	}

	/// <summary>
	/// Same as GetSimulatorRoot; SetServiceState uses this one for the null test and the other for
	/// the call.
	/// </summary>
	internal unsafe static frmSimulator PeekSimulatorRoot(SimulatorRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		return (frmSimulator)gCHandle.Target;
	}

	internal unsafe static frmSimulator GetSimulatorRoot(SimulatorRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		return (frmSimulator)gCHandle.Target;
	}

	/// <summary>
	/// BroadcastServiceMessage reads this list through the handle at +1772 of the module.
	/// </summary>
	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static ClientListRoot* SetClientListRoot(ClientListRoot* self, global::System.Collections.ArrayList t)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		gCHandle.Target = t;
		return self;
	}

	internal unsafe static global::System.Collections.ArrayList GetClientListRoot(ClientListRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		return (global::System.Collections.ArrayList)gCHandle.Target;
	}

	internal unsafe static sbyte* NullName()
	{
		return null;
	}

	/// <summary>
	/// Reports exactly one type-information block and returns success.
	/// </summary>
	internal unsafe static int GetTypeInfoCount(DispatchImpl* self, uint* pctinfo)
	{
		*pctinfo = 1u;
		return 0;
	}

	/// <summary>
	/// A non-null outer object means aggregation was requested, and it is refused. With an output
	/// slot, the slot is cleared and the no-aggregation HRESULT is returned; without one, the
	/// result is E_POINTER. Otherwise creation goes to CreateInstance with no outer object.
	/// </summary>
	internal unsafe static int CreateNonAggregated(void* pv, _GUID* riid, void** ppv)
	{
		if (pv != null)
		{
			if (ppv != null)
			{
				*(int*)ppv = 0;
				return -2147221232;
			}
			return -2147467261;
		}
		return CreateInstance(0, riid, ppv);
	}

	/// <summary>
	/// The reference count sits at +4, and the value returned is the new count.
	/// </summary>
	internal unsafe static uint ComObjectAddRef(ATL.CComObject* self)
	{
		return (uint)InterlockedIncrement((int*)((long)self + 4L));
	}

	/// <summary>
	/// When the count reaches 0, the object runs its destructor chain and frees itself, so self
	/// must not be touched after a release returns 0.
	/// </summary>
	internal unsafe static uint ComObjectRelease(ATL.CComObject* self)
	{
		uint num = (uint)InterlockedDecrement((int*)((long)self + 4L));
		if (num == 0 && self != null)
		{
			DestroyComObject(self);
			delete(self);
		}
		return num;
	}

	/// <summary>
	/// Zeroes the reference count at offset 0 and prepares the critical section at +4 without
	/// initialising it; SafeDeleteCriticalSectionInit must run before the section is used.
	/// </summary>
	internal unsafe static ATL.CComObjectRootEx* ConstructObjectRootWithLock(ATL.CComObjectRootEx* self)
	{
		*(int*)self = 0;
		ConstructAutoDeleteCriticalSection((ATL.CComAutoDeleteCriticalSection*)((long)self + 4L));
		return self;
	}

	internal unsafe static ATL.CComAutoDeleteCriticalSection* ConstructAutoDeleteCriticalSection(ATL.CComAutoDeleteCriticalSection* self)
	{
		ConstructSafeDeleteCriticalSection((ATL.CComSafeDeleteCriticalSection*)self);
		return self;
	}

	/// <summary>
	/// Plain, non-atomic increment of the count at +8 that returns the new value; threads sharing
	/// the object need their own serialisation around it.
	/// </summary>
	internal unsafe static uint IncrementRefCount(ATL.az* self)
	{
		*(int*)((long)self + 8L) = *(int*)((long)self + 8L) + 1;
		return (uint)(*(int*)((long)self + 8L));
	}

	/// <summary>
	/// Releases the GCHandle at +16 that holds the service client.
	/// </summary>
	internal unsafe static void DestroyRunningService(CRunningService* self)
	{
		FreeServiceClientRoot((ServiceClientRoot*)((long)self + 16L));
	}

	/// <summary>
	/// Frees the handle and zeroes the slot, so it must run exactly once for each
	/// InitServiceClientRoot.
	/// </summary>
	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static void FreeServiceClientRoot(ServiceClientRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		gCHandle.Free();
		*(int*)self = 0;
	}

	internal unsafe static void OnFinalMessage(ATL.CWindowImplBaseT* self, HWND__* hWnd)
	{
	}

	/// <summary>
	/// The byte at +24 records whether initialisation succeeded. It is cleared before deletion, so
	/// a second call finds 0 and does nothing.
	/// </summary>
	internal unsafe static void SafeDeleteCriticalSectionTerm(ATL.CComSafeDeleteCriticalSection* self)
	{
		if (*((byte*)self + 24L) != 0)
		{
			*((sbyte*)self + 24L) = 0;
			DeleteCriticalSection((_RTL_CRITICAL_SECTION*)self);
		}
	}

	/// <summary>
	/// Zeroes the 24-byte section and marks it uninitialised; only SafeDeleteCriticalSectionInit
	/// sets the flag.
	/// </summary>
	internal unsafe static ATL.CComSafeDeleteCriticalSection* ConstructSafeDeleteCriticalSection(ATL.CComSafeDeleteCriticalSection* self)
	{
		memset(self, 0, 24u);
		*((sbyte*)self + 24L) = 0;
		return self;
	}

	/// <summary>
	/// Removes the lock placed at +4 by ConstructObjectRootWithLock, and only if that lock was
	/// initialised.
	/// </summary>
	internal unsafe static void DestroyObjectRootWithLock(ATL.CComObjectRootEx* self)
	{
		ATL.CComAutoDeleteCriticalSection* section = (ATL.CComAutoDeleteCriticalSection*)((long)self + 4L);
		SafeDeleteCriticalSectionTerm((ATL.CComSafeDeleteCriticalSection*)section);
	}

	/// <summary>
	/// The thunk memory is allocated on first use and reused later; its pointer lives at offset 0.
	/// Returns 0 when allocation fails, otherwise InitStdCallThunk's result, which is 1.
	/// </summary>
	internal unsafe static int InitDynamicThunk(ATL.CDynamicStdCallThunk* self, uint proc, void* pThis)
	{
		if (*(int*)self == 0)
		{
			void* ptr = AllocStdCallThunk();
			if ((*(int*)self = (int)ptr) == 0)
			{
				return 0;
			}
		}
		return InitStdCallThunk((ATL._stdcallthunk*)(*(int*)self), proc, pThis);
	}

	/// <summary>
	/// Writes a 13-byte stub: a four-byte value, pThis at +4, a one-byte value at +8, and at +9 the
	/// distance from the end of the stub to proc. With the stub at 0x1000 and proc at 0x2000, that
	/// distance is 0x2000 - 0x1000 - 13 = 0xFF3. Because the bytes run as code, the instruction
	/// cache is flushed afterwards.
	/// </summary>
	internal unsafe static int InitStdCallThunk(ATL._stdcallthunk* self, uint proc, void* pThis)
	{
		*(int*)self = 69485767;
		*(int*)((long)self + 4L) = (int)pThis;
		*((sbyte*)self + 8L) = -23;
		*(int*)((long)self + 9L) = (int)((long)proc - (long)self - 13L);
		FlushInstructionCache(GetCurrentProcess(), self, 13u);
		return 1;
	}

	/// <summary>
	/// Sets the byte at +24 only when the section was created; SafeDeleteCriticalSectionTerm checks
	/// that byte before deleting.
	/// </summary>
	internal unsafe static int SafeDeleteCriticalSectionInit(ATL.CComSafeDeleteCriticalSection* self)
	{
		int num = CriticalSectionInit((ATL.CComCriticalSection*)self);
		if (num >= 0)
		{
			*((sbyte*)self + 24L) = 1;
		}
		return num;
	}

	/// <summary>
	/// The owned flag at +4 means only the first unlock after a lock leaves the critical section
	/// whose address is at offset 0; later calls do nothing.
	/// </summary>
	internal unsafe static void CritSecLockUnlock(ATL.CComCritSecLock* self)
	{
		if (*((byte*)self + 4L) != 0)
		{
			LeaveCriticalSection((_RTL_CRITICAL_SECTION*)(*(int*)self));
			*((sbyte*)self + 4L) = 0;
		}
	}

	/// <summary>
	/// Enters the section and marks it owned, so CritSecLockUnlock will leave it; the return value
	/// is 0 in every case.
	/// </summary>
	internal unsafe static int CritSecLockLock(ATL.CComCritSecLock* self)
	{
		EnterCriticalSection((_RTL_CRITICAL_SECTION*)(*(int*)self));
		*((sbyte*)self + 4L) = 1;
		return 0;
	}

	/// <summary>
	/// Compares the 16 bytes as four 32-bit words, which gives the same answer as IsEqualGUID's
	/// memcmp.
	/// </summary>
	internal unsafe static int InlineIsEqualGUID(_GUID* rguid1, _GUID* rguid2)
	{
		int result;
		if (*(int*)rguid1 == *(int*)rguid2 && *(int*)((long)rguid1 + 4L) == *(int*)((long)rguid2 + 4L) && *(int*)((long)rguid1 + 8L) == *(int*)((long)rguid2 + 8L) && *(int*)((long)rguid1 + 12L) == *(int*)((long)rguid2 + 12L))
		{
			result = 1;
		}
		else
		{
			result = 0;
		}
		return result;
	}

	/// <summary>
	/// Multiplies in 64 bits, then checks the range. Adding 2^31 maps int.MinValue..int.MaxValue
	/// onto 0..uint.MaxValue, so one unsigned compare is enough. For 65536 * 32768 = 2^31 the sum
	/// is 2^32, which fails with E_INVALIDARG and leaves *piResult untouched.
	/// </summary>
	internal unsafe static int MultiplyChecked(int* piResult, int iLeft, int iRight)
	{
		long num = (long)iLeft * (long)iRight;
		if ((ulong)(num + 2147483648u) <= uint.MaxValue)
		{
			*piResult = (int)num;
			return 0;
		}
		return -2147024809;
	}

	/// <summary>
	/// Overflow is detected when the room above tLeft is smaller than tRight. For tLeft 0xFFFFFFF0
	/// the room is 15, so tRight 32 returns E_INVALIDARG and the result slot is not written.
	/// </summary>
	internal unsafe static int AddChecked(uint* ptResult, uint tLeft, uint tRight)
	{
		if (uint.MaxValue - tLeft < tRight)
		{
			return -2147024809;
		}
		*(int*)ptResult = (int)(tLeft + tRight);
		return 0;
	}

	/// <summary>
	/// Each allocation carries an 8-byte header whose first four bytes link to the previous node,
	/// and the manager at self points to the newest node. A request for 100 bytes mallocs 108 and
	/// returns node + 8. AddOrThrow throws if the size plus 8 wraps, and a failed malloc returns
	/// null without changing the list.
	/// </summary>
	internal unsafe static void* SafeAllocate(ATL._ATL_SAFE_ALLOCA_IMPL.CAtlSafeAllocBufferManager* self, uint nRequestedSize)
	{
		ATL._ATL_SAFE_ALLOCA_IMPL.CAtlSafeAllocBufferManager.CAtlSafeAllocBufferNode* ptr = (ATL._ATL_SAFE_ALLOCA_IMPL.CAtlSafeAllocBufferManager.CAtlSafeAllocBufferNode*)malloc(AddOrThrow(nRequestedSize, 8u));
		if (ptr == null)
		{
			return null;
		}
		*(int*)ptr = *(int*)self;
		*(int*)self = (int)ptr;
		return (void*)((long)ptr + 8L);
	}

	/// <summary>
	/// Same overflow rule as AddChecked, but throws the HRESULT through AtlThrow instead of
	/// returning it.
	/// </summary>
	internal static uint AddOrThrow(uint tLeft, uint tRight)
	{
		uint result = default(uint);
		if (uint.MaxValue - tLeft >= tRight)
		{
			result = tLeft + tRight;
		}
		else
		{
			AtlThrow(-2147024809);
		}
		return result;
	}

	/// <summary>
	/// Only the raw interface pointer at offset 0 of lp is passed to the base assignment.
	/// </summary>
	[global::System.Runtime.CompilerServices.SpecialName]
	internal unsafe static ATL.CComPtr* AssignComPtr(ATL.CComPtr* self, ATL.CComPtr* lp)
	{
		AssignComPtrBase((ATL.CComPtrBase*)self, *(int*)lp);
		return self;
	}

	internal unsafe static void DestroyComPtr(ATL.CComPtr* self)
	{
		ReleaseComPtr((ATL.CComPtrBase*)self);
	}

	internal unsafe static void DestroyComQIPtr(ATL.CComQIPtr* self)
	{
		ReleaseComQIPtr((ATL.an*)self);
	}

	/// <summary>
	/// Frees the BSTR whose pointer is the entry's first field.
	/// </summary>
	internal unsafe static void FreeStringDispId(ATL.CComTypeInfoHolder.stringdispid* self)
	{
		SysFreeString((char*)(*(int*)self));
	}

	/// <summary>
	/// Attaching the string already held changes nothing. Otherwise the old BSTR is freed and src
	/// is owned from then on.
	/// </summary>
	internal unsafe static void AttachBstr(ATL.CComBSTR* self, char* src)
	{
		uint num = (uint)(*(int*)self);
		if (!((int)num == (nint)src))
		{
			SysFreeString((char*)num);
			*(int*)self = (int)src;
		}
	}

	/// <summary>
	/// Non-positive values, including 0 for success, pass through unchanged. Positive codes keep
	/// their low 16 bits and gain 0x80070000, so error 5 becomes 0x80070005.
	/// </summary>
	internal static int HResultFromLastError()
	{
		uint lastError = GetLastError();
		uint result;
		if ((int)lastError <= 0)
		{
			result = lastError;
		}
		else
		{
			result = ((lastError & 0xFFFFu) | 0x80070000u);
		}
		return (int)result;
	}

	internal unsafe static void FreeBstr(ATL.CComBSTR* self)
	{
		SysFreeString((char*)(*(int*)self));
	}

	/// <summary>
	/// Maps C runtime errno values to thrown HRESULTs. 0 and 80 return normally, 12 throws
	/// out-of-memory, 22 and 34 throw invalid-argument, and any other value throws E_FAIL. On a
	/// normal return the input comes back unchanged.
	/// </summary>
	internal static int CheckErrno(int nError)
	{
		switch (nError)
		{
		case 0:
		case 80:
			break;
		case 12:
			AtlThrow(-2147024882);
			break;
		case 22:
		case 34:
			AtlThrow(-2147024809);
			break;
		default:
			AtlThrow(-2147467259);
			break;
		}
		return nError;
	}

	/// <summary>
	/// A style of 0 is replaced by the fixed default shown; any other value is used as given.
	/// </summary>
	internal static uint GetWindowStyle(uint dwStyle)
	{
		int result;
		if (dwStyle == 0)
		{
			result = 1442840576;
		}
		else
		{
			result = (int)dwStyle;
		}
		return (uint)result;
	}

	/// <summary>
	/// Appends a two-byte element. When the array is full, the capacity doubles: 0 becomes 1, and 4
	/// becomes 8, which requests 8 * 2 bytes from _recalloc. A failed reallocation returns 0 and
	/// leaves the array as it was.
	/// </summary>
	internal unsafe static int SimpleArrayAdd(ATL.CSimpleArray* self, ushort* t)
	{
		int num = *(int*)((long)self + 4L);
		int num2 = *(int*)((long)self + 8L);
		if (num == num2)
		{
			uint num3 = (uint)(*(int*)self);
			// An element inside the current buffer throws before growth, because growing could
			// move the value that is about to be copied.
			if ((nuint)t >= num3 && (nuint)t < (uint)((num2 << 1) + num3))
			{
				AtlThrow(-2147467259);
			}
			int num4;
			if (num2 == 0)
			{
				num4 = 1;
			}
			else
			{
				num4 = num << 1;
				// The doubled capacity must stay at or below 0x3FFFFFFF, so that its byte size at
				// two bytes per element still fits in 31 bits; past that, 0 is returned.
				if (num4 < 0 || (uint)num4 > 1073741823u)
				{
					return 0;
				}
			}
			void* ptr = _recalloc((void*)num3, (uint)num4, 2u);
			if (ptr == null)
			{
				return 0;
			}
			*(int*)((long)self + 8L) = num4;
			*(int*)self = (int)ptr;
		}
		SimpleArraySetAt(self, *(int*)((long)self + 4L), t);
		*(int*)((long)self + 4L) = *(int*)((long)self + 4L) + 1;
		return 1;
	}

	/// <summary>
	/// The element address is the base plus 2 * nIndex, and a zero address returns at once. If the
	/// copy throws, the finally block calls the element cleanup hook, which is empty for this
	/// element type.
	/// </summary>
	internal unsafe static void SimpleArraySetAt(ATL.CSimpleArray* self, int nIndex, ushort* t)
	{
		int num = nIndex * 2 + *(int*)self;
		bool flag = false;
		try
		{
			if (num == 0)
			{
				flag = true;
				return;
			}
			*(short*)num = (short)(*t);
			flag = true;
		}
		finally
		{
			if (!flag)
			{
				SimpleArrayWrapperDestroy((void*)num, (ushort*)(*(int*)self + nIndex * 2));
			}
		}
	}

	internal unsafe static void SimpleArrayWrapperDestroy(void* self, ushort* item)
	{
	}

	internal unsafe static void DestroyCriticalSectionHolder(ATL.cp* self)
	{
		vv((ATL.cl*)self);
	}

	/// <summary>
	/// Deletes the section without checking any flag, unlike SafeDeleteCriticalSectionTerm, so it
	/// must run exactly once for each successful init.
	/// </summary>
	internal unsafe static int CriticalSectionTerm(ATL.CComCriticalSection* self)
	{
		DeleteCriticalSection((_RTL_CRITICAL_SECTION*)self);
		return 0;
	}

	internal unsafe static int MessageBox(HWND__* hWnd, sbyte* lpText, sbyte* lpCaption, uint uType)
	{
		return MessageBoxA(hWnd, lpText, lpCaption, uType);
	}

	/// <summary>
	/// The result starts at E_FAIL. InitializeCriticalSection can raise a structured exception; the
	/// filter turns only the one code it names into an out-of-memory HRESULT, and every other
	/// exception reaches the caller.
	/// </summary>
	internal unsafe static int CriticalSectionInit(ATL.CComCriticalSection* self)
	{
		int result = -2147467259;
		try
		{
			InitializeCriticalSection((_RTL_CRITICAL_SECTION*)self);
			result = 0;
		}
		catch when (-1073741801 == Marshal.GetExceptionCode())
		{
			result = -2147024882;
		}
		return result;
	}

	internal unsafe static ATL.CAtlModuleT* ConstructAtlModuleT(ATL.CAtlModuleT* self)
	{
		ConstructAtlModule((ATL.CAtlModule*)self);
		return self;
	}

	/// <summary>
	/// The module size field at +4 is set to 36 only if the critical section was created. On
	/// failure m_bInitFailed is set, and DllMainHandler then refuses process attach.
	/// </summary>
	internal unsafe static ATL.CAtlModule* ConstructAtlModule(ATL.CAtlModule* self)
	{
		ATL.CAtlModule* moduleData = (ATL.CAtlModule*)((long)self + 4L);
		ConstructAtlModule70((ATL._ATL_MODULE70*)moduleData);
		*(int*)moduleData = 0;
		*(int*)((long)self + 12L) = 0;
		*(int*)((long)self + 8L) = 0;
		// Every construction replaces the global _pAtlModule, so it points at the most recently
		// built module.
		_pAtlModule = self;
		*(int*)((long)self + 40L) = 0;
		// The 24 bytes that ConstructAtlModule70 zeroed at +16 of self are the critical section
		// initialised here.
		if (CriticalSectionInit((ATL.CComCriticalSection*)((long)self + 16L)) < 0)
		{
			m_bInitFailed = true;
		}
		else
		{
			*(int*)moduleData = 36;
		}
		return self;
	}

	/// <summary>
	/// Zeroes 24 bytes starting at +12 of the block it receives; the first 12 bytes are left for
	/// the caller to set.
	/// </summary>
	internal unsafe static ATL._ATL_MODULE70* ConstructAtlModule70(ATL._ATL_MODULE70* self)
	{
		memset((void*)((long)self + 12L), 0, 24u);
		return self;
	}

	internal unsafe static void DestroyAtlModuleT(ATL.CAtlModuleT* self)
	{
		DestroyAtlModule((ATL.CAtlModule*)self);
	}

	/// <summary>
	/// Atomically raises the lock count at +8 and returns the new value. ModuleUnlock lowers the
	/// same field, and ModuleLockCount reads it without synchronisation.
	/// </summary>
	internal unsafe static int ModuleLock(ATL.CAtlModule* self)
	{
		return InterlockedIncrement((int*)((long)self + 8L));
	}

	internal unsafe static int ModuleLockCount(ATL.CAtlModule* self)
	{
		return *(int*)((long)self + 8L);
	}

	/// <summary>
	/// Narrows the resource id to 16 bits before passing it on, so 0x10065 becomes 0x0065.
	/// </summary>
	internal unsafe static int UpdateRegistryFromResource(ATL.CComModule* self, uint nResID, int bRegister, ATL._ATL_REGMAP_ENTRY* pMapEntries)
	{
		return UpdateRegistryFromResourceD((ATL.CAtlModule*)self, (ushort)nResID, bRegister, pMapEntries);
	}

	internal unsafe static void DestroyModuleDe(ATL.de* self)
	{
		yj((ATL.df*)self);
	}

	internal unsafe static int UpdateRegistryFromResource(ATL.CComModule* self, sbyte* lpszRes, int bRegister, ATL._ATL_REGMAP_ENTRY* pMapEntries)
	{
		return UpdateRegistryFromResourceD((ATL.CAtlModule*)self, lpszRes, bRegister, pMapEntries);
	}

	/// <summary>
	/// Both S variants return E_FAIL for any input and do no registry work.
	/// </summary>
	internal unsafe static int UpdateRegistryFromResourceS(ATL.CComModule* self, uint nResID, int bRegister, ATL._ATL_REGMAP_ENTRY* pMapEntries)
	{
		return -2147467259;
	}

	internal unsafe static int UpdateRegistryFromResourceS(ATL.CComModule* self, sbyte* lpszRes, int bRegister, ATL._ATL_REGMAP_ENTRY* pMapEntries)
	{
		return -2147467259;
	}

	/// <summary>
	/// Reason 1 is process attach and 0 is detach. A failed init is cleaned up with ModuleTerm and
	/// reported as 0 so loading fails.
	/// </summary>
	internal unsafe static int DllMainHandler(ATL.CComModule* self, HINSTANCE__* hInstance, uint dwReason, void* reserved, ATL._ATL_OBJMAP_ENTRY30* pObjMap, _GUID* pLibID)
	{
		if (dwReason == 1)
		{
			if (m_bInitFailed)
			{
				return 0;
			}
			if (ModuleInit(self, pObjMap, hInstance, pLibID) < 0)
			{
				ModuleTerm(self);
				return 0;
			}
		}
		else if (dwReason == 0)
		{
			ModuleTerm(self);
		}
		// Any other reason, such as thread attach or detach, falls through to success.
		return 1;
	}

	/// <summary>
	/// Zeroes the fields at +4 and +8; +8 holds the count that SelectLeastLoadedThread compares.
	/// </summary>
	internal unsafe static ATL.CComApartment* ConstructApartment(ATL.CComApartment* self)
	{
		*(int*)((long)self + 8L) = 0;
		*(int*)((long)self + 4L) = 0;
		return self;
	}

	/// <summary>
	/// A null parameter throws E_FAIL through AtlThrow. Otherwise the apartment's run loop result
	/// becomes the thread's exit code.
	/// </summary>
	internal unsafe static uint ApartmentThreadProc(void* pv)
	{
		if (pv == null)
		{
			AtlThrow(-2147467259);
		}
		return ApartmentRun((ATL.CComApartment*)pv);
	}

	/// <summary>
	/// Allocates a normal GCHandle with no target and stores its value in the first four bytes. The
	/// matching Set method fills the target later and the Free method releases the handle; the same
	/// pattern repeats for every root type below.
	/// </summary>
	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static EasyServiceRoot* InitEasyServiceRoot(EasyServiceRoot* self)
	{
		IntPtr intPtr = (IntPtr)GCHandle.Alloc(null);
		*(int*)self = (int)intPtr.ToPointer();
		return self;
	}

	/// <summary>
	/// Frees the handle and zeroes the slot, so each Init must be matched by exactly one Free.
	/// </summary>
	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static void FreeEasyServiceRoot(EasyServiceRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		gCHandle.Free();
		*(int*)self = 0;
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static ServiceCtlRoot* InitServiceCtlRoot(ServiceCtlRoot* self)
	{
		IntPtr intPtr = (IntPtr)GCHandle.Alloc(null);
		*(int*)self = (int)intPtr.ToPointer();
		return self;
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static void FreeServiceCtlRoot(ServiceCtlRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		gCHandle.Free();
		*(int*)self = 0;
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static WaitClassRoot* InitWaitClassRoot(WaitClassRoot* self)
	{
		IntPtr intPtr = (IntPtr)GCHandle.Alloc(null);
		*(int*)self = (int)intPtr.ToPointer();
		return self;
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static void FreeWaitClassRoot(WaitClassRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		gCHandle.Free();
		*(int*)self = 0;
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static ObjectRoot* InitObjectRoot(ObjectRoot* self)
	{
		IntPtr intPtr = (IntPtr)GCHandle.Alloc(null);
		*(int*)self = (int)intPtr.ToPointer();
		return self;
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static void FreeObjectRoot(ObjectRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		gCHandle.Free();
		*(int*)self = 0;
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static SimulatorRoot* InitSimulatorRoot(SimulatorRoot* self)
	{
		IntPtr intPtr = (IntPtr)GCHandle.Alloc(null);
		*(int*)self = (int)intPtr.ToPointer();
		return self;
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static void FreeSimulatorRoot(SimulatorRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		gCHandle.Free();
		*(int*)self = 0;
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static StringRoot* InitStringRoot(StringRoot* self)
	{
		IntPtr intPtr = (IntPtr)GCHandle.Alloc(null);
		*(int*)self = (int)intPtr.ToPointer();
		return self;
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static void FreeStringRoot(StringRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		gCHandle.Free();
		*(int*)self = 0;
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static ClientListRoot* InitClientListRoot(ClientListRoot* self)
	{
		IntPtr intPtr = (IntPtr)GCHandle.Alloc(null);
		*(int*)self = (int)intPtr.ToPointer();
		return self;
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static void FreeClientListRoot(ClientListRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		gCHandle.Free();
		*(int*)self = 0;
	}

	/// <summary>
	/// The window-procedure thunk of the window root lives at +8.
	/// </summary>
	internal unsafe static void DestroyWindowImplRoot(ATL.CWindowImplRoot* self)
	{
		DestroyWndProcThunk((ATL.CWndProcThunk*)((long)self + 8L));
	}

	/// <summary>
	/// The allocated thunk pointer sits at +12; zero means none was allocated, so nothing is freed.
	/// </summary>
	internal unsafe static void DestroyWndProcThunk(ATL.CWndProcThunk* self)
	{
		uint num = (uint)(*(int*)((long)self + 12L));
		if (num != 0)
		{
			FreeStdCallThunk((void*)num);
		}
	}

	/// <summary>
	/// A cookie of 0 at +20 means the class object was never registered, and the method returns
	/// success without calling CoRevokeClassObject.
	/// </summary>
	internal unsafe static int RevokeClassObject(ATL._ATL_OBJMAP_ENTRY30* self)
	{
		uint num = (uint)(*(int*)((long)self + 20L));
		if (num == 0)
		{
			return 0;
		}
		return CoRevokeClassObject(num);
	}

	internal unsafe static int CriticalSectionUnlock(ATL.CComCriticalSection* self)
	{
		LeaveCriticalSection((_RTL_CRITICAL_SECTION*)self);
		return 0;
	}

	internal unsafe static int CriticalSectionLock(ATL.CComCriticalSection* self)
	{
		EnterCriticalSection((_RTL_CRITICAL_SECTION*)self);
		return 0;
	}

	internal unsafe static int DispatchMessage(tagMSG* lpMsg)
	{
		return DispatchMessageA(lpMsg);
	}

	internal unsafe static int GetMessage(tagMSG* lpMsg, HWND__* hWnd, uint wMsgFilterMin, uint wMsgFilterMax)
	{
		return GetMessageA(lpMsg, hWnd, wMsgFilterMin, wMsgFilterMax);
	}

	internal unsafe static void* GetSecurityDescriptorPointer(ATL.CSecurityDescriptor* self)
	{
		return (void*)(*(int*)self);
	}

	/// <summary>
	/// Needs a pointer to an empty slot. A null slot gives E_POINTER, and a slot that already holds
	/// a SID gives E_INVALIDARG, so an owned copy is never overwritten. An invalid source SID also
	/// gives E_INVALIDARG.
	/// </summary>
	internal unsafe static int CopySidAlloc(void** ppSIDDest, void* pSIDSrc)
	{
		if (ppSIDDest == null)
		{
			return -2147467261;
		}
		// After this point a failed malloc leaves the slot 0 and returns out-of-memory. A failed
		// CopySid frees the copy, resets the slot and returns the last error as an HRESULT.
		if (*(int*)ppSIDDest != 0)
		{
			return -2147024809;
		}
		*(int*)ppSIDDest = 0;
		if (IsValidSid(pSIDSrc) == 0)
		{
			return -2147024809;
		}
		uint lengthSid = GetLengthSid(pSIDSrc);
		void* ptr = malloc(lengthSid);
		int num2 = (*(int*)ppSIDDest = (int)ptr);
		if (num2 == 0)
		{
			return -2147024882;
		}
		int num = 0;
		if (CopySid(lengthSid, (void*)num2, pSIDSrc) == 0)
		{
			num = HResultFromLastError();
			free((void*)(*(int*)ppSIDDest));
			*(int*)ppSIDDest = 0;
		}
		return num;
	}

	/// <summary>
	/// Applies the same mapping as HResultFromLastError to a given code: 2 becomes 0x80070002, and
	/// 0 stays 0.
	/// </summary>
	internal static int HResultFromWin32(uint nError)
	{
		uint result;
		if ((int)nError <= 0)
		{
			result = nError;
		}
		else
		{
			result = ((nError & 0xFFFFu) | 0x80070000u);
		}
		return (int)result;
	}

	/// <summary>
	/// The owner is cleared on the descriptor first, so the descriptor never points at the copy
	/// about to be freed at +4. A null SID then leaves no owner and returns 0. If the clearing call
	/// itself fails, nothing is freed and the last error is returned.
	/// </summary>
	internal unsafe static int SetOwner(ATL.CSecurityDescriptor* self, void* pOwnerSid, int bDefaulted)
	{
		if (SetSecurityDescriptorOwner((void*)(*(int*)self), null, bDefaulted) != 0)
		{
			ATL.CSecurityDescriptor* ownerField = (ATL.CSecurityDescriptor*)((long)self + 4L);
			free((void*)(*(int*)ownerField));
			*(int*)ownerField = 0;
			if (pOwnerSid == null)
			{
				return 0;
			}
			// A fresh private copy is made and set. If setting it fails, the copy is freed and the
			// slot zeroed, so the slot never holds a SID the descriptor does not use.
			int num = CopySidAlloc((void**)ownerField, pOwnerSid);
			if (num >= 0 && SetSecurityDescriptorOwner((void*)(*(int*)self), (void*)(*(int*)ownerField), bDefaulted) == 0)
			{
				num = HResultFromLastError();
				free((void*)(*(int*)ownerField));
				*(int*)ownerField = 0;
			}
			return num;
		}
		return HResultFromLastError();
	}

	/// <summary>
	/// Follows the same sequence as SetOwner, for the group, whose private SID copy lives at +8.
	/// </summary>
	internal unsafe static int SetGroup(ATL.CSecurityDescriptor* self, void* pGroupSid, int bDefaulted)
	{
		if (SetSecurityDescriptorGroup((void*)(*(int*)self), null, bDefaulted) != 0)
		{
			ATL.CSecurityDescriptor* groupField = (ATL.CSecurityDescriptor*)((long)self + 8L);
			free((void*)(*(int*)groupField));
			*(int*)groupField = 0;
			if (pGroupSid == null)
			{
				return 0;
			}
			int num = CopySidAlloc((void**)groupField, pGroupSid);
			if (num >= 0 && SetSecurityDescriptorGroup((void*)(*(int*)self), (void*)(*(int*)groupField), bDefaulted) == 0)
			{
				num = HResultFromLastError();
				free((void*)(*(int*)groupField));
				*(int*)groupField = 0;
			}
			return num;
		}
		return HResultFromLastError();
	}

	/// <summary>
	/// The descriptor at offset 0 is released with delete, and the buffers at +4 to +16 with free;
	/// the SID copies at +4 and +8 come from CopySidAlloc's malloc.
	/// </summary>
	internal unsafe static void DestroySecurityDescriptor(ATL.CSecurityDescriptor* self)
	{
		delete((void*)(*(int*)self));
		free((void*)(*(int*)((long)self + 4L)));
		free((void*)(*(int*)((long)self + 8L)));
		free((void*)(*(int*)((long)self + 12L)));
		free((void*)(*(int*)((long)self + 16L)));
	}

	/// <summary>
	/// All five pointer fields start at 0, so DestroySecurityDescriptor can run on an object that
	/// was never used.
	/// </summary>
	internal unsafe static ATL.CSecurityDescriptor* ConstructSecurityDescriptor(ATL.CSecurityDescriptor* self)
	{
		*(int*)self = 0;
		*(int*)((long)self + 4L) = 0;
		*(int*)((long)self + 8L) = 0;
		*(int*)((long)self + 12L) = 0;
		*(int*)((long)self + 16L) = 0;
		return self;
	}

	internal unsafe static int ModuleUnlock(ATL.CAtlModule* self)
	{
		return InterlockedDecrement((int*)((long)self + 8L));
	}

	internal unsafe static int IsEqualGUID(_GUID* rguid1, _GUID* rguid2)
	{
		return (memcmp(rguid1, rguid2, 16u) == 0) ? 1 : 0;
	}

	/// <summary>
	/// The byte count passed includes the terminating NUL, so "abc" is written as 4 bytes. A null
	/// value throws E_FAIL instead of being written.
	/// </summary>
	internal unsafe static int RegKeySetStringValue(ATL.CRegKey* self, sbyte* pszValueName, sbyte* pszValue, uint dwType)
	{
		if (pszValue == null)
		{
			AtlThrow(-2147467259);
		}
		return RegSetValueExA((HKEY__*)(*(int*)self), pszValueName, 0u, dwType, (byte*)pszValue, (uint)(lstrlenA(pszValue) + 1));
	}

	internal unsafe static HKEY__* RegKeyHandle(ATL.CRegKey* self)
	{
		return (HKEY__*)(*(int*)self);
	}

	/// <summary>
	/// A zero handle returns 0 without a call. Otherwise the handle is closed and then zeroed, so a
	/// second call does nothing.
	/// </summary>
	internal unsafe static int RegKeyClose(ATL.CRegKey* self)
	{
		int result = 0;
		uint num = (uint)(*(int*)self);
		if (num != 0)
		{
			result = RegCloseKey((HKEY__*)num);
			*(int*)self = 0;
		}
		return result;
	}

	internal unsafe static void DestroyRegKey(ATL.CRegKey* self)
	{
		RegKeyClose(self);
	}

	internal unsafe static ATL.CRegKey* ConstructRegKey(ATL.CRegKey* self)
	{
		*(int*)self = 0;
		return self;
	}

	internal unsafe static ATL._ATL_CATMAP_ENTRY* GetCategoryMap()
	{
		return null;
	}

	/// <summary>
	/// Starts with no buffer, both 16-bit fields at +4 and +6 set to 0, and the value 5 at +8;
	/// DestroySimpleList deletes the buffer pointer.
	/// </summary>
	internal unsafe static SimpleList* ConstructSimpleList(SimpleList* self)
	{
		*(int*)self = 0;
		*(short*)((long)self + 4L) = 0;
		*(short*)((long)self + 6L) = 0;
		*(short*)((long)self + 8L) = 5;
		return self;
	}

	internal unsafe static void DestroySimpleList(SimpleList* self)
	{
		delete((void*)(*(int*)self));
	}

	/// <summary>
	/// Walks _Module's apartment array, with the count at +56 and the base at +60, in 12-byte
	/// steps. It compares each entry's first field with the calling thread's id and returns the
	/// matching index, or -1 when no apartment belongs to this thread.
	/// </summary>
	internal unsafe static short GetApartmentIndex(ClientMonitor* self)
	{
		short num = 0;
		uint currentThreadId = GetCurrentThreadId();
		ATL.CComApartment* ptr = (ATL.CComApartment*)(*(int*)((long)_Module + 60L));
		int num2 = *(int*)((long)_Module + 56L);
		if (0 < num2)
		{
			short num3;
			do
			{
				if (*(int*)ptr == (int)currentThreadId)
				{
					return num;
				}
				num3 = (short)(num + 1);
				ptr = (ATL.CComApartment*)((long)ptr + 12L);
				num = num3;
			}
			while (num3 < num2);
		}
		return -1;
	}

	/// <summary>
	/// Each apartment has a 12-byte list in the array whose base is at offset 0 of the monitor, so
	/// index 2 selects base + 24.
	/// </summary>
	internal unsafe static SimpleList* GetCurrentList(ClientMonitor* self)
	{
		return (SimpleList*)(GetApartmentIndex(self) * 12 + *(int*)self);
	}

	/// <summary>
	/// Adding and removing both use the calling thread's apartment, so an item must be removed on
	/// the same apartment thread that added it.
	/// </summary>
	internal unsafe static void AddToCurrentList(ClientMonitor* self, void* ptr)
	{
		short num = GetApartmentIndex(self);
		SimpleListAdd((SimpleList*)(num * 12 + *(int*)self), ptr);
	}

	internal unsafe static void RemoveFromCurrentList(ClientMonitor* self, void* ptr)
	{
		short num = GetApartmentIndex(self);
		SimpleListRemove((SimpleList*)(num * 12 + *(int*)self), ptr);
	}

	/// <summary>
	/// Posts the message id held at +8 of the monitor to every apartment thread, reading the count
	/// from _Module again on each pass.
	/// </summary>
	internal unsafe static void PostToAllApartments(ClientMonitor* self)
	{
		short num = 0;
		ATL.CComApartment* ptr = (ATL.CComApartment*)(*(int*)((long)_Module + 60L));
		if (0 < *(int*)((long)_Module + 56L))
		{
			do
			{
				PostThreadMessageA((uint)(*(int*)ptr), (uint)(*(int*)((long)self + 8L)), 0u, 0);
				num = (short)(num + 1);
				ptr = (ATL.CComApartment*)((long)ptr + 12L);
			}
			while (num < *(int*)((long)_Module + 56L));
		}
	}

	/// <summary>
	/// Scans p1 with CharNextA, so multi-byte characters stay whole, and returns the position just
	/// after the first character that also appears in p2. For p1 "-Install" and p2 "-/", the result
	/// points at "Install". A null or empty p1, or no match at all, returns null.
	/// </summary>
	internal unsafe static sbyte* FindOneOf(sbyte* p1, sbyte* p2)
	{
		if (p1 != null)
		{
			while (*p1 != 0)
			{
				sbyte* ptr = p2;
				if (p2 != null)
				{
					sbyte ch;
					while ((ch = *ptr) != 0)
					{
						if (*p1 == ch)
						{
							return CharNextA(p1);
						}
						ptr = CharNextA(ptr);
						if (ptr == null)
						{
							break;
						}
					}
				}
				p1 = CharNextA(p1);
				if (p1 == null)
				{
					break;
				}
			}
		}
		return null;
	}

	internal unsafe static sbyte* GetParsedCommands(sbyte* lpCmdLine, int* Length)
	{
		int num = 0;
		sbyte* ptr = (sbyte*)@new((uint)(lstrlenA(lpCmdLine) + 2));
		sbyte* ptr2 = ptr;
		sbyte* ptr3 = lpCmdLine;
		while (*ptr3 != 0)
		{
			sbyte ch = *ptr3;
			if (ch == 34)
			{
				ptr3 = (sbyte*)((long)ptr3 + 1);
				ch = *ptr3;
				while (ch != 34 && ch != 0)
				{
					*ptr2 = ch;
					ptr2 = (sbyte*)((long)ptr2 + 1);
					ptr3 = (sbyte*)((long)ptr3 + 1);
					ch = *ptr3;
				}
				// An unmatched quote ends parsing, and the copied text still receives both
				// terminators below.
				if (ch == 0)
				{
					break;
				}
				// After a closing quote, characters up to the next space or tab are skipped rather
				// than copied, so "ab"cd yields the single token ab.
				do
				{
					ptr3 = (sbyte*)((long)ptr3 + 1);
					ch = *ptr3;
				}
				while (ch != 0 && ch != 32 && ch != 9);
			}
			else if (ch == 9 || ch == 32)
			{
				while (ch == 32 || ch == 9)
				{
					ptr3 = (sbyte*)((long)ptr3 + 1);
					ch = *ptr3;
				}
				*ptr2 = 0;
				ptr2 = (sbyte*)((long)ptr2 + 1);
				// Trailing whitespace ends parsing without counting another token, so "a " still
				// yields one token.
				if (*ptr3 == 0)
				{
					break;
				}
				num++;
			}
			else
			{
				*ptr2 = ch;
				ptr2 = (sbyte*)((long)ptr2 + 1);
				ptr3 = (sbyte*)((long)ptr3 + 1);
			}
		}
		*ptr2 = 0;
		*(sbyte*)((long)ptr2 + 1L) = 0;
		*Length = num + 1;
		return ptr;
	}

	/// <summary>
	/// Steps over counter tokens, each by its length plus one. Reaching the final empty entry
	/// returns null. With a\0b c\0d\0\0, counter 2 returns d and counter 3 returns null; counter 0
	/// or less returns the first token.
	/// </summary>
	internal unsafe static sbyte* GetParsedCommandValue(sbyte* CmdLine, int counter)
	{
		sbyte* ptr = CmdLine;
		int num = 0;
		if (0 < counter)
		{
			do
			{
				ptr = (sbyte*)(lstrlenA(ptr) + (long)ptr + 1L);
				if (*ptr == 0)
				{
					return null;
				}
				num++;
			}
			while (num < counter);
		}
		return ptr;
	}

	/// <summary>
	/// Returns a new ANSI copy, or null for null or empty input. The buffer is sized by the
	/// converted length, so characters that take two bytes in ANSI fit too.
	/// </summary>
	internal unsafe static sbyte* GetFromBSTR(string SourceString)
	{
		if (SourceString == null)
		{
			return null;
		}
		IntPtr intPtr = Marshal.StringToHGlobalAnsi(SourceString);
		void* ptr2 = intPtr.ToPointer();
		sbyte* ptr = (sbyte*)@new((uint)(lstrlenA((sbyte*)ptr2) + 1));
		lstrcpyA(ptr, (sbyte*)ptr2);
		// The temporary HGlobal copy is released at once; only the @new buffer survives, and the
		// caller must delete it.
		GlobalFree(ptr2);
		if (*ptr == 0)
		{
			delete(ptr);
			ptr = null;
		}
		return ptr;
	}

	/// <summary>
	/// Sets the control object's timer to 0 through the handle at +1696 of _Module, then posts
	/// message 18 (WM_QUIT) to the thread whose id is at +1680.
	/// </summary>
	internal unsafe static void HandleBrokenLink()
	{
		GetServiceCtlRoot((ServiceCtlRoot*)((long)_Module + 1696L)).SetTimerValue(0);
		PostThreadMessageA((uint)(*(int*)((long)_Module + 1680L)), 18u, 0u, 0);
	}

	/// <summary>
	/// Reads the count at +8 of each 12-byte apartment. The first apartment with count 0 is
	/// returned at once; otherwise the lowest count wins, and ties go to the earlier index. Counts
	/// 3, 1, 1 select 1, counts 2, 0, 5 stop at 1, and nThreads 0 gives 0.
	/// </summary>
	internal unsafe static int SelectLeastLoadedThread(CComMyThreadAllocator* self, ATL.CComApartment* apartments, int nThreads)
	{
		int num = int.MaxValue;
		int num2 = 0;
		int num3 = 0;
		if (0 < nThreads)
		{
			ATL.CComApartment* ptr = (ATL.CComApartment*)((long)apartments + 8L);
			do
			{
				int num4 = *(int*)ptr;
				if (num4 == 0)
				{
					return num3;
				}
				if (num4 < num)
				{
					num = num4;
					num2 = num3;
				}
				num3 = num3 + 1;
				ptr = (ATL.CComApartment*)((long)ptr + 12L);
			}
			while (num3 < nThreads);
		}
		return num2;
	}

	/// <summary>
	/// Flushes the Trace listeners so that buffered output is written now.
	/// </summary>
	internal static void WriteTheLog()
	{
		System.Diagnostics.Trace.Flush();
	}

	/// <summary>
	/// A null pointer becomes a null string; the level is passed to the string overload unchanged.
	/// </summary>
	internal unsafe static void TraceInfo(sbyte* message, int level)
	{
		IntPtr intPtr = new IntPtr(message);
		TraceInfo(Marshal.PtrToStringAnsi(intPtr), level);
	}

	internal unsafe static Ralnorix.ServiceToolkit.IdwServiceClient GetServiceClientRoot(ServiceClientRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		return (Ralnorix.ServiceToolkit.IdwServiceClient)gCHandle.Target;
	}

	internal unsafe static object GetObjectRoot(ObjectRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		return gCHandle.Target;
	}

	internal unsafe static string GetStringRoot(StringRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		return (string)gCHandle.Target;
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static ServiceClientRoot* InitServiceClientRoot(ServiceClientRoot* self)
	{
		IntPtr intPtr = (IntPtr)GCHandle.Alloc(null);
		*(int*)self = (int)intPtr.ToPointer();
		return self;
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static ServiceClientRoot* SetServiceClientRoot(ServiceClientRoot* self, Ralnorix.ServiceToolkit.IdwServiceClient t)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		gCHandle.Target = t;
		return self;
	}

	/// <summary>
	/// Reads the same handle in the same way as GetServiceClientRoot.
	/// </summary>
	internal unsafe static Ralnorix.ServiceToolkit.IdwServiceClient ReadServiceClientRoot(ServiceClientRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		return (Ralnorix.ServiceToolkit.IdwServiceClient)gCHandle.Target;
	}

	/// <summary>
	/// Loads type information only while one of the cached fields at +12 or +20 is still 0; once
	/// both are set, it returns 0 without doing any work.
	/// </summary>
	internal unsafe static int EnsureTypeInfo(ATL.CComTypeInfoHolder* self, uint lcid)
	{
		int result = 0;
		if (*(int*)((long)self + 12L) == 0 || *(int*)((long)self + 20L) == 0)
		{
			result = LoadTypeInfo(self, lcid);
		}
		return result;
	}

	/// <summary>
	/// The numeric message id travels in the string-pointer argument, with a help id of 0 and no
	/// help file.
	/// </summary>
	internal unsafe static int SetErrorInfoFromId(_GUID* clsid, uint nID, _GUID* iid, int hRes, HINSTANCE__* hInst)
	{
		return AtlSetErrorInfo(clsid, (char*)nID, 0u, null, iid, hRes, hInst);
	}

	/// <summary>
	/// Adds aci to the managed exit list that _initatexit_m set up.
	/// </summary>
	internal unsafe static void RegisterAtExit1()
	{
		delegate*<void> ptr = &aci;
		_atexit_m(ptr);
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static ObjectRoot* SetObjectRoot(ObjectRoot* self, object t)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		gCHandle.Target = t;
		return self;
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static StringRoot* SetStringRoot(StringRoot* self, string t)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		gCHandle.Target = t;
		return self;
	}

	internal unsafe static int KillWindowTimer(ATL.CWindow* self, uint nIDEvent)
	{
		return KillTimer((HWND__*)(*(int*)self), nIDEvent);
	}

	internal unsafe static Ralnorix.ServiceToolkit.IlanviLorice ReadEasyServiceRoot(EasyServiceRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		return (Ralnorix.ServiceToolkit.IlanviLorice)gCHandle.Target;
	}

	internal unsafe static Ralnorix.ServiceToolkit.CServiceCtl ReadServiceCtlRoot(ServiceCtlRoot* self)
	{
		IntPtr intPtr = new IntPtr(*(int*)self);
		GCHandle gCHandle = (GCHandle)intPtr;
		return (Ralnorix.ServiceToolkit.CServiceCtl)gCHandle.Target;
	}

	/// <summary>
	/// Adds adb to the same managed exit list as RegisterAtExit1.
	/// </summary>
	internal unsafe static void RegisterAtExit2()
	{
		delegate*<void> ptr = &adb;
		_atexit_m(ptr);
	}

	internal unsafe static sbyte* GetKeyPrefix(CryptClass* self)
	{
		return rl;
	}

	/// <summary>
	/// Returns the address nine bytes past the one GetKeyPrefix returns, inside the same buffer.
	/// </summary>
	internal unsafe static sbyte* GetKeySuffix(CryptClass* self)
	{
		return (sbyte*)((long)rl + 9L);
	}

	/// <summary>
	/// Returns 1 only when all 392 bytes from self are 0, and stops at the first non-zero byte.
	/// </summary>
	internal unsafe static int IsBlobEmpty(ResourceBlob* self)
	{
		byte* ptr = (byte*)self;
		for (int num = 392; num != 0; num--)
		{
			if (*ptr != 0)
			{
				return 0;
			}
			ptr++;
		}
		return 1;
	}

	/// <summary>
	/// XORs the 392 bytes at +404 with the NUL-terminated string at +892, repeating it as often as
	/// needed. The index counts down, so the first byte uses position 391 % length and the last
	/// uses position 0; with a 5-byte string, the first byte takes position 1. Applying it twice
	/// restores the original bytes.
	/// </summary>
	internal unsafe static void XorBlob(CryptClass* self, int decrypt)
	{
		byte* ptr = (byte*)((long)self + 404L);
		int num = 392;
		short num2 = (short)lstrlenA((sbyte*)self + 892);
		do
		{
			num--;
			*(sbyte*)ptr = (sbyte)(*((sbyte*)self + ((long)num % (long)num2) + 892L) ^ *ptr);
			ptr++;
		}
		while (num != 0);
	}

	/// <summary>
	/// Copies the 392 bytes of resource 100 (type 10, language 0) to +12, then runs adf on the area
	/// at +404. A missing first resource, or one that fails to load, returns -1.
	/// </summary>
	internal unsafe static int LoadBlobResources(CryptClass* self, HINSTANCE__* hMod)
	{
		HRSRC__* ptr = FindResourceExA(hMod, (sbyte*)10u, (sbyte*)100u, 0);
		if (ptr == null)
		{
			GetLastError();
			return -1;
		}
		void* ptr2 = LoadResource(hMod, ptr);
		if (ptr2 == null)
		{
			return -1;
		}
		byte* ptr3 = (byte*)LockResource(ptr2);
		memmove((void*)((long)self + 12L), ptr3, 392u);
		CryptClass* ptr4 = (CryptClass*)((long)self + 404L);
		adf((ResourceBlob*)ptr4);
		// Resource 101 in language 12 is optional. When found, its 392 bytes replace the area at
		// +404 before adm runs; when it is missing, adm runs on the area as adf left it.
		ptr = FindResourceExA(hMod, (sbyte*)10u, (sbyte*)101u, 12);
		if (ptr == null)
		{
			return adm(self);
		}
		ptr2 = LoadResource(hMod, ptr);
		if (ptr2 == null)
		{
			return -1;
		}
		ptr3 = (byte*)LockResource(ptr2);
		memmove(ptr4, ptr3, 392u);
		return adm(self);
	}

	/// <summary>
	/// Returns true when no DllMain reason is recorded (uint.MaxValue) or when the other reason is
	/// recorded. Otherwise it is true only for reasons other than 0 and 1, so a recorded attach or
	/// detach returns false.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool NativeReasonAllowsInit()
	{
		if (__native_dllmain_reason == uint.MaxValue)
		{
			return true;
		}
		if (__native_vcclrit_reason != uint.MaxValue)
		{
			return true;
		}
		return __native_dllmain_reason != 1 && __native_dllmain_reason != 0;
	}

	internal unsafe static int KeepAliveCallback(void* cookie)
	{
		GC.KeepAlive(int.MaxValue);
		return 0;
	}

	/// <summary>
	/// True when adq reports true while sf is clear, or when adr reports true while sh is clear and
	/// native start-up is still uninitialized.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool NeedsNativeInit()
	{
		return (adq() && !sf) || (adr() && !sh && __native_startup_state == __enative_startup_state.uninitialized);
	}

	internal static void ResetDomainInitialized()
	{
		domainInitialized = 0;
	}

	internal static void ResetDomainUninitialized()
	{
		domainUninitialized = 0;
	}

	internal static void ResetIsDefaultDomain()
	{
		isDefaultDomain = false;
	}

	internal static void ResetInitializedPerProcess()
	{
		initializedPerProcess = (Progress.State)0;
	}

	internal static void ResetInitializedNative()
	{
		initializedNative = (Progress.State)0;
	}

	internal static void ResetInitializedPerAppDomain()
	{
		initializedPerAppDomain = (Progress.State)0;
	}

	internal static void ResetInitializedVtables()
	{
		initializedVtables = (Progress.State)0;
	}

	/// <summary>
	/// The message is stored before the step runs, so a failure report that reads the string root
	/// gets this text.
	/// </summary>
	internal unsafe static void InitializeDefaultAppDomainStep(LanguageSupport* self)
	{
		SetStringRoot((StringRoot*)self, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
		InitializeDefaultAppDomain();
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static void InitializeUninitializerStep(LanguageSupport* self)
	{
		SetStringRoot((StringRoot*)self, "The C++ module failed to load during registration for the unload events.\n");
		RegisterModuleUninitializer(new EventHandler(DomainUnload));
	}

	internal static void InvokeAppExitCallback()
	{
		_app_exit_callback();
	}

	/// <summary>
	/// Runs the exit callback and clears the flags shown. _cexit and the reset of the native
	/// start-up state happen only while sl is set, and sl is cleared with them, so that work runs
	/// once.
	/// </summary>
	internal unsafe static int NativeExitCallback(void* cookie)
	{
		_exit_callback();
		sf = false;
		if (sl)
		{
			_cexit();
			__native_startup_state = __enative_startup_state.uninitialized;
			sl = false;
		}
		sh = false;
		return 0;
	}

	[global::System.Runtime.ConstrainedExecution.ReliabilityContract(global::System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, global::System.Runtime.ConstrainedExecution.Cer.Success)]
	[global::System.Runtime.ConstrainedExecution.PrePrepareMethod]
	internal static void DomainUnload(object source, EventArgs arguments)
	{
		// Exchange makes sure unload work runs once per domain, even if the event fires again.
		// Only the last domain to leave (domainCount reaches 0) runs aek.
		if (domainInitialized != 0 && Interlocked.Exchange(ref domainUninitialized, 1) == 0)
		{
			bool flag = Interlocked.Decrement(ref domainCount) == 0;
			_app_exit_callback();
			if (flag)
			{
				aek();
			}
		}
	}

	/// <summary>
	/// Undoes the domain count taken during initialisation and runs the app exit callback; aek runs
	/// only for the last domain. Any failure here is rethrown as a nested load exception that
	/// carries both the original failure and the new one.
	/// </summary>
	[global::System.Runtime.ConstrainedExecution.ReliabilityContract(global::System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, global::System.Runtime.ConstrainedExecution.Cer.Success)]
	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static void LanguageSupportCleanup(LanguageSupport* self, Exception innerException)
	{
		try
		{
			bool flag = Interlocked.Decrement(ref domainCount) == 0;
			InvokeAppExitCallback();
			if (flag)
			{
				aek();
			}
		}
		catch (Exception finallyException)
		{
			ThrowNestedModuleLoadException(innerException, finallyException);
		}
		catch
		{
			ThrowNestedModuleLoadException(innerException, null);
		}
	}

	[global::System.Runtime.ConstrainedExecution.ReliabilityContract(global::System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, global::System.Runtime.ConstrainedExecution.Cer.Success)]
	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static void LanguageSupportInitialize(LanguageSupport* self)
	{
		// incremented records whether domainCount was raised, so cleanup never lowers a count it
		// did not raise.
		bool incremented = false;
		global::System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
		try
		{
			// The message stored before each step is the one reported by ThrowModuleLoadException
			// if that step throws.
			SetStringRoot((StringRoot*)self, "The C++ module failed to load.\n");
			// The increment sits in a finally block because the runtime does not interrupt a
			// finally with a thread abort, so the count and the flag change together.
			global::System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
			try
			{
			}
			finally
			{
				Interlocked.Increment(ref domainCount);
				incremented = true;
			}
			// aeh runs the start-up steps; the text held in the string root at the moment of
			// failure is what gets reported.
			aeh(self);
		}
		catch (Exception finallyException)
		{
			if (incremented)
			{
				LanguageSupportCleanup(self, finallyException);
			}
			ThrowModuleLoadException(GetStringRoot((StringRoot*)self), finallyException);
		}
		catch
		{
			if (incremented)
			{
				LanguageSupportCleanup(self, null);
			}
			ThrowModuleLoadException(GetStringRoot((StringRoot*)self), null);
		}
	}

	internal unsafe static LanguageSupport* ConstructLanguageSupport(LanguageSupport* self)
	{
		InitStringRoot((StringRoot*)self);
		return self;
	}

	internal unsafe static void DestroyLanguageSupport(LanguageSupport* self)
	{
		FreeStringRoot((StringRoot*)self);
	}

	/// <summary>
	/// Returns the GCHandle boxed as a ValueType, or null when lockHandle is null.
	/// </summary>
	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static ValueType GetLockHandle()
	{
		if (lockHandle != null)
		{
			IntPtr intPtr = new IntPtr(lockHandle);
			return (ValueType)GCHandle.FromIntPtr(intPtr);
		}
		return null;
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsLockInitialized()
	{
		return GetLockObject() != null;
	}

	/// <summary>
	/// The first call creates the lock object, zeroes the handle field, stores the object through
	/// SetLockObject and resets the count to 0. Every call, the first included, then adds one
	/// reference, so two InitializeLock calls need two ReleaseLock calls.
	/// </summary>
	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static void InitializeLock()
	{
		if (!IsLockInitialized())
		{
			object obj = new object();
			lockHandle = (void*)0;
			SetLockObject(obj);
			lockRefCount = 0;
		}
		lockRefCount++;
	}

	/// <summary>
	/// Enter and exit take or release the monitor only when the lock exists, and report whether
	/// they did, so a caller can match each exit to a successful enter.
	/// </summary>
	[global::System.Diagnostics.DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool EnterLock()
	{
		bool result = false;
		if (IsLockInitialized())
		{
			Monitor.Enter(GetLockObject());
			result = true;
		}
		return result;
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool ExitLock()
	{
		bool result = false;
		if (IsLockInitialized())
		{
			Monitor.Exit(GetLockObject());
			result = true;
		}
		return result;
	}

	[global::System.Diagnostics.DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool InitializeLockAndCheck()
	{
		InitializeLock();
		return IsLockInitialized();
	}

	/// <summary>
	/// When the last reference is dropped, FreeLockHandle runs. Calls must balance InitializeLock.
	/// </summary>
	[global::System.Diagnostics.DebuggerStepThrough]
	internal static void ReleaseLock()
	{
		lockRefCount--;
		if (lockRefCount == 0)
		{
			FreeLockHandle();
		}
	}

	/// <summary>
	/// 128 bytes hold 32 four-byte function pointers, which is the initial capacity
	/// stored in __exit_list_size. The begin pointer is stored encoded, and begin equals end because
	/// the list starts empty.
	/// </summary>
	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static int _initatexit_m()
	{
		int result = 0;
		if (InitializeLockAndCheck())
		{
			// AllocHGlobal throws rather than returning null when memory runs out, so no null test
			// follows.
			IntPtr intPtr = Marshal.AllocHGlobal(128);
			__onexitbegin_m = (delegate*<void>*)_encode_pointer(intPtr.ToPointer());
			__onexitend_m = __onexitbegin_m;
			__exit_list_size = 32u;
			result = 1;
		}
		return result;
	}

	/// <summary>
	/// Builds the per-domain exit list the same way _initatexit_m builds its list, using the fields
	/// declared at the top of this class.
	/// </summary>
	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static int _initatexit_app_domain()
	{
		if (InitializeLockAndCheck())
		{
			IntPtr intPtr = Marshal.AllocHGlobal(128);
			__onexitbegin_app_domain = (delegate*<void>*)_encode_pointer(intPtr.ToPointer());
			__onexitend_app_domain = __onexitbegin_app_domain;
			__exit_list_size_app_domain = 32u;
		}
		return 1;
	}

	/// <summary>
	/// ThisModule serves only to reach the module that contains this code.
	/// </summary>
	[global::System.Diagnostics.DebuggerStepThrough]
	internal static ModuleHandle GetThisModuleHandle()
	{
		return typeof(ThisModule).Module.ModuleHandle;
	}

	/// <summary>
	/// Treats the pointer's numeric value as a metadata method token, resolves it in this module,
	/// and returns the entry point the runtime gives for that method. A token of 0x06000012 names
	/// row 18 of the method definition table.
	/// </summary>
	[global::System.Diagnostics.DebuggerStepThrough]
	internal unsafe static delegate*<void*> ResolveMethodToken(delegate*<void*> methodToken)
	{
		ModuleHandle moduleHandle = GetThisModuleHandle();
		RuntimeMethodHandle runtimeMethodHandle = moduleHandle.ResolveMethodHandle((int)(nuint)methodToken);
		IntPtr functionPointer = runtimeMethodHandle.GetFunctionPointer();
		return (delegate*<void*>)functionPointer.ToPointer();
	}
}
