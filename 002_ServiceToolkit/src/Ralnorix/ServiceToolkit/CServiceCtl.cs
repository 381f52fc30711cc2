/*
 * Implements the service control object that hosted code calls to set the service timer and
 * transition time, start and clear background waits, report events to the Windows event log, run
 * client work on its own thread and get message sources. Most members hold a Monitor lock on the
 * instance for their whole body. SetTimerValue takes the same lock again when the TimeOut setter
 * or Dispose calls it, which works because Monitor locks are reentrant. Shared state lives in
 * Module1: the wait list, the accepted controls, the service window and the startup and install
 * parameter strings. The number Module1.GetServiceMode returns decides which branch several
 * members take.
 */
using System; 
using System.Runtime.InteropServices;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Services;
using System.Threading;

namespace Ralnorix.ServiceToolkit
{
    internal partial class CServiceCtl: IdwServiceCtl, IDisposable
    {
        /// <summary>
        /// Timer period in milliseconds, 1000 by default; SetTimerValue falls back to it when it is
        /// passed a negative value.
        /// </summary>
        public int m_Timeout;
        /// <summary>
        /// Id returned by SetTimer for the service window's timer; 0 means no timer is set, and
        /// Dispose kills a timer only when this is above 0.
        /// </summary>
        public UInt32 m_TimerID;

        public CServiceCtl()
        {
            m_Timeout = 1000;
            m_TimerID = 0;
        }

        public virtual int TimeOut
        {
            get
            {
                return m_Timeout;
            }
            set
            {
                System.Threading.Monitor.Enter (this);
					
                try
                {
                    // Negative values throw 30117; 0 is allowed and, outside the skipped modes,
                    // kills the timer through SetTimerValue.
                    if (value < 0)
                    {
                        throw new ServiceToolkitException (30117);
                    }
						
                    unsafe
                    {
                        // The value is stored even in modes 2, 3, 5, 6 and 7, where no timer is
                        // touched, so a later SetTimerValue with a negative argument picks it up.
                        m_Timeout = value;
                        switch (Module1.GetServiceMode())
                        {
                            case 2:
                            case 3:
                            case 5:
                            case 6:
                            case 7:
                                break;
                            default:
                                SetTimerValue (value);
                                break;
                        }
                    }
                }
                finally
                {
                    System.Threading.Monitor.Exit (this);
                }
            }
        }

        public virtual void UpdateTransitionTime(int timeout)
        {
            System.Threading.Monitor.Enter (this);
					
            try
            {
                // Zero or a negative value throws ArgumentException before the mode is looked at.
                if (timeout <= 0)
                {
                    throw new ArgumentException ();
                }

                unsafe
                {
                    // Only modes 2, 3, 5 and 6 accept a transition time; any other mode, 7
                    // included, throws 30520.
                    switch (Module1.GetServiceMode())
                    {
                        case 2:
                        case 3:
                        case 5:
                        case 6:
                            Module1.set_TransitionTime (Module1._Module, (UInt32) timeout);
                            break;
                        default:
                            throw new ServiceToolkitException (30520);
                    }

                }
            }
            finally
            {
                System.Threading.Monitor.Exit (this);
            }
        }

        public virtual void StopService()
        {
            System.Threading.Monitor.Enter (this);
					
            try
            {
                // Stopping is left entirely to Module1.HandleBrokenLink, called under this
                // object's lock.
                Module1.HandleBrokenLink();
            }
            finally
            {
                System.Threading.Monitor.Exit (this);
            }
        }

        public virtual int SetWaitOperation(WaitHandle[] WaitHandles, bool bWaitAll, int Timeout)
        {
            System.Threading.Monitor.Enter (this);
					
            CWaitClass Wc = null;
            try
            {       
                Wc = new CWaitClass();

                // If StartWaitThread throws, for example on 64 or more handles, the CWaitClass
                // created just above has already linked itself into Module1.m_WaitList, so it is
                // disposed, which unlinks it, before the error goes on.
                try
                {
                    Wc.StartWaitThread(WaitHandles, bWaitAll, Timeout);
                }
                catch
                {
                    ((IDisposable) Wc).Dispose();
                    throw;
                }
                        
                // The id comes from CWaitClass's shared counter and is the value
                // ClearWaitOperation later matches against.
                return (int) Wc.m_WaitThread;
            }
            finally
            {
                System.Threading.Monitor.Exit (this);
            }
        }

