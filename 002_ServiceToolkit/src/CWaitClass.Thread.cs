using System;
using System.Threading;
using Ralnorix.ServiceToolkit;

internal partial class CWaitClass
{
    // Completion types as WaitForMultipleObjects reports them.
    public const int WAIT_OBJECT_0 = 0;
    public const int WAIT_ABANDONED = 0x80;
    public const int WAIT_TIMEOUT = 0x102;

    /// <summary>
    /// The finalizer logic that FinalizeNow runs: the wait leaves the list.
    /// </summary>
    public new void Finalize()
    {
        RemoveFromList();
    }

    /// <summary>
    /// Waits on the handles, then hands the result to the service's WaitComplete and takes this
    /// wait off the list. An interrupt from Dispose ends the wait with no callback.
    /// </summary>
    public void WaitThreadFunc()
    {
        int completion = WAIT_OBJECT_0;
        int index = 0;
        try
        {
            if (m_WaitAll)
            {
                if (!WaitHandle.WaitAll(m_WaitObjects, m_Timeout))
                {
                    completion = WAIT_TIMEOUT;
                }
            }
            else
            {
                index = WaitHandle.WaitAny(m_WaitObjects, m_Timeout);
                if (index == WaitHandle.WaitTimeout)
                {
                    completion = WAIT_TIMEOUT;
                    index = 0;
                }
            }
        }
        catch (AbandonedMutexException e)
        {
            completion = WAIT_ABANDONED;
            index = e.MutexIndex < 0 ? 0 : e.MutexIndex;
        }
        catch (ThreadInterruptedException)
        {
            return;
        }
        m_WaitResult = completion + index;
        m_Thread = null;
        RemoveFromList();
        Module1.ServiceObject.WaitComplete(Module1.ServiceCtl, (int) m_WaitThread, completion, index);
    }

    public void RemoveFromList()
    {
        lock (typeof(CWaitClass))
        {
            if (Module1.m_WaitList == this)
            {
                Module1.m_WaitList = m_NextClass;
                return;
            }
            for (CWaitClass Wc = Module1.m_WaitList; Wc != null; Wc = Wc.m_NextClass)
            {
                if (Wc.m_NextClass == this)
                {
                    Wc.m_NextClass = m_NextClass;
                    return;
                }
            }
        }
    }
}
