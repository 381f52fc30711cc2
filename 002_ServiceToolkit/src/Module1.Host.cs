/*
 * Hosts a .NET service assembly either as a Windows service or in a simulator window. Main
 * rebuilds and parses the command line, loads the assembly, fills the module block through
 * InitModule, and then installs, uninstalls, hands ServiceMain to the service control manager, or
 * runs ServiceMain under RunSimulator. ServiceMain drives OnStart and the service thread's message
 * loop. Handler turns each control into state reports, a call on the service object and a
 * broadcast, and it sends stop and shutdown on to a new thread. All state lives in the native
 * block at _Module and is read by byte offsets, so InitModule must run before any of those
 * members.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Services;
using System.Threading;
using System.Windows.Forms;
using Ralnorix.ServiceToolkit;

// The host's start and the service's life cycle: the module block, the service main routine
// (ServiceMain), the control handler (Handler) and the stop work (PerformStop).
internal partial class Module1
{
	/// <summary>
	/// Indexed by service state value, from 1 (Stopped) to 7 (Paused), the same values that
	/// SetServiceState receives; slot 0 is blank because no state uses 0.
	/// </summary>
	internal static readonly string[] StateNames = { "", "Stopped", "Start Pending", "Stop Pending", "Running", "Continue Pending", "Pause Pending", "Paused" };

	/// <summary>
	/// Set by ServiceMain on the service thread and cleared when it ends; while it is null,
	/// CServiceCtl.RegisterDeviceNotification passes a null window.
	/// </summary>
	internal static CServWindow m_pCServWindow;

	// The control that started the stop work: 1 stop, 5 shutdown.
	internal static uint m_StopControl;

	// Wait hints of the pending states, from IlanviLorConfig.DefaultTimes.
	internal static int m_StartTime = 30000, m_StopTime = 30000, m_PauseTime = 30000, m_ContinueTime = 30000;

	/// <summary>
	/// These roots sit at fixed offsets in the module block, so none of them can be read before
	/// InitModule has filled it.
	/// </summary>
	internal static unsafe ArrayList m_MessageSources => GetClientListRoot((ClientListRoot*)((long)_Module + 1772L));

	internal static unsafe IlanviLorice ServiceObject => GetEasyServiceRoot((EasyServiceRoot*)((long)_Module + 1700L));

	internal static unsafe CServiceCtl ServiceCtl => GetServiceCtlRoot((ServiceCtlRoot*)((long)_Module + 1696L));

	/// <summary>
	/// The ANSI name that InitModule copies to offset 68; that same address is passed to the
	/// service manager calls as the service name.
	/// </summary>
	internal static unsafe string ServiceName => Marshal.PtrToStringAnsi(new IntPtr((long)_Module + 68L));

	/// <summary>
	/// Bits of the accepted ServiceControls; Handler reads the same offset, 1660, directly to gate
	/// each control.
	/// </summary>
	internal static unsafe int m_Controls
	{
		get { return *(int*)((long)_Module + 1660L); }
		set { *(int*)((long)_Module + 1660L) = value; }
	}

	internal static unsafe int GetServiceMode()
	{
		return *(int*)((long)_Module + 1656L);
	}

	/// <summary>
	/// In a pending state the new wait hint goes out with a checkpoint; otherwise the status is
	/// reported again as it stands, with the controls accepted.
	/// </summary>
	internal static unsafe void set_TransitionTime(CServiceModule* self, uint waithint)
	{
		// A hint of 0 while Running reports Running (4) again; a hint of 5000 during Stop Pending
		// sends a checkpoint that asks for 5000 ms more.
		if (waithint == 0)
		{
			SetServiceState(self, (uint)GetServiceMode());
		}
		else
		{
			SendCheckpoint(self, waithint);
		}
	}

	internal static void TraceInfo(string message, int level)
	{
		// Format "s" gives a sortable local timestamp, which is followed by the level in brackets
		// and then the message.
		Trace.WriteLine(DateTime.Now.ToString("s") + " [" + level + "] " + message);
	}

	/// <summary>
	/// Turns "a;b" or "a,b" into the block CreateServiceA takes: each name ended by NUL, and one
	/// more NUL at the end. Null when there are no names.
	/// </summary>
	internal static unsafe sbyte* GetDependencyString(string text)
	{
		// Both separators count, blanks are trimmed and empty entries dropped, so "Tcpip;
		// ,Dnscache" gives two names, while null or "" gives none.
		string[] names = (text ?? "").Split(';', ',').Select(n => n.Trim()).Where(n => n.Length > 0).ToArray();
		if (names.Length == 0)
		{
			return null;
		}
		// For those two names the block is "Tcpip\0Dnscache\0\0", 16 chars; the double NUL ends
		// the list.
		string block = string.Join("\0", names) + "\0\0";
		sbyte* ptr = (sbyte*)@new((uint)block.Length);
		for (int i = 0; i < block.Length; i++)
		{
			// Each char is narrowed to one byte, so only its low byte is kept.
			ptr[i] = (sbyte)block[i];
		}
		return ptr;
	}

	internal static unsafe void NotifyService(CServiceModule* self, uint dwOpcode, uint dwEventType, int lpEventData, int lpContext)
	{
		Handler(self, dwOpcode, dwEventType, (void*)lpEventData, (void*)lpContext);
	}

	/// <summary>
	/// Allocates and fills the module block for a service object and its optional configuration
	/// object.
	/// </summary>
	internal static unsafe void InitModule(string name, IlanviLorice service, IlanviLorConfig config)
	{
		_Module = (CServiceModule*)@new(1800u);
		sbyte* ansiName = GetFromBSTR(name);
		lstrcpyA((sbyte*)((long)_Module + 68L), ansiName);
		// The ANSI copy is freed once lstrcpyA has placed it in the block.
		delete(ansiName);
		*(int*)((long)_Module + 1620L) = 3;
		SetServiceCtlRoot(InitServiceCtlRoot((ServiceCtlRoot*)((long)_Module + 1696L)), new CServiceCtl());
		SetEasyServiceRoot(InitEasyServiceRoot((EasyServiceRoot*)((long)_Module + 1700L)), service);
		SetObjectRoot(InitObjectRoot((ObjectRoot*)((long)_Module + 1704L)), config);
		InitSimulatorRoot((SimulatorRoot*)((long)_Module + 1760L));
		SetClientListRoot(InitClientListRoot((ClientListRoot*)((long)_Module + 1772L)), ArrayList.Synchronized(new ArrayList()));
		// Without a configuration object only stop is accepted, so Handler answers every gated
		// control with 120.
		m_Controls = (int)(config == null ? ServiceControls.svcStop : config.ControlsAccepted());
		if (config != null)
		{
			// The four values go by ref, so the configuration can replace any of the 30000 ms
			// defaults and leave the others as they are.
			config.DefaultTimes(ref m_StartTime, ref m_StopTime, ref m_PauseTime, ref m_ContinueTime);
		}
	}

	/// <summary>
	/// The service main routine: runs the service from Start Pending to Running, pumps the
	/// service thread's messages until WM_QUIT, then ends in Stopped.
	/// </summary>
	internal static unsafe void ServiceMain(CServiceModule* self, uint dwArgc, sbyte** lpszArgv)
	{
		string parameters = null;
		// argv[0] is the service name, so only entries from 1 on are joined, with single spaces;
		// if there are none, parameters stays null.
		for (uint i = 1; i < dwArgc; i++)
		{
			parameters = (parameters == null ? "" : parameters + " ") + Marshal.PtrToStringAnsi(new IntPtr(lpszArgv[i]));
		}
		StartupParams = GetFromBSTR(parameters);
		*(int*)((long)self + 1680L) = (int)GetCurrentThreadId();
		// A control handler is registered only when the -service flag at 1684 is set; under the
		// simulator the status handle at 1648 is never filled here.
		if (*(int*)((long)self + 1684L) != 0)
		{
			*(int*)((long)self + 1648L) = (int)RegisterServiceCtrlHandlerExA((sbyte*)((long)self + 68L), &HandlerExThunk, null);
		}
		// Start Pending goes out with the start hint before OnStart, so the wait covers OnStart's
		// run.
		SetServiceState(self, 2u, (uint)m_StartTime);
		// Because the window is created on this thread, its timer messages land in this thread's
		// queue, which the loop below drains.
		m_pCServWindow = new CServWindow();
		CServiceCtl ctl = ServiceCtl;
		int rc = ServiceObject.OnStart(ctl);
		// A nonzero rc skips Running and the loop, and it becomes the exit code that Main returns.
		if (rc == 0)
		{
			SetServiceState(self, 4u);
			BroadcastServiceMessage(self, new SCMessage(SCMessageType.Start));
			ctl.SetTimerValue(-1);
			// 28 bytes is the size of MSG on 32-bit Windows; tagMSG is declared empty, so sizeof
			// cannot supply the size.
			byte* msg = stackalloc byte[28];
			// GetMessageA returns 0 on WM_QUIT and -1 on error, and either one ends the loop.
			while (GetMessageA((tagMSG*)msg, null, 0u, 0u) > 0)
			{
				DispatchMessageA((tagMSG*)msg);
			}
			ClientTracker.StopClients();
		}
		else
		{
			*(int*)((long)self + 1664L) = rc;
		}
		((IDisposable)ctl).Dispose();
		m_pCServWindow = null;
		// Both paths dispose the control object and drop the window before the final Stopped
		// report.
		SetServiceState(self, 1u);
	}

	/// <summary>
	/// The control handler. A control the service does not accept changes nothing and returns
	/// ERROR_CALL_NOT_IMPLEMENTED.
	/// </summary>
	internal static unsafe uint Handler(CServiceModule* self, uint dwOpcode, uint dwEventType, void* lpEventData, void* lpContext)
	{
		IlanviLorice service = ServiceObject;
		CServiceCtl ctl = ServiceCtl;
		int accepted = *(int*)((long)self + 1660L);
		int eventType = (int)dwEventType;
		int eventData = (int)lpEventData;
		switch (dwOpcode)
		{
		case 1u:
		case 5u:
			// Stop needs svcStop and shutdown needs svcShutdown; 120 is
			// ERROR_CALL_NOT_IMPLEMENTED.
			if ((accepted & (int)(dwOpcode == 1u ? ServiceControls.svcStop : ServiceControls.svcShutdown)) == 0)
			{
				return 120u;
			}
			// PerformStop reads this later to choose between OnShutdown and OnStop.
			m_StopControl = dwOpcode;
			SetServiceState(self, 3u, (uint)m_StopTime);
			uint mainThread = (uint)(*(int*)((long)self + 1680L));
			// The stop work runs on a new thread, so Handler returns right after reporting Stop
			// Pending; the thread id is read into a local first so the lambda captures only that
			// value.
			new Thread(() => HandlerThreadFunc((void*)mainThread)).Start();
			break;
		case 2u:
			if ((accepted & (int)ServiceControls.svcPauseAndContinue) == 0)
			{
				return 120u;
			}
			// Each pending state goes out with its hint before the service call, and the final
			// state goes out after the call returns, so a slow OnPause or OnContinue stays inside
			// the hint.
			SetServiceState(self, 6u, (uint)m_PauseTime);
			service.OnPause(ctl);
			SetServiceState(self, 7u);
			BroadcastServiceMessage(self, new SCMessage(SCMessageType.Pause));
			break;
		case 3u:
			if ((accepted & (int)ServiceControls.svcPauseAndContinue) == 0)
			{
				return 120u;
			}
			SetServiceState(self, 5u, (uint)m_ContinueTime);
			service.OnContinue(ctl);
			SetServiceState(self, 4u);
			BroadcastServiceMessage(self, new SCMessage(SCMessageType.Continue));
			break;
		case 4u:
			// Interrogate (4) re-sends the stored status only under the service manager; in the
			// simulator it just returns 0.
			if (*(int*)((long)self + 1684L) != 0)
			{
				SetServiceStatus((SERVICE_STATUS_HANDLE__*)(*(int*)((long)self + 1648L)), (_SERVICE_STATUS*)((long)self + 1652L));
			}
			break;
		case 6u:
			if ((accepted & (int)ServiceControls.svcParamChange) == 0)
			{
				return 120u;
			}
			service.OnParamChange(ctl);
			BroadcastServiceMessage(self, new SCMessage(SCMessageType.ParamChange));
			break;
		// Device events (11) are passed on whatever the accepted controls are.
		case 11u:
			service.OnDeviceEvent(ctl, eventType, eventData);
			BroadcastServiceMessage(self, new SCMessage(SCMessageType.DeviceEvent, eventType, eventData));
			break;
		case 12u:
			if ((accepted & (int)ServiceControls.svcHardwareProfile) == 0)
			{
				return 120u;
			}
			service.OnHardwareProfileChange(ctl, eventType, eventData);
			BroadcastServiceMessage(self, new SCMessage(SCMessageType.HardwareProfileChange, eventType, eventData));
			break;
		case 13u:
			if ((accepted & (int)ServiceControls.svcPowerEvent) == 0)
			{
				return 120u;
			}
			service.OnPowerRequest(ctl, eventType, eventData);
			BroadcastServiceMessage(self, new SCMessage(SCMessageType.PowerRequest, eventType, eventData));
			break;
		case 14u:
			// Session change (14) is acted on only for event type 6, logoff, and only when the
			// service implements IlanviLorice2; no broadcast follows.
			if (eventType != 6 || !(service is IlanviLorice2))
			{
				return 120u;
			}
			((IlanviLorice2)service).OnLogout(ctl);
			break;
		default:
			// 128 to 255 is the user-defined range; any other unlisted code returns 120.
			if (dwOpcode < 128u || dwOpcode > 255u)
			{
				return 120u;
			}
			service.OnUserControlCode(ctl, (short)dwOpcode);
			BroadcastServiceMessage(self, new SCMessage(SCMessageType.UserControl, (int)dwOpcode, 0));
			break;
		}
		return 0u;
	}

	/// <summary>
	/// The stop work that HandlerThreadFunc runs: OnShutdown for a shutdown, OnStop otherwise.
	/// </summary>
	internal static unsafe void PerformStop(CServiceModule* self)
	{
		// 5 is shutdown as Handler stores it; any other value, including stop (1), runs OnStop.
		if (m_StopControl == 5u)
		{
			bool stopPending = false;
			ServiceObject.OnShutdown(ServiceCtl, ref stopPending);
			BroadcastServiceMessage(self, new SCMessage(SCMessageType.Shutdown));
		}
		else
		{
			ServiceObject.OnStop(ServiceCtl);
			BroadcastServiceMessage(self, new SCMessage(SCMessageType.Stop));
		}
	}

	static unsafe string ParsedValue(sbyte* parsed, int counter)
	{
		sbyte* value = GetParsedCommandValue(parsed, counter);
		return value == null ? null : Marshal.PtrToStringAnsi(new IntPtr(value));
	}

	/// <summary>
	/// ServiceToolkit.exe &lt;service assembly&gt; [-install | -uninstall | -service] [parameters]
	/// </summary>
	[STAThread]
	internal static unsafe int Main(string[] args)
	{
		if (args.Length == 0)
		{
			Console.Error.WriteLine("usage: ServiceToolkit.exe <service assembly> [-install | -uninstall | -service] [parameters]");
			return 1;
		}
		int count;
		// Arguments are joined back into one line, and any argument holding a space or tab is
		// quoted, so that "C:\My Svc\svc.dll" and -install parse back as two tokens.
		sbyte* parsed = GetParsedCommands(GetFromBSTR(string.Join(" ", args.Select(a => a.IndexOfAny(new[] { ' ', '\t' }) < 0 ? a : "\"" + a + "\""))), &count);
		string assemblyPath = Path.GetFullPath(ParsedValue(parsed, 0));
		Assembly assembly = Assembly.LoadFrom(assemblyPath);
		// The first exported concrete IlanviLorice class becomes the service object (First throws
		// if there is none); a configuration class is optional, and the assembly name becomes the
		// service name.
		Type[] types = assembly.GetExportedTypes().Where(t => t.IsClass && !t.IsAbstract).ToArray();
		Type configType = types.FirstOrDefault(t => typeof(IlanviLorConfig).IsAssignableFrom(t));
		InitModule(assembly.GetName().Name, (IlanviLorice)Activator.CreateInstance(types.First(t => typeof(IlanviLorice).IsAssignableFrom(t))), configType == null ? null : (IlanviLorConfig)Activator.CreateInstance(configType));

		string command = null;
		int first = 1;
		sbyte* option = GetParsedCommandValue(parsed, 1);
		sbyte* tokens = GetFromBSTR("-/");
		// Anything else, such as an absolute path, is the first startup parameter.
		if (option != null && FindOneOf(option, tokens) == option + 1)
		{
			command = Marshal.PtrToStringAnsi(new IntPtr(option + 1)).ToLowerInvariant();
			// Only install, uninstall and service count as commands, in any letter case; a token
			// such as -x stays a parameter, and first remains 1.
			if (command != "install" && command != "uninstall" && command != "service")
			{
				command = null;
			}
			else
			{
				first = 2;
			}
		}
		string parameters = null;
		// Leftover tokens are joined with single spaces; if there are none, parameters stays null
		// and Install appends nothing.
		for (int i = first; i < count; i++)
		{
			parameters = (parameters == null ? "" : parameters + " ") + ParsedValue(parsed, i);
		}
		switch (command)
		{
		case null:
			break;
		case "install":
			return Install(_Module, assemblyPath, parameters);
		case "uninstall":
			return Uninstall(_Module);
		case "service":
			// Stores the parameters and sets the flag at 1684 that ServiceMain and Handler test.
			m_Param = GetFromBSTR(parameters);
			*(int*)((long)_Module + 1684L) = 1;
			break;
		}

		StartRemoting();
		if (command == "service")
		{
			// The four pointers form two entries, name and main routine, followed by the all-null
			// entry that ends the table.
			void** table = stackalloc void*[4];
			table[0] = (void*)((long)_Module + 68L);
			table[1] = (delegate*<uint, sbyte**, void>)&ServiceMainThunk;
			table[2] = null;
			table[3] = null;
			// The call blocks until the service stops, and it fails at once if the process was not
			// started by the service manager.
			if (StartServiceCtrlDispatcherA((_SERVICE_TABLE_ENTRYA*)table) == 0)
			{
				Console.Error.WriteLine(ServiceName + " could not reach the service control manager (error " + GetLastError() + "); is it installed?");
				return 1;
			}
		}
		else
		{
			// count - 1 leaves out token 0, the assembly path.
			RunSimulator(_Module, count - 1, (long)parsed);
		}
		WriteTheLog();
		// The exit code at 1664, which ServiceMain sets when OnStart fails.
		return *(int*)((long)_Module + 1664L);
	}

	/// <summary>
	/// Opens the remoting channel that the host's .config names, for the objects the service
	/// registers, and lets ClientTracker follow the client objects handed out.
	/// </summary>
	internal static void StartRemoting()
	{
		try
		{
			// A failure here is only traced at level 1, and hosting carries on without the
			// channel.
			RemotingConfiguration.Configure(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, false);
		}
		catch (RemotingException e)
		{
			TraceInfo("The remoting channel could not be configured: " + e.Message, 1);
		}
		TrackingServices.RegisterTrackingHandler(new ClientTracker());
	}

	/// <summary>
	/// Runs the service main routine on its own thread, as the service control manager would,
	/// with the simulator window standing in for the manager's controls.
	/// </summary>
	internal static unsafe void RunSimulator(CServiceModule* self, int argc, long parsed)
	{
		frmSimulator form = new frmSimulator();
		SetSimulatorRoot((SimulatorRoot*)((long)self + 1760L), form);
		// argv has argc + 1 slots: slot 0 holds the service name, as the manager would pass it,
		// and slots 1 to argc hold parsed tokens 1 to argc.
		long argv = (long)@new((uint)((argc + 1) * sizeof(sbyte*)));
		((sbyte**)argv)[0] = (sbyte*)((long)self + 68L);
		for (int i = 1; i <= argc; i++)
		{
			((sbyte**)argv)[i] = GetParsedCommandValue((sbyte*)parsed, i);
		}
		// ServiceMain starts only once the form has loaded, on a foreground thread, so the process
		// stays alive until it returns.
		form.Load += delegate
		{
			new Thread(() => ServiceMainThunk((uint)(argc + 1), (sbyte**)argv)).Start();
		};
		Application.Run(form);
	}

	internal static unsafe int Install(CServiceModule* self, string assemblyPath, string parameters)
	{
		if (IsServiceInstalled(self) != 0)
		{
			Console.WriteLine(ServiceName + " is already installed.");
			return 1;
		}
		IlanviLorConfig config = GetObjectRoot((ObjectRoot*)((long)self + 1704L)) as IlanviLorConfig;
		ReadServiceConfig(self, config);
		// The description is split at NUL and its first part becomes the display name, so
		// "Name\0Text" shows as Name.
		string[] description = (config == null ? ServiceName : config.GetDescription()).Split('\0');
		// 0x10 is an own-process service, and 0x100 adds desktop interaction.
		uint serviceType = 0x10u | (config != null && config.InteractWithDesktop() ? 0x100u : 0u);
		// The stored command reruns this host with the assembly and -service, which takes Main's
		// service branch, followed by the install parameters.
		string commandLine = "\"" + typeof(Module1).Assembly.Location + "\" \"" + assemblyPath + "\" -service" + (parameters == null ? "" : " " + parameters);
		sbyte* displayName = GetFromBSTR(description[0]);
		sbyte* binaryPath = GetFromBSTR(commandLine);
		// 983103 is SC_MANAGER_ALL_ACCESS, and 983551 below is SERVICE_ALL_ACCESS.
		SC_HANDLE__* manager = OpenSCManagerA(null, null, 983103u);
		// Following CreateServiceA's argument order, 1620 is the start type (InitModule stores 3),
		// 1720 is the error control, 1624 the dependency block, 1628 the account and 1632 its
		// password.
		SC_HANDLE__* service = CreateServiceA(manager, (sbyte*)((long)self + 68L), displayName, 983551u, serviceType, (uint)(*(int*)((long)self + 1620L)), (uint)(*(int*)((long)self + 1720L)), binaryPath, null, null, (sbyte*)(*(int*)((long)self + 1624L)), (sbyte*)(*(int*)((long)self + 1628L)), (sbyte*)(*(int*)((long)self + 1632L)));
		if (service == null)
		{
			Console.WriteLine(ServiceName + " could not be installed (error " + GetLastError() + ").");
			CloseServiceHandle(manager);
			return 1;
		}
		CloseServiceHandle(service);
		CloseServiceHandle(manager);
		Console.WriteLine(ServiceName + " installed: " + commandLine);
		return 0;
	}

	internal static unsafe int Uninstall(CServiceModule* self)
	{
		if (IsServiceInstalled(self) == 0)
		{
			Console.WriteLine(ServiceName + " is not installed.");
			return 1;
		}
		SC_HANDLE__* manager = OpenSCManagerA(null, null, 983103u);
		// 0x10000 is DELETE access, which is what DeleteService needs.
		SC_HANDLE__* service = OpenServiceA(manager, (sbyte*)((long)self + 68L), 0x10000u);
		DeleteService(service);
		CloseServiceHandle(service);
		CloseServiceHandle(manager);
		Console.WriteLine(ServiceName + " uninstalled.");
		return 0;
	}
}
