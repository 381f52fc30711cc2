/*
 * Declares the contracts between a service host and the application code it runs, with no behavior
 * of its own. IlanviLorice and IlanviLorice2 hold the lifecycle and event callbacks. Each callback
 * is handed an IdwServiceCtl, through which the handler can report events, set waits and timeouts,
 * or stop the service. IlanviLorConfig supplies install settings, and the enums carry the flag and
 * message values these members pass.
 */
namespace Ralnorix.ServiceToolkit {
  using System;

  /// <summary>
  /// Each member occupies its own bit, so types combine with bitwise OR: svcEventlogError |
  /// svcEventlogWarning is 3.
  /// </summary>
  [Flags]
  public enum EventReportTypes {
    svcEventlogError = 1,
    svcEventlogWarning = 2,
    svcEventlogInformation = 4
  }

  //Interface for a control panel applet which needs to be run interactively
  public interface IControlPanelApplet {
    void CplDblClk(int AppNumber, int UserData);
    void CplExit();
    int CplGetCount();
    int CplInit();
    bool CplStartWParms(int AppNumber, string ExtraData);
    int CplStop(int AppNumber, int UserData);
    void CplInquire(int AppNumber, ref int idIcon, ref int idName, ref int idInfo, ref int UserData);
    void CplNewInquire(int AppNumber, ref int hIcon, ref string szName, ref string szInfo, ref int UserData);
  }

  public interface ISCMessage {

    SCMessageType MessageType { get; }

    //svcUserControlCode
    int UserControlCode { get; }

    //svcDeviceEvent
    int DeviceEventType { get; }
    int DeviceEventData { get; }

    //svcHardwareProfileChange
    int ProfileChangeType { get; }
    int ProfileChangeData { get; }

    //svcPowerRequest
    int PowerRequestMessage { get; }
    int PowerRequestFlags { get; }

  }

  /// <summary>
  /// Numbering starts at 1, so default(SCMessageType), which is 0, names no member.
  /// </summary>
  public enum SCMessageType {
    Start = 1,
    Stop = 2,
    Pause = 3,
    Continue = 4,
    Shutdown = 5,
    UserControl = 6,
    ParamChange = 7,
    DeviceEvent = 8,
    HardwareProfileChange = 9,
    PowerRequest = 10
  }

  [Flags]
  public enum ServiceControls {
    svcStop = 1,
    svcPauseAndContinue = 2,
    svcShutdown = 4,
    svcParamChange = 8,
    /// <summary>
    /// No member uses bit 0x10, so values jump from 8 to 0x20; for example svcStop | svcPowerEvent
    /// is 0x41.
    /// </summary>
    svcHardwareProfile = 0x20,
    svcPowerEvent = 0x40
  }


  //Configuration interface for easyservice. There's no requirement to implement this, but the VB application likely will.
  public interface IlanviLorConfig {
    string GetDescription();
    /// <summary>
    /// Results come back through ref parameters, so callers must pass assigned variables that the
    /// implementation may overwrite.
    /// </summary>
    void GetVersion(ref int MajorVersion, ref int MinorVersion);
    bool InteractWithDesktop();
    bool AutoStart();
    string ServiceDependencies();
    string ServiceAccount();
    string ServiceAccountPassword();
    ServiceControls ControlsAccepted();
    void DefaultTimes(ref int DefaultStartTime, ref int DefaultStopTime, ref int DefaultPauseTime, ref int DefaultContinueTime);
    bool IgnoreStartupErrors();
  }

  public interface IlanviLorice {
    int OnStart(IdwServiceCtl ControlObject);
    void OnTimer(IdwServiceCtl ControlObject);
    int OnStop(IdwServiceCtl ControlObject);
    int OnPause(IdwServiceCtl ControlObject);
    int OnContinue(IdwServiceCtl ControlObject);
    /// <summary>
    /// StopPending is passed by ref so the handler can hand a flag back alongside the int result.
    /// </summary>
    int OnShutdown(IdwServiceCtl ControlObject, ref bool StopPending);
    void OnUserControlCode(IdwServiceCtl ControlObject, short ControlCode);
    void WaitComplete(IdwServiceCtl ControlObject, int ThreadID, int CompletionType, int ObjectIndex);
    void OnParamChange(IdwServiceCtl ControlObject);
    bool OnDeviceEvent(IdwServiceCtl ControlObject, int EventType, int EventData);
    bool OnHardwareProfileChange(IdwServiceCtl ControlObject, int ChangeType, int ChangeData);
    bool OnPowerRequest(IdwServiceCtl ControlObject, int APMMessage, int Flags);
  }

  /// <summary>
  /// Kept apart from IlanviLorice, so a service object can take the logout callback or leave it out
  /// without changing the main callback set.
  /// </summary>
  public interface IlanviLorice2 {
    void OnLogout(IdwServiceCtl ControlObject);
  }


  public interface IdwServiceClient {
    void OnConnect(object ServiceObject);
    void OnDisconnect(object ServiceObject);
    void OnStop(object ServiceObject);
    void ExecuteBackground();
  }


  public interface IdwServiceCtl {
    int TimeOut { get; set; }
    void UpdateTransitionTime(int timeout);
    void StopService();
    int SetWaitOperation(System.Threading.WaitHandle[] WaitHandles, bool bWaitAll, int Timeout);
    void RegisterApplicationObject(MarshalByRefObject AppObject);
    void RegisterClientObjectName(string ClientObjectName);
    void ClearWaitOperation(int WaitThreadId);
    int RegisterDeviceNotification(int NotificationFilter);
    void UnregisterDeviceNotifcation(int DeviceNotificationHandle);
    /// <summary>
    /// Settable, so a handler can change the accepted set by assigning a combination of
    /// ServiceControls flags.
    /// </summary>
    ServiceControls ControlsAccepted { get; set; }
    void ReportEvent(EventReportTypes EventType, string EventString, byte[] BinaryData);
    void ClientExecuteBackground(IdwServiceClient ServiceClient);
    /// <summary>
    /// Unlike ReportEvent, this form takes an explicit source, category and event id, and an array
    /// of strings instead of one.
    /// </summary>
    void ReportEvent2(string Source, EventReportTypes EventType, short Category, int EventId, string[] EventString, byte[] BinaryData);
    string StartupParameters { get; }
    string InstallParameters { get; }
    void Trace(object message, int level);
    /// <summary>
    /// Returns one string and writes a second through domain, so the caller gets both from one
    /// call.
    /// </summary>
    string GetInteractiveUser(ref string domain);
    object GetStateCoderMessageSource();
  }

}
