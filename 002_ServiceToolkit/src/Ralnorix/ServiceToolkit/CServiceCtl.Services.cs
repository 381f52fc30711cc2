using System;
using System.Collections;
using System.Runtime.Remoting;

namespace Ralnorix.ServiceToolkit
{
    internal partial class CServiceCtl
    {
        // Device notification handles handed out and not yet unregistered.
        internal ArrayList m_DeviceNotifications = new ArrayList();

        /// <summary>
        /// The finalizer logic that FinalizeNow runs.
        /// </summary>
        public new void Finalize()
        {
            KillDeviceNotifications();
        }

        /// <summary>
        /// Reports one string under the service's own name as the event source.
        /// </summary>
        public virtual void ReportEvent(EventReportTypes EventType, string EventString, byte[] BinaryData)
        {
            ReportEvent2(Module1.ServiceName, EventType, 0, 0, new string[] { EventString }, BinaryData);
        }

        /// <summary>
        /// Publishes the object on the host's remoting channel under its type name.
        /// </summary>
        public virtual void RegisterApplicationObject(MarshalByRefObject AppObject)
        {
            lock (this)
            {
                RemotingServices.Marshal(AppObject, AppObject.GetType().FullName);
            }
        }

        /// <summary>
        /// Lets remote callers create the named client class of the service; ClientTracker sees
        /// each one handed out.
        /// </summary>
        public virtual void RegisterClientObjectName(string ClientObjectName)
        {
            lock (this)
            {
                Type clientType = Module1.ServiceObject.GetType().Assembly.GetType(ClientObjectName) ?? Type.GetType(ClientObjectName, true);
                RemotingConfiguration.RegisterActivatedServiceType(clientType);
            }
        }

        public virtual unsafe int RegisterDeviceNotification(int NotificationFilter)
        {
            lock (this)
            {
                int handle = (int) Module1.RegisterDeviceNotificationA(Module1.m_pCServWindow == null ? null : Module1.m_pCServWindow.m_hWnd, (void*) NotificationFilter, 0);
                if (handle != 0)
                {
                    m_DeviceNotifications.Add(handle);
                }
                return handle;
            }
        }

        public virtual unsafe void UnregisterDeviceNotifcation(int DeviceNotificationHandle)
        {
            lock (this)
            {
                if (m_DeviceNotifications.Contains(DeviceNotificationHandle))
                {
                    Module1.UnregisterDeviceNotification((void*) DeviceNotificationHandle);
                    m_DeviceNotifications.Remove(DeviceNotificationHandle);
                }
            }
        }

        public unsafe void KillDeviceNotifications()
        {
            foreach (int handle in m_DeviceNotifications.ToArray())
            {
                Module1.UnregisterDeviceNotification((void*) handle);
            }
            m_DeviceNotifications.Clear();
        }

        /// <summary>
        /// The user of the session this host runs in, which is the interactive one here.
        /// </summary>
        public virtual string GetInteractiveUser(ref string domain)
        {
            domain = Environment.UserDomainName;
            return Environment.UserName;
        }
    }
}
