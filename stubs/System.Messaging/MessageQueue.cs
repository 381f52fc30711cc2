// Stand-in for System.Messaging (MSMQ), which Mono does not carry out: only the members that
// clsFileWatch and the Queue Reader call. A queue is a folder under the root named by the
// environment setting SERVICETOOLKIT_QUEUES (by default ServiceToolkit/Queues under the temp
// folder); each message is a file, the label on its first line and the XML body after it. Files
// are named by send time, received oldest first, and taken by an atomic rename, so several
// processes can share a queue.
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Xml;
using System.Xml.Serialization;

namespace System.Messaging
{
    public enum MessageQueueAccessRights
    {
        FullControl = 0x000F003F
    }

    public enum AccessControlEntryType
    {
        Allow = 1
    }

    public class MessageQueueException : ExternalException
    {
        internal MessageQueueException(string message) : base(message)
        {
        }
    }

    public class MessagePropertyFilter
    {
        /// <summary>
        /// The stand-in always reads the label and the body, which the defaults include.
        /// </summary>
        public void SetDefaults()
        {
        }
    }

    /// <summary>
    /// Writes a body as XML and reads it back as the first of the target types that fits.
    /// </summary>
    public class XmlMessageFormatter
    {
        private readonly Type[] m_TargetTypes;

        public XmlMessageFormatter(Type[] targetTypes)
        {
            m_TargetTypes = targetTypes;
        }

        internal static string Write(object body)
        {
            StringWriter writer = new StringWriter();
            new XmlSerializer(body.GetType()).Serialize(writer, body);
            return writer.ToString();
        }

        internal object Read(string xml)
        {
            foreach (Type type in m_TargetTypes)
            {
                XmlSerializer serializer = new XmlSerializer(type);
                using (XmlReader reader = XmlReader.Create(new StringReader(xml)))
                {
                    if (serializer.CanDeserialize(reader))
                    {
                        return serializer.Deserialize(reader);
                    }
                }
            }
            throw new InvalidOperationException("Cannot deserialize the message passed as an argument. Cannot recognize the serialization format.");
        }
    }

    public class Message
    {
        private object m_Body;
        internal string m_BodyXml;
        internal XmlMessageFormatter m_Formatter;

        public string Label { get; set; }

        /// <summary>
        /// A received body is read through the queue's formatter, which throws
        /// InvalidOperationException when none of its types fits.
        /// </summary>
        public object Body
        {
            get
            {
                if (m_BodyXml != null)
                {
                    if (m_Formatter == null)
                    {
                        throw new InvalidOperationException("No formatter is set to read the message body.");
                    }
                    return m_Formatter.Read(m_BodyXml);
                }
                return m_Body;
            }
            set
            {
                m_Body = value;
                m_BodyXml = null;
            }
        }
    }

    public class MessageQueue
    {
        private static long s_LastSent;
        private readonly string m_Folder;

        public MessageQueue(string path)
        {
            m_Folder = FolderOf(path);
        }

        public XmlMessageFormatter Formatter { get; set; }

        public MessagePropertyFilter MessageReadPropertyFilter { get; } = new MessagePropertyFilter();

        public string Label
        {
            get { return File.ReadAllText(Existing(".label")); }
            set { File.WriteAllText(Existing(".label"), value); }
        }

        private static string FolderOf(string path)
        {
            string root = Environment.GetEnvironmentVariable("SERVICETOOLKIT_QUEUES");
            if (string.IsNullOrEmpty(root))
            {
                root = Path.Combine(Path.GetTempPath(), "ServiceToolkit", "Queues");
            }
            string[] parts = path.ToLowerInvariant().Split('\\').Where(p => p.Length > 0 && p != ".").ToArray();
            return Path.Combine(root, string.Join(Path.DirectorySeparatorChar.ToString(), parts));
        }

        private string Existing(string file)
        {
            if (!Directory.Exists(m_Folder))
            {
                throw new MessageQueueException("The queue does not exist or you do not have sufficient permissions to perform the operation.");
            }
            return Path.Combine(m_Folder, file);
        }

        public static bool Exists(string path)
        {
            return Directory.Exists(FolderOf(path));
        }

        public static MessageQueue Create(string path)
        {
            if (Exists(path))
            {
                throw new MessageQueueException("A queue with the same path name already exists.");
            }
            Directory.CreateDirectory(FolderOf(path));
            return new MessageQueue(path);
        }

        /// <summary>
        /// There are no access lists here: every local user may use every queue.
        /// </summary>
        public void SetPermissions(string user, MessageQueueAccessRights rights, AccessControlEntryType entryType)
        {
            Existing(".label");
        }

        public void Send(object obj)
        {
            Message message = obj as Message ?? new Message { Body = obj };
            string text = Uri.EscapeDataString(message.Label ?? "") + "\n" + XmlMessageFormatter.Write(message.Body);
            string name = DateTime.UtcNow.Ticks.ToString("D19") + "-" + Interlocked.Increment(ref s_LastSent).ToString("D10") + "-" + Guid.NewGuid().ToString("N");
            string temporary = Existing(name + ".tmp");
            File.WriteAllText(temporary, text);
            File.Move(temporary, Path.ChangeExtension(temporary, ".msg"));
        }

        /// <summary>
        /// Takes the oldest message; throws MessageQueueException when none arrives in time.
        /// </summary>
        public Message Receive(TimeSpan timeout)
        {
            DateTime deadline = DateTime.UtcNow + timeout;
            while (true)
            {
                foreach (string file in Directory.GetFiles(Existing(""), "*.msg").OrderBy(f => f, StringComparer.Ordinal))
                {
                    string taken = Path.ChangeExtension(file, ".taken");
                    try
                    {
                        File.Move(file, taken);
                    }
                    catch (IOException)
                    {
                        continue;
                    }
                    string text = File.ReadAllText(taken);
                    File.Delete(taken);
                    int split = text.IndexOf('\n');
                    return new Message { Label = Uri.UnescapeDataString(text.Substring(0, split)), m_BodyXml = text.Substring(split + 1), m_Formatter = Formatter };
                }
                if (DateTime.UtcNow >= deadline)
                {
                    throw new MessageQueueException("Timeout for the requested operation has expired.");
                }
                Thread.Sleep(50);
            }
        }

        /// <summary>
        /// Holds no resources; the queue stays usable after Close, as MSMQ's does.
        /// </summary>
        public void Close()
        {
        }
    }
}
