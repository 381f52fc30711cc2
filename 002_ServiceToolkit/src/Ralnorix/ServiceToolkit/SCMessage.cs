/*
 * Holds one message for the state coder: a message type and two integers whose meaning depends on
 * that type. The named properties are views over the same two fields: UserControlCode,
 * DeviceEventType, ProfileChangeType and PowerRequestMessage all return the first integer, and
 * DeviceEventData, ProfileChangeData and PowerRequestFlags return the second.
 */
using System.Runtime.Remoting;

using Ralnorix.StateCoder;

namespace Ralnorix.ServiceToolkit
{
    internal class SCMessage: ISCMessage
    {
        SCMessageType m_type;

        int m_param1;
        int m_param2;

        public SCMessage(SCMessageType msg, int param1, int param2)
        {
            m_type = msg;
            m_param1 = param1;
            m_param2 = param2;
        }

        /// <summary>
        /// Both integers keep their default of 0, so every parameter property returns 0 for a
        /// message built this way.
        /// </summary>
        public SCMessage(SCMessageType msg)
        {
            m_type = msg;
        }

        public virtual SCMessageType MessageType
        {
            get
            {
                return m_type;
            }
        }

        public virtual int UserControlCode
        {
            get
            {
                return m_param1;
            }
        }

        public virtual int DeviceEventType
        {
            get
            {
                return m_param1;
            }
        }

        public virtual int DeviceEventData
        {
            get
            {
                return m_param2;
            }
        }

        public virtual int ProfileChangeType
        {
            get
            {
                return m_param1;
            }
        }

        public virtual int ProfileChangeData
        {
            get
            {
                return m_param2;
            }
        }

        public virtual int PowerRequestMessage
        {
            get
            {
                return m_param1;
            }
        }

        public virtual int PowerRequestFlags
        {
            get
            {
                return m_param2;
            }
        }
    }
}
