using System.Collections;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Services;

namespace Ralnorix.ServiceToolkit
{
    /// <summary>
    /// Registered with TrackingServices: tells each client object of the service when it is
    /// handed to a remote caller and when it is disconnected, and tells them all when the service
    /// stops.
    /// </summary>
    internal partial class ClientTracker
    {
        internal static ArrayList m_Clients = new ArrayList();

        public virtual void MarshaledObject(object obj, ObjRef or)
        {
            IdwServiceClient client = obj as IdwServiceClient;
            lock (m_Clients)
            {
                if (client == null || m_Clients.Contains(client))
                {
                    return;
                }
                m_Clients.Add(client);
            }
            client.OnConnect(Module1.ServiceObject);
        }

        public virtual void DisconnectedObject(object obj)
        {
            lock (m_Clients)
            {
                if (!m_Clients.Contains(obj))
                {
                    return;
                }
                m_Clients.Remove(obj);
            }
            ((IdwServiceClient) obj).OnDisconnect(Module1.ServiceObject);
        }

        internal static void StopClients()
        {
            object[] clients;
            lock (m_Clients)
            {
                clients = m_Clients.ToArray();
            }
            foreach (IdwServiceClient client in clients)
            {
                client.OnStop(Module1.ServiceObject);
            }
        }
    }
}
