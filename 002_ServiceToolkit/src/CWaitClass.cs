/*
 * Runs one wait over a set of wait handles on a background thread and keeps every instance on a
 * singly linked list headed by Module1.m_WaitList, so a wait can be found by its id and stopped.
 * The constructor pushes the new instance onto the head of the list. StartWaitThread stores the
 * handles and settings, assigns an id and starts a thread running WaitThreadFunc. Dispose
 * interrupts and joins that thread before calling RemoveFromList.
 */
using System;
using System.Threading;

using Ralnorix.ServiceToolkit;

internal partial class CWaitClass: IDisposable
{
    public UInt32 m_WaitThread;
    public bool m_WaitAll;
    public int m_Timeout;
    public CWaitClass m_NextClass;
    public System.Threading.Thread m_Thread;
    public int m_WaitResult;
    public int m_LastError;
    public static int m_CurrentWaitThread;
    public int m_FreeHandles;
    public WaitHandle[] m_WaitObjects;
	
    void IDisposable.Dispose()
    {
        if (m_Thread != null)
        {
            m_Thread.Interrupt();
        }
        if (m_Thread != null)
        {
            m_Thread.Join();
        }
		
        RemoveFromList();
        GC.SuppressFinalize (this);
    }
	
    public void StartWaitThread(WaitHandle[] WaitHandles, bool bWaitAll, int timeout)
    {
        // Only fewer than 64 handles are accepted: 63 pass, and 64 or more throw 30118 before any
        // field is set.
        if (WaitHandles.Length >= 64)
        {
            throw new ServiceToolkitException (30118);
        }
        m_WaitObjects = WaitHandles;
					
        m_WaitAll = bWaitAll;
        m_Timeout = timeout;
        m_Thread = new Thread (new ThreadStart (WaitThreadFunc));
        m_Thread.IsBackground = true;
        // The shared counter is incremented atomically, so the first wait gets id 1 and ids stay
        // distinct across instances and threads.
        m_WaitThread = (UInt32) (Interlocked.Increment (ref m_CurrentWaitThread));
        m_Thread.Start();
    }
	
    public CWaitClass()
    {
        m_Thread = null;
        m_FreeHandles = 0;
        unsafe
        {
            m_NextClass = Module1.m_WaitList;
            Module1.m_WaitList = this;
        }
    }
			
    public void FinalizeNow()
    {
        GC.SuppressFinalize (this);
        Finalize();
    }
}
