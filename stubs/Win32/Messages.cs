// Stand-in for the Windows message queues, windows and timers that the service thread uses:
// every thread id has its own queue, a window belongs to the thread that created it and gets its
// messages through DispatchMessageA, and a timer posts WM_TIMER to that thread, one at a time as
// Windows does. COM and device notification registration are plain stand-ins: there is no COM and
// there are no devices here.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;

internal partial class Module1
{
	const uint WM_TIMER = 0x113;

	class WindowTimer
	{
		public Timer Timer;
		public uint Owner;
		public int Pending;
	}

	static readonly Dictionary<uint, BlockingCollection<int[]>> s_Queues = new Dictionary<uint, BlockingCollection<int[]>>();
	static readonly Dictionary<int, CServWindow> s_Windows = new Dictionary<int, CServWindow>();
	static readonly Dictionary<int, uint> s_WindowThreads = new Dictionary<int, uint>();
	static readonly Dictionary<long, WindowTimer> s_Timers = new Dictionary<long, WindowTimer>();
	static int s_LastHandle;

	static BlockingCollection<int[]> QueueOf(uint threadId)
	{
		lock (s_Queues)
		{
			BlockingCollection<int[]> queue;
			if (!s_Queues.TryGetValue(threadId, out queue))
			{
				s_Queues[threadId] = queue = new BlockingCollection<int[]>();
			}
			return queue;
		}
	}

	public static uint GetCurrentThreadId()
	{
		return (uint) Thread.CurrentThread.ManagedThreadId;
	}

	public static int PostThreadMessageA(uint p0, uint p1, uint p2, int p3)
	{
		QueueOf(p0).Add(new int[] { 0, (int) p1, (int) p2, p3 });
		return 1;
	}

	/// <summary>
	/// Fills hwnd, message, wParam and lParam as four ints; returns 0 for WM_QUIT.
	/// </summary>
	public static unsafe int GetMessageA(tagMSG* p0, HWND__* p1, uint p2, uint p3)
	{
		int[] message = QueueOf(GetCurrentThreadId()).Take();
		Marshal.Copy(message, 0, new IntPtr(p0), 4);
		return message[1] == 18 ? 0 : 1;
	}

	public static unsafe int DispatchMessageA(tagMSG* p0)
	{
		int* message = (int*) p0;
		CServWindow window;
		lock (s_Windows)
		{
			if (!s_Windows.TryGetValue(message[0], out window))
			{
				return 0;
			}
			WindowTimer timer;
			if (message[1] == WM_TIMER && s_Timers.TryGetValue(((long) message[0] << 32) | (uint) message[2], out timer))
			{
				timer.Pending = 0;
			}
		}
		return window.WindowProc((uint) message[1], (uint) message[2], message[3]);
	}

	/// <summary>
	/// Makes a window for the object whose GCHandle comes as the creation parameter, owned by the
	/// calling thread.
	/// </summary>
	public static unsafe HWND__* CreateWindowExA(uint p0, sbyte* p1, sbyte* p2, uint p3, int p4, int p5, int p6, int p7, HWND__* p8, HMENU__* p9, HINSTANCE__* p10, void* p11)
	{
		GCHandle creator = GCHandle.FromIntPtr(new IntPtr(p11));
		lock (s_Windows)
		{
			int handle = Interlocked.Increment(ref s_LastHandle);
			s_Windows[handle] = (CServWindow) creator.Target;
			s_WindowThreads[handle] = GetCurrentThreadId();
			creator.Free();
			return (HWND__*) handle;
		}
	}

	public static unsafe uint SetTimer(HWND__* p0, uint p1, uint p2, int p3)
	{
		long key = ((long) p0 << 32) | p1;
		KillTimer(p0, p1);
		lock (s_Windows)
		{
			WindowTimer timer = new WindowTimer();
			timer.Owner = s_WindowThreads[(int) p0];
			int window = (int) p0;
			timer.Timer = new Timer(delegate
			{
				if (Interlocked.Exchange(ref timer.Pending, 1) == 0)
				{
					QueueOf(timer.Owner).Add(new int[] { window, (int) WM_TIMER, (int) p1, 0 });
				}
			}, null, p2, p2);
			s_Timers[key] = timer;
		}
		return p1;
	}

	public static unsafe int KillTimer(HWND__* p0, uint p1)
	{
		lock (s_Windows)
		{
			long key = ((long) p0 << 32) | p1;
			WindowTimer timer;
			if (!s_Timers.TryGetValue(key, out timer))
			{
				return 0;
			}
			timer.Timer.Dispose();
			s_Timers.Remove(key);
			return 1;
		}
	}

	public static unsafe int CoInitialize(void* p0)
	{
		return 0;
	}

	public static void CoUninitialize()
	{
	}

	static readonly List<int> s_DeviceNotifications = new List<int>();

	public static unsafe void* RegisterDeviceNotificationA(HWND__* p0, void* p1, uint p2)
	{
		lock (s_DeviceNotifications)
		{
			int handle = Interlocked.Increment(ref s_LastHandle);
			s_DeviceNotifications.Add(handle);
			return (void*) handle;
		}
	}

	public static unsafe int UnregisterDeviceNotification(void* p0)
	{
		lock (s_DeviceNotifications)
		{
			return s_DeviceNotifications.Remove((int) p0) ? 1 : 0;
		}
	}
}
