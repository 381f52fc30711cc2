using System;
using System.Collections.Generic;
using System.IO;
using System.Messaging;

namespace lanviLor
{
    /// <summary>
    /// Wraps a FileSystemWatcher and sends one message per file event to a private local queue. The
    /// queue object is created once and kept for the life of the instance, including across disable
    /// and enable cycles.
    /// </summary>
    class clsFileWatch
    {
        //Private variables
        private FileSystemWatcher m_fwatch;
        private MessageQueue m_mq;

        //Constant strings for message queue path
        private static String m_q_path = ".\\PRIVATE$\\FilesChanged";
        private static String m_q_label = "List of changed files";


        /// <summary>
        /// Creates an instance of the FileWatch and initializes
        /// the events.
        /// </summary>
        public clsFileWatch()
        {
            // A new FileSystemWatcher starts with EnableRaisingEvents false, so the check below is
            // false here. The queue is then set up when EnableFileWatch is first set to true.
            m_fwatch = new FileSystemWatcher();
            #region Initialize events
            // The handlers are wired before watching starts, so no event can fire without a
            // handler attached.
            m_fwatch.Changed += new FileSystemEventHandler(m_fwatch_OnChanged);
            m_fwatch.Created += new FileSystemEventHandler(m_fwatch_OnCreated);
            m_fwatch.Deleted += new FileSystemEventHandler(m_fwatch_OnDeleted);
            m_fwatch.Error += new ErrorEventHandler(m_fwatch_OnError);
            m_fwatch.Renamed += new RenamedEventHandler(m_fwatch_OnRenamed);
            #endregion

            if (m_fwatch.EnableRaisingEvents)
            {
                try
                {
                    //If our message queue doesn't exist, lets create it, and give it appropriate permissions.
                    MessageQueue tmpQ = MessageQueue.Create(m_q_path);
                    // This is reached only when Create succeeded, because Create throws
                    // MessageQueueException for an existing queue. Permissions are therefore
                    // granted only on first creation.
                    tmpQ.SetPermissions("Users", MessageQueueAccessRights.FullControl,
                        AccessControlEntryType.Allow);
                    //If this throws an exception, the q already exists and we don't need to worry
                    //about reaching out to the LocalSystem object to apply the appropriate permissions
                    tmpQ.Close();
                }
                catch (MessageQueueException)
                {
                }
                m_mq = new MessageQueue(m_q_path);
                m_mq.Label = m_q_label;
            }

        }
        /// <summary>
        /// Creates an instance of FileWatch and initializes
        /// the FileFilter, FilePath, and NotifyFilter
        /// </summary>
        /// <param name="filefilter">The file filter string</param>
        /// <param name="filepath">The file path string</param>
        /// <param name="notifyfilter">The notify filter string</param>
        public clsFileWatch(String filefilter, String filepath, NotifyFilters notifyfilter)
            : this()
        {
            // The Path setter throws ArgumentException when the directory does not exist, so an
            // invalid path fails here.
            m_fwatch.Filter = filefilter;
            m_fwatch.Path = filepath;
            m_fwatch.NotifyFilter = notifyfilter;
        }

        /// <summary>
        /// Gets the internal message queue object
        /// </summary>
        internal MessageQueue GetMessageQueue
        {
            get
            {
                // This is null until the queue has been set up by EnableFileWatch or the block
                // above.
                return this.m_mq;
            }
        }


        /// <summary>
        /// Gets or sets the FileFilter in the FileSystemWatcher
        /// </summary>
        public String FileFilter
        {
            get
            {
                return m_fwatch.Filter;
            }
            set
            {
                m_fwatch.Filter = value;
            }
        }

        /// <summary>
        /// Gets or sets the FilePath in the FileSystemWatcher
        /// </summary>
        public String FilePath
        {
            get
            {
                return m_fwatch.Path;
            }
            set
            {
                m_fwatch.Path = value;
            }
        }

        /// <summary>
        /// Gets or sets the NotifyFilter in the FileSystemWatcher
        /// </summary>
        public NotifyFilters NotifyFilter
        {
            get
            {
                return m_fwatch.NotifyFilter;
            }
            set
            {
                m_fwatch.NotifyFilter = value;
            }
        }

