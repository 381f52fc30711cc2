// Native types of the host image that Module1 names. The managed code only passes pointers to
// them or reads them by byte offset, so each is declared opaque.
internal struct HWND__ { }
/// <summary>
/// Handle types stay empty because code holds them only as pointers to pass back to Win32 calls, as
/// CServWindow does with m_hWnd.
/// </summary>
internal struct HMENU__ { }
internal struct HICON__ { }
internal struct HINSTANCE__ { }
internal struct HKEY__ { }
internal struct HRSRC__ { }
internal struct HHOOK__ { }
internal struct HWINSTA__ { }
/// <summary>
/// Install and Uninstall pass these handles from OpenSCManagerA and OpenServiceA straight into the
/// later calls and CloseServiceHandle.
/// </summary>
internal struct SC_HANDLE__ { }
internal struct SERVICE_STATUS_HANDLE__ { }
/// <summary>
/// Handler passes the block address at offset 1652 as this pointer, so the status bytes live inside
/// the module block.
/// </summary>
internal struct _SERVICE_STATUS { }
/// <summary>
/// Main builds the table from four raw pointers and casts it, so the size of this struct is never
/// used.
/// </summary>
internal struct _SERVICE_TABLE_ENTRYA { }
internal struct _GUID { }
internal struct IUnknown { }
internal struct ITypeLib { }
internal struct IStream { }
internal struct IRegistrar { }
/// <summary>
/// In C# an empty struct has a sizeof of 1, which is why ServiceMain stackallocs the 28 bytes of
/// MSG itself.
/// </summary>
internal struct tagMSG { }
internal struct tagRECT { }
internal struct tagWNDCLASSEXA { }
internal struct tagSOLE_AUTHENTICATION_SERVICE { }
internal struct _RTL_CRITICAL_SECTION { }
internal struct _SYSTEMTIME { }
internal struct _FILETIME { }
internal struct _SYSTEM_INFO { }
internal struct _SECURITY_ATTRIBUTES { }
internal struct _OSVERSIONINFOA { }
internal struct _EXPLICIT_ACCESS_A { }
internal struct _EXCEPTION_POINTERS { }
internal struct _ACL { }
internal struct _s__ThrowInfo { }
/// <summary>
/// These roots live at fixed offsets inside the module block, and Module1's Init, Set and Get calls
/// take pointers into it.
/// </summary>
internal struct EasyServiceRoot { }
internal struct ServiceCtlRoot { }
internal struct WaitClassRoot { }
internal struct SimulatorRoot { }
internal struct ClientListRoot { }
internal struct DispatchImpl { }
internal struct ServiceClientRoot { }
internal struct ObjectRoot { }
internal struct StringRoot { }
/// <summary>
/// Used only as the pointer type of _Module; its contents are reached by byte offsets such as 68
/// for the name and 1660 for the accepted controls.
/// </summary>
internal struct CServiceModule { }
internal struct ClientMonitor { }
internal struct CryptClass { }
internal struct ResourceBlob { }
internal struct SimpleList { }
internal struct CRunningService { }
internal struct CComMyThreadAllocator { }
internal struct LanguageSupport { }
internal class ThisModule { }
internal class Progress { internal enum State { } }
/// <summary>
/// uninitialized equals 0, so Module1.__native_startup_state begins in that state.
/// </summary>
internal enum __enative_startup_state { uninitialized }

namespace ATL
{
    /// <summary>
    /// ATL types that the externs in Module1 take only as pointers.
    /// </summary>
    internal struct CAtlModule { }
    internal struct CComApartment { }
    internal struct CComAutoDeleteCriticalSection { }
    internal struct CComBSTR { }
    internal struct CComCriticalSection { }
    internal struct CComModule { }
    internal struct CComSafeDeleteCriticalSection { }
    internal struct CComTypeInfoHolder { internal struct stringdispid { } }
    internal struct CDynamicStdCallThunk { }
    internal struct CRegKey { }
    internal struct CSecurityDescriptor { }
    internal struct CWindow { }
    internal struct CWndProcThunk { }
    internal struct _ATL_CATMAP_ENTRY { }
    internal struct _ATL_COM_MODULE70 { }
    internal struct _ATL_INTMAP_ENTRY { }
    internal struct _ATL_MODULE70 { }
    internal struct _ATL_OBJMAP_ENTRY30 { }
    internal struct _ATL_REGMAP_ENTRY { }
    internal struct _ATL_SAFE_ALLOCA_IMPL { internal struct CAtlSafeAllocBufferManager { internal struct CAtlSafeAllocBufferNode { } } }
    internal struct _ATL_WIN_MODULE70 { }
    internal struct _AtlCreateWndData { }
    internal struct _stdcallthunk { }
    internal struct CWindowImpl { }
    internal struct CComPtrBase { }
    internal struct an { }
    internal struct CComObject { }
    internal struct CComObjectRootEx { }
    internal struct az { }
    internal struct CComCritSecLock { }
    internal struct CWindowImplBaseT { }
    internal struct cl { }
    internal struct cp { }
    internal struct CComPtr { }
    internal struct CComQIPtr { }
    internal struct CSimpleArray { }
    internal struct CAtlModuleT { }
    internal struct de { }
    internal struct df { }
    internal struct CWindowImplRoot { }
}