        public virtual void ClearWaitOperation(int WaitThreadId)
        {
            System.Threading.Monitor.Enter (this);
					
            try
            {
                unsafe
                {
                    // Walks the list from its head and disposes only the first entry whose id
                    // matches; an id that is not in the list changes nothing.
                    CWaitClass Wc = Module1.m_WaitList;
                    while (!(Wc == null))
                    {
                        if ((int) Wc.m_WaitThread == WaitThreadId)
                        {
                            ((IDisposable) Wc).Dispose();
                            break;
                        }
                        Wc = Wc.m_NextClass;
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit (this);
            }
        }

        public virtual ServiceControls ControlsAccepted
        {
            get
            {
                unsafe
                {
                    return (ServiceControls) Module1.m_Controls;
                }
            }
            set
            {
                System.Threading.Monitor.Enter (this);
					
                try
                {
                    unsafe
                    {
                        // The flags are stored in every mode; only in modes 1, 4 and 7 is the
                        // transition time also reset to 0.
                        Module1.m_Controls = (int) value;
                        switch (Module1.GetServiceMode())
                        {
                            case 1:
                            case 4:
                            case 7:
                                Module1.set_TransitionTime (Module1._Module, 0);
                                break;
                            default:
                                break;
                        }

                    }
                }
                finally
                {
                    System.Threading.Monitor.Exit (this);
                }
            }
        }

        public virtual void ClientExecuteBackground(IdwServiceClient Object)
        {
            System.Threading.Monitor.Enter (this);
					
            try
            {
                // ClientThreadLauncher holds the client so that a parameterless ThreadStart can
                // call its ExecuteBackground.
                ThreadStart Start = new ThreadStart(new ClientThreadLauncher (Object).Start);
                Thread Thrd = new Thread (Start);
                Thrd.ApartmentState = ApartmentState.STA;
                Thrd.IsBackground = true;
                // The lock covers only creating and starting the thread, not the client's work,
                // which runs on the new STA background thread.
                Thrd.Start();
            }
            finally
            {
                System.Threading.Monitor.Exit (this);
            }
        }

        public virtual void ReportEvent2(string Source, EventReportTypes EventType, Int16 Category, int EventId, string[] EventString, byte[] BinaryData)
        {
            System.Threading.Monitor.Enter (this);
					
            int lError = 0;

            try
            {
                unsafe
                {
                    void* hModule;
                    int dwdatalen = 0;
                    int lCount = 0;
					
                    sbyte** pStrings = null;
                    int i;
                    int rc;
										
                    IntPtr sourcebstr;
                    sbyte* ptemp;
                    // Source is copied to ANSI global memory for RegisterEventSourceA, and the
                    // copy is freed right after the call whether or not it succeeded.
                    sourcebstr = Marshal.StringToHGlobalAnsi (Source);
                    ptemp = (sbyte*) sourcebstr.ToPointer();
					
                    hModule = Module1.RegisterEventSourceA (null, ptemp);
					
                    Module1.GlobalFree (ptemp);
					
                    if (hModule == null)
                    {
                        int error;
                        error = (int) Module1.GetLastError();
                        // A positive Win32 error becomes an HRESULT by keeping its low 16 bits
                        // under 0x80070000, for example error 5 becomes 0x80070005; 0 is thrown as
                        // it is.
                        if (error > 0)
                        {
                            error = (int) (Module1.GetLastError() & 0xFFFF) | unchecked((int)0x80070000);
                        }
                        throw new ServiceToolkitException (error);
                    }
										

                    if (EventString != null)
                    {
                        lCount = EventString.Length;

                        int byteSize;
                        unchecked
                        {
                            //check for overflow
                            if ((uint) lCount > 0x3FFFFFFF)
                            {
                                byteSize = -1;
                            }
                            else
                            {
                                // One pointer per string, for example 3 strings need 24 bytes here.
                                byteSize = (int) (lCount * sizeof(sbyte*));
                            }
                        }

                        // Each event string gets its own ANSI copy, and this array of pointers to
                        // them goes to ReportEventIn; with no strings the array stays null and the
                        // count 0.
                        pStrings = (sbyte**) Module1.malloc ((uint)byteSize);
                        i = 0;
                        while (i < lCount)
                        {
                            IntPtr tempbstr = Marshal.StringToHGlobalAnsi (EventString[i]);
                            ptemp = (sbyte*) tempbstr.ToPointer();
							
                            pStrings[i] = ptemp;
							
                            i = i + 1;
                        }
                    }
					
                    // The data size passed on is the length of BinaryData, or 0 when it is null.
                    if (BinaryData != null)
                    {
                        dwdatalen = BinaryData.Length;
                    }
					
                    rc = Module1.ReportEventIn (hModule,  (UInt16) EventType, (UInt16) Category, (UInt32) EventId, null, (UInt16) lCount, (UInt32) dwdatalen, pStrings, BinaryData);
										
                    // The last error is read here, before DeregisterEventSource runs, since that
                    // later call could replace it.
                    if (rc == 0)
                    {
                        lError = (int) Module1.GetLastError();
                    }
                    Module1.DeregisterEventSource (hModule);
					
                    // The handle and string copies are released before any error is thrown, so a
                    // failed report releases them too.
                    if (lCount != 0)
                    {
                        for (i = 0; i < lCount; i++)
                        {
                            Module1.GlobalFree (pStrings[i]);
                        }
					
                        Module1.delete (pStrings);
                    }
                    if (rc == 0)
                    {
                        int error;
                        // Same mapping as above, for example error 1502 becomes 0x800705DE, while
                        // 0 or a negative value passes through unchanged.
                        if (lError <= 0)
                        {
                            error = lError;
                        }
                        else
                        {
                            error = (int) (lError & 0xFFFF) | unchecked((int)0x80070000);
                        }

                        throw new ServiceToolkitException (error);
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit (this);
            }
        }

        public virtual string StartupParameters
        {
            get
            {
                unsafe
                {
                    // Read without the lock; Marshal.PtrToStringAnsi gives null when the pointer
                    // is null.
                    IntPtr pstr = new IntPtr ((void*) Module1.StartupParams);
                    return Marshal.PtrToStringAnsi (pstr);
                }
            }
        }

        public virtual string InstallParameters
        {
            get
            {
                unsafe
                {
                    // Works like StartupParameters but reads Module1.m_Param.
                    IntPtr pstr = new IntPtr (Module1.m_Param);
                    return Marshal.PtrToStringAnsi (pstr);
                }
            }
        }

        public virtual void Trace(object message, int level)
        {
            System.Threading.Monitor.Enter (this);
					
            try
            {
                // message must not be null, because ToString is called on it directly.
                Module1.TraceInfo (message.ToString(), level);
            }
            finally
            {
                System.Threading.Monitor.Exit (this);
            }
        }

        public virtual object GetStateCoderMessageSource()
        {
            System.Threading.Monitor.Enter (this);
					
            Object functionReturnValue = default(Object);
            try
            {
                // The new ServiceMessageSource adds itself to Module1.m_MessageSources in its
                // constructor; any exception while creating it yields null instead of an error.
                functionReturnValue = new ServiceMessageSource();
            }
            catch(Exception)
            {
                functionReturnValue = null;
            }
            finally
            {
                System.Threading.Monitor.Exit (this);
            }
            return functionReturnValue;
        }

        void IDisposable.Dispose()
        {
            System.Threading.Monitor.Enter (this);
					
            try
            {
                unsafe
                {
                    // A timer is killed only when one was set, and SetTimerValue(0) also clears
                    // m_TimerID.
                    if (m_TimerID > 0)
                    {
                        SetTimerValue (0);
                    }
						
                    KillDeviceNotifications();
                    GC.SuppressFinalize (this);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit (this);
            }
        }

        public void HardServiceExit()
        {
            // Unlike Dispose, this takes no lock and leaves any timer running; it only ends device
            // notifications.
            KillDeviceNotifications();
        }

        public void SetTimerValue(int timeout)
        {
            System.Threading.Monitor.Enter (this);
					
            try
            {
                CServWindow pWindow;
                unsafe
                {
                    pWindow = Module1.m_pCServWindow;
                    // A negative timeout means m_Timeout is used, for example -1 with the default
                    // gives a 1000 ms timer.
                    if (timeout < 0)
                    {
                        timeout = m_Timeout;
                    }
						
                    // With no service window nothing happens, and m_TimerID keeps its value.
                    if (pWindow != null)
                    {
                        if (timeout == 0)
                        {
                            if (m_TimerID != 0)
                            {
                                Module1.KillTimer (pWindow.m_hWnd, m_TimerID);
                                m_TimerID = 0;
                            }
                        }
                        else
                        {
                            // The timer always uses id 1 on the window, so a new call replaces the
                            // running timer rather than adding one, and the returned id is kept
                            // for KillTimer.
                            m_TimerID = Module1.SetTimer (pWindow.m_hWnd, 1, (UInt32) timeout, 0);
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit (this);
            }
        }

        public void FinalizeNow()
        {
            // Finalize is run directly, and suppressing finalization first stops the garbage
            // collector from running it again later.
            GC.SuppressFinalize (this);
            Finalize();
        }
    }
	
    internal partial class ClientTracker: ITrackingHandler
    {
        /// <summary>
        /// Nothing is done when an object is unmarshaled.
        /// </summary>
        public virtual void UnmarshaledObject(Object obj, ObjRef or)
        {
            return ;
        }
    }
	
    internal class ClientThreadLauncher
    {
        public IdwServiceClient ObjHolder;
		
        public ClientThreadLauncher(IdwServiceClient Obj)
        {
            ObjHolder = Obj;
        }
		
        public void Start()
        {
            ObjHolder.ExecuteBackground();
        }
    }
}