        /// <summary>
        /// Gets or sets the FileSystemWatcher event raising
        /// </summary>
        public Boolean EnableFileWatch
        {
            get
            {
                return m_fwatch.EnableRaisingEvents;
            }
            set
            {

                // Setting the current value again does nothing, so the queue is neither closed nor
                // reopened.
                if (m_fwatch.EnableRaisingEvents == value)
                {
                    //We have nothing to do, so lets move along
                }
                else
                {
                    // Turning off closes the queue but keeps the object. m_mq stays non-null and
                    // is reused when watching is turned back on.
                    if (m_fwatch.EnableRaisingEvents)
                    {
                        //If the value is false
                        m_mq.Close();
                    }
                    else
                    {
                        //If the value is true

                        try
                        {
                            //If our message queue doesn't exist, lets create it, and give it appropriate permissions.
                            MessageQueue tmpQ = MessageQueue.Create(m_q_path);
                            // Permissions are applied only when this call created the queue; an
                            // existing queue makes Create throw first.
                            tmpQ.SetPermissions("Users", MessageQueueAccessRights.FullControl,
                                AccessControlEntryType.Allow);
                            //If this throws an exception, the q already exists and we don't need to worry
                            //about reaching out to the LocalSystem object to apply the appropriate permissions
                            tmpQ.Close();
                        }
                        catch (MessageQueueException)
                        {
                        }
                        // The queue object is made only once, so repeated stop and start cycles
                        // reuse the same instance.
                        if (m_mq == null)
                        {
                            m_mq = new MessageQueue(m_q_path);
                            m_mq.Label = m_q_label;
                        }
                    }
                    //Apply the new value
                    m_fwatch.EnableRaisingEvents = value;

                }
            }
        }

        /// <summary>
        /// Posts a message to the message queue
        /// </summary>
        /// <param name="labelstring">Label for the message</param>
        /// <param name="bodystring">Body of the message</param>
        public void PostMessageQueue(String labelstring, String bodystring)
        {
            // The label and body are set before choosing a queue, so both paths send the same
            // message.
            System.Messaging.Message m_msg = new Message();
            m_msg.Label = labelstring;
            m_msg.Body = bodystring;
            
            //Check to see of the message queue was initialized
            if (m_mq == null)
            {
                //If the message queue wasn't initialized, lets make a temporary one
                try
                {
                    //If the message queue doesn't exist, lets create it first
                    MessageQueue.Create(m_q_path).Close();

                }
                catch (MessageQueueException)
                {
                    //If there is a problem creating the message queue, we don't need to handle it
                    //since we are simply trying to populate the queue
                }

                // With no queue set up yet, for example during OnStart before watching is enabled,
                // a short-lived queue sends the message and is then closed.
                MessageQueue m_temp_mq = new MessageQueue(m_q_path);
                m_temp_mq.Label = m_q_label;
                m_temp_mq.Send(m_msg);
                m_temp_mq.Close();
            }
            else
            {
                //Message queue has been initialized, just send the message
                m_mq.Send(m_msg);

            }
        }
        /// <summary>
        /// Write changes to the message queue
        /// </summary>
        /// <param name="source">FileSystemWatcher</param>
        /// <param name="e">FileWatch event information</param>
        private void m_fwatch_OnChanged(Object source, FileSystemEventArgs e)
        {
            Message m_msg = new Message();
            m_msg.Label = "File Changed";
            // Body example: "Changed: C:\Temp\a.txt". ChangeType gives the first word.
            m_msg.Body = e.ChangeType.ToString() + ": " + e.FullPath;

            // Handlers run only while EnableRaisingEvents is true, and the queue is set up just
            // before that happens, so m_mq is set here.
            m_mq.Send(m_msg);
        }

        /// <summary>
        /// Write created files to the message queue
        /// </summary>
        /// <param name="source">FileSystemWatcher</param>
        /// <param name="e">FileWatch event information</param>
        private void m_fwatch_OnCreated(Object source, FileSystemEventArgs e)
        {
            Message m_msg = new Message();
            m_msg.Label = "File Created";
            m_msg.Body = e.ChangeType.ToString() + ": " + e.FullPath;

            m_mq.Send(m_msg);
        }

        /// <summary>
        /// Write deleted files to the message queue
        /// </summary>
        /// <param name="source">FileSystemWatcher</param>
        /// <param name="e">FileWatch event information</param>
        private void m_fwatch_OnDeleted(Object source, FileSystemEventArgs e)
        {
            Message m_msg = new Message();
            m_msg.Label = "File Deleted";
            m_msg.Body = e.ChangeType.ToString() + ": " + e.FullPath;

            m_mq.Send(m_msg);
        }

        /// <summary>
        /// Write file errors to the message queue
        /// </summary>
        /// <param name="source">FileSystemWatcher</param>
        /// <param name="e">FileWatch event information</param>
        private void m_fwatch_OnError(Object source, ErrorEventArgs e)
        {
            Message m_msg = new Message();
            m_msg.Label = "File Error";
            // The full exception text, including its stack trace, becomes the body.
            m_msg.Body = e.GetException().ToString();

            m_mq.Send(m_msg);
        }

        /// <summary>
        /// Write renamed files to the message queue
        /// </summary>
        /// <param name="source">FileSystemWatcher</param>
        /// <param name="e">FileWatch event information</param>
        private void m_fwatch_OnRenamed(Object source, RenamedEventArgs e)
        {
            Message m_msg = new Message();
            m_msg.Label = "File Renamed";
            // Body example: "File Renamed: C:\Temp\a.txt renamed to C:\Temp\b.txt".
            m_msg.Body = "File Renamed: " + e.OldFullPath + " renamed to " + e.FullPath;

            m_mq.Send(m_msg);
        }
    }
}
