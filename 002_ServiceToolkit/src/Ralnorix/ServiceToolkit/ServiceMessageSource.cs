using System.Collections;
using System;

using Ralnorix.StateCoder;
using System.Runtime.InteropServices;
using System.Threading;

namespace Ralnorix.ServiceToolkit
{
	internal class ServiceMessageSource: Ralnorix.StateCoder.IMessageSource, IDisposable
	{
        private Queue m_MessageQueue;
        private ManualResetEvent m_WaitEvent;
        private DateTime m_Expiration;

		/// <summary>
		/// Each new source adds itself to the module's list of sources, and Dispose removes it
		/// again.
		/// </summary>
		public ServiceMessageSource()
		{
            unsafe
            {
                Module1.m_MessageSources.Add(this);
            }
			m_MessageQueue = new Queue();
			m_Expiration = DateTime.MinValue;
			m_WaitEvent = new ManualResetEvent(false);
		}


		public virtual void Dispose()
		{
			// A null queue marks a source that is already disposed, so a second Dispose call does
			// nothing. The queue's lock keeps a RetrieveMessage or AddMessage under way from
			// touching the event once it is closed.
			Queue msgQueue = m_MessageQueue;
			if (msgQueue != null)
			{
                unsafe
                {
                    Module1.m_MessageSources.Remove(this);
                }
				lock (msgQueue)
				{
					m_MessageQueue = null;
					if (m_WaitEvent != null)
					{
						try
						{
							m_WaitEvent.Close();
						}
						catch(Exception)
						{
						}
					}
				}
			}
		}


		public virtual object RetrieveMessage()
		{
			Queue msgQueue = m_MessageQueue;

			if (msgQueue == null)
			{
				return null;
			}

			// The queue is locked against AddMessage, so a message added while the last one is
			// taken keeps the signal set.
			lock (msgQueue)
			{
				// An empty or disposed queue returns null rather than blocking.
				if (m_MessageQueue == null || msgQueue.Count == 0)
				{
					return null;
				}


				object msg = msgQueue.Dequeue();

				// The signal stays set until the last message has been taken, so waiters wake only
				// while work is queued.
				if (msgQueue.Count == 0)
				{
					m_WaitEvent.Reset();
				}
				return msg;
			}
		}


		public virtual bool MessageReady
		{
			[return: MarshalAs(UnmanagedType.U1)]
			get
			{
				// This throws NullReferenceException after Dispose, because m_MessageQueue is then
				// null.
				return (m_MessageQueue.Count > 0);
			}
		}

		public virtual WaitHandle MessageReadySignal
		{
			get
			{
				return m_WaitEvent;
			}
		}

		public virtual DateTime WaitExpiration
		{
			get
			{
				return m_Expiration;
			}
			set
			{
				m_Expiration = value;
			}
		}

		public virtual Ralnorix.StateCoder.MessageSourceFlags Flags
		{ 
			get
			{
				return MessageSourceFlags.MessageSource;
			}
		}


        /// <summary>
        /// Messages sent to a disposed source are dropped without error.
        /// </summary>
        public void AddMessage(SCMessage newMessage)
		{
            Queue msgQueue = m_MessageQueue;

            if (msgQueue != null)
            {
                lock (msgQueue)
                {
                    if (m_MessageQueue == null)
                    {
                        return;
                    }
                    msgQueue.Enqueue(newMessage);
                    // The event is set after the message is queued, so a woken waiter always finds at
                    // least one message.
                    m_WaitEvent.Set();
                }
            }
		}
	}
}
