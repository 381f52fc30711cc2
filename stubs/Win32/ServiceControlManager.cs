// Stand-in for the Windows service control manager. An installed service is a file
// <name>.service of "key=value" lines holding what CreateServiceA was given, in the folder named by
// the environment setting SERVICETOOLKIT_SERVICES (by default ServiceToolkit/Services under the
// temp folder). The dispatcher runs each service's main routine on its own thread in this process,
// prints every state the service reports, turns Ctrl+C into a stop control and returns when the
// service reports Stopped.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;

internal partial class Module1
{
	const uint ERROR_SERVICE_DOES_NOT_EXIST = 1060, ERROR_FAILED_SERVICE_CONTROLLER_CONNECT = 1063, ERROR_SERVICE_EXISTS = 1073;

	static readonly Dictionary<int, string> s_ServiceHandles = new Dictionary<int, string>();
	static int s_LastServiceHandle;
	static unsafe delegate*<uint, uint, void*, void*, uint> s_ControlHandler;
	static readonly ManualResetEvent s_ServiceStopped = new ManualResetEvent(false);

	internal static string ServiceFile(string name)
	{
		return Path.Combine(StandInFolder("SERVICETOOLKIT_SERVICES", "Services"), name + ".service");
	}

	static unsafe SC_HANDLE__* ServiceHandle(string name)
	{
		lock (s_ServiceHandles)
		{
			int handle = ++s_LastServiceHandle;
			s_ServiceHandles[handle] = name;
			return (SC_HANDLE__*) handle;
		}
	}

	static unsafe string Ansi(sbyte* p)
	{
		return Marshal.PtrToStringAnsi(new IntPtr(p));
	}

	public static unsafe SC_HANDLE__* OpenSCManagerA(sbyte* p0, sbyte* p1, uint p2)
	{
		return ServiceHandle(null);
	}

	public static unsafe SC_HANDLE__* OpenServiceA(SC_HANDLE__* p0, sbyte* p1, uint p2)
	{
		if (!File.Exists(ServiceFile(Ansi(p1))))
		{
			s_LastError = ERROR_SERVICE_DOES_NOT_EXIST;
			return null;
		}
		return ServiceHandle(Ansi(p1));
	}

	/// <summary>
	/// The dependencies come as a block of NUL-ended names closed by a second NUL; the file keeps
	/// them separated by ';'.
	/// </summary>
	public static unsafe SC_HANDLE__* CreateServiceA(SC_HANDLE__* p0, sbyte* p1, sbyte* p2, uint p3, uint p4, uint p5, uint p6, sbyte* p7, sbyte* p8, uint* p9, sbyte* p10, sbyte* p11, sbyte* p12)
	{
		string file = ServiceFile(Ansi(p1));
		if (File.Exists(file))
		{
			s_LastError = ERROR_SERVICE_EXISTS;
			return null;
		}
		List<string> dependencies = new List<string>();
		for (sbyte* name = p10; name != null && *name != 0; name += lstrlenA(name) + 1)
		{
			dependencies.Add(Ansi(name));
		}
		File.WriteAllLines(file, new string[] {
			"DisplayName=" + Ansi(p2), "DesiredAccess=" + p3, "ServiceType=" + p4, "StartType=" + p5,
			"ErrorControl=" + p6, "BinaryPathName=" + Ansi(p7), "LoadOrderGroup=" + Ansi(p8),
			"Dependencies=" + string.Join(";", dependencies.ToArray()), "ServiceStartName=" + Ansi(p11),
			"Password=" + Ansi(p12) });
		return ServiceHandle(Ansi(p1));
	}

	public static unsafe int DeleteService(SC_HANDLE__* p0)
	{
		lock (s_ServiceHandles)
		{
			File.Delete(ServiceFile(s_ServiceHandles[(int) p0]));
		}
		return 1;
	}

	public static unsafe int CloseServiceHandle(SC_HANDLE__* p0)
	{
		lock (s_ServiceHandles)
		{
			return s_ServiceHandles.Remove((int) p0) ? 1 : 0;
		}
	}

	/// <summary>
	/// The table holds pairs of pointers, service name and main routine, closed by a null pair.
	/// </summary>
	public static unsafe int StartServiceCtrlDispatcherA(_SERVICE_TABLE_ENTRYA* p0)
	{
		void** table = (void**) p0;
		for (void** entry = table; entry[0] != null; entry += 2)
		{
			if (!File.Exists(ServiceFile(Ansi((sbyte*) entry[0]))))
			{
				s_LastError = ERROR_FAILED_SERVICE_CONTROLLER_CONNECT;
				return 0;
			}
		}
		s_ServiceStopped.Reset();
		Console.CancelKeyPress += delegate(object sender, ConsoleCancelEventArgs e)
		{
			e.Cancel = true;
			s_ControlHandler(1u, 0u, null, null);
		};
		for (void** entry = table; entry[0] != null; entry += 2)
		{
			long name = (long) entry[0];
			long main = (long) entry[1];
			new Thread(delegate()
			{
				sbyte* argv = (sbyte*) name;
				((delegate*<uint, sbyte**, void>) main)(1u, &argv);
			}).Start();
		}
		s_ServiceStopped.WaitOne();
		return 1;
	}

	public static unsafe SERVICE_STATUS_HANDLE__* RegisterServiceCtrlHandlerExA(sbyte* p0, delegate*<uint, uint, void*, void*, uint> p1, void* p2)
	{
		s_ControlHandler = p1;
		return (SERVICE_STATUS_HANDLE__*) ServiceHandle(Ansi(p0));
	}

	/// <summary>
	/// Reads the state from the SERVICE_STATUS block (type, state, controls accepted, ...).
	/// </summary>
	public static unsafe int SetServiceStatus(SERVICE_STATUS_HANDLE__* p0, _SERVICE_STATUS* p1)
	{
		int state = ((int*) p1)[1];
		lock (s_ServiceHandles)
		{
			Console.WriteLine(s_ServiceHandles[(int) p0] + ": " + StateNames[state]);
		}
		if (state == 1)
		{
			s_ServiceStopped.Set();
		}
		return 1;
	}
}
