using System.Runtime.InteropServices;

/// <summary>
/// The service thread's hidden window: its WM_TIMER messages become the service's OnTimer calls.
/// </summary>
internal unsafe class CServWindow
{
	public HWND__* m_hWnd;

	public CServWindow()
	{
		m_hWnd = Module1.CreateWindowExA(0u, null, null, 0u, 0, 0, 0, 0, null, null, null, (void*)GCHandle.ToIntPtr(GCHandle.Alloc(this)));
	}

	public int WindowProc(uint uMsg, uint wParam, int lParam)
	{
		if (uMsg == 0x113u)
		{
			Module1.ServiceObject.OnTimer(Module1.ServiceCtl);
		}
		return 0;
	}
}
