// Stand-in for the Windows event log (RegisterEventSourceA, ReportEventIn, DeregisterEventSource)
// and for the thread's last error (GetLastError). Every source writes to the Application log,
// which is a file of one line per event, fields separated by tabs: time, source, type, category,
// id, the strings separated by '|', the data in hex. The folder is named by the environment
// setting SERVICETOOLKIT_EVENTLOG, by default ServiceToolkit/EventLog under the temp folder.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

internal partial class Module1
{
	const uint ERROR_INVALID_PARAMETER = 87;

	[ThreadStatic]
	static uint s_LastError;

	static readonly Dictionary<int, string> s_EventSources = new Dictionary<int, string>();

	public static uint GetLastError()
	{
		return s_LastError;
	}

	/// <summary>
	/// The folder a stand-in keeps its files in: the one the environment setting names, by
	/// default ServiceToolkit/&lt;name&gt; under the temp folder.
	/// </summary>
	internal static string StandInFolder(string setting, string name)
	{
		string folder = Environment.GetEnvironmentVariable(setting);
		if (string.IsNullOrEmpty(folder))
		{
			folder = Path.Combine(Path.GetTempPath(), "ServiceToolkit", name);
		}
		Directory.CreateDirectory(folder);
		return folder;
	}

	internal static string EventLogFile(string log)
	{
		return Path.Combine(StandInFolder("SERVICETOOLKIT_EVENTLOG", "EventLog"), log + ".log");
	}

	/// <summary>
	/// A source with no name is refused with ERROR_INVALID_PARAMETER, as Windows refuses it.
	/// </summary>
	public static unsafe void* RegisterEventSourceA(void* p0, sbyte* p1)
	{
		string source = Marshal.PtrToStringAnsi(new IntPtr(p1));
		if (string.IsNullOrEmpty(source))
		{
			s_LastError = ERROR_INVALID_PARAMETER;
			return null;
		}
		lock (s_EventSources)
		{
			int handle = s_EventSources.Count + 1;
			while (s_EventSources.ContainsKey(handle))
			{
				handle++;
			}
			s_EventSources[handle] = source;
			return (void*) handle;
		}
	}

	public static unsafe int ReportEventIn(void* hEventLog, ushort wType, ushort wCategory, uint dwEventID, void* lpUserSid, ushort wNumStrings, uint dwDataSize, sbyte** lpStrings, byte[] lpRawData)
	{
		string source;
		lock (s_EventSources)
		{
			if (!s_EventSources.TryGetValue((int) hEventLog, out source))
			{
				s_LastError = 6;
				return 0;
			}
		}
		string[] strings = new string[wNumStrings];
		for (int i = 0; i < wNumStrings; i++)
		{
			strings[i] = Marshal.PtrToStringAnsi(new IntPtr(lpStrings[i]));
		}
		StringBuilder data = new StringBuilder();
		for (int i = 0; i < dwDataSize; i++)
		{
			data.Append(lpRawData[i].ToString("x2"));
		}
		string line = string.Join("\t", new string[] { DateTime.Now.ToString("s"), source, wType.ToString(), wCategory.ToString(), dwEventID.ToString(), string.Join("|", strings), data.ToString() });
		try
		{
			lock (s_EventSources)
			{
				File.AppendAllText(EventLogFile("Application"), line + Environment.NewLine);
			}
		}
		catch (IOException e)
		{
			s_LastError = (uint) (e.HResult & 0xFFFF);
			return 0;
		}
		return 1;
	}

	public static unsafe int DeregisterEventSource(void* p0)
	{
		lock (s_EventSources)
		{
			return s_EventSources.Remove((int) p0) ? 1 : 0;
		}
	}
}
