/*
 * Checks the file-watch code against the private FilesChanged message queue. Each test gets a
 * fresh temp folder, runs either the watcher or the whole service, then reads everything posted to
 * the queue and matches the labels and bodies. One test renames a file through libc so that the
 * watcher reports a rename. The other starts the service on a folder that does not exist and
 * expects an error message instead of a running watcher.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Messaging;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using lanviLor;
using Ralnorix.ServiceToolkit;
using Xunit;

namespace ServiceToolkit.Tests
{
    public class FileWatchTests
    {
        const string QueuePath = ".\\PRIVATE$\\FilesChanged";
        /// <summary>
        /// xUnit builds a new instance for each test, so the Guid gives every test its own folder.
        /// </summary>
        readonly string folder = Path.Combine(Path.GetTempPath(), "FileWatchTest" + Guid.NewGuid().ToString("N"));

        public FileWatchTests()
        {
            // Set in the constructor so it is in place before any watcher or service in the test
            // reads it.
            Environment.SetEnvironmentVariable("SERVICETOOLKIT_QUEUES", Path.Combine(folder, "queues"));
            Directory.CreateDirectory(Path.Combine(folder, "watched"));
        }

        static List<string> Drain()
        {
            MessageQueue queue = new MessageQueue(QueuePath) { Formatter = new XmlMessageFormatter(new[] { typeof(string) }) };
            List<string> messages = new List<string>();
            try
            {
                while (true)
                {
                    // Receive throws MessageQueueException once nothing arrives for 300 ms, and
                    // that is the only way out of the loop; each message is stored as "Label:
                    // Body".
                    Message message = queue.Receive(TimeSpan.FromMilliseconds(300));
                    messages.Add(message.Label + ": " + message.Body);
                }
            }
            catch (MessageQueueException)
            {
            }
            return messages;
        }

        // Mono's File.Move links and unlinks, which a watcher sees as created and deleted.
        [DllImport("libc")]
        static extern int rename(string oldpath, string newpath);

        [Fact]
        public void WatchQueuesCreatedAndRenamedFiles()
        {
            string watched = Path.Combine(folder, "watched");
            clsFileWatch watch = new clsFileWatch("*.*", watched, NotifyFilters.FileName);
            watch.EnableFileWatch = true;
            File.WriteAllText(Path.Combine(watched, "a.txt"), "x");
            // The pauses give the watcher time to post each event before the next step runs.
            Thread.Sleep(1000);
            Assert.Equal(0, rename(Path.Combine(watched, "a.txt"), Path.Combine(watched, "b.txt")));
            Thread.Sleep(1000);
            watch.EnableFileWatch = false;
            List<string> messages = Drain();
            // Only the first and last messages are checked, so other events posted between them do
            // not fail the test.
            Assert.Equal("File Created: Created: " + Path.Combine(watched, "a.txt"), messages[0]);
            Assert.Equal("File Renamed: File Renamed: " + Path.Combine(watched, "a.txt") + " renamed to " + Path.Combine(watched, "b.txt"), messages[messages.Count - 1]);
        }

        [Fact]
        public void StartWithMissingFolderPostsTheErrorAndDoesNotWatch()
        {
            Service service = new Service();
            Thread main = Host.Start(service, 0, new ServiceConfiguration(), Path.Combine(folder, "missing"));
            // A config is passed here, so Host.Start does not set m_Controls. The stop and
            // shutdown controls therefore come from the config, and pause (code 2) is refused with
            // 120.
            Assert.Equal((int)(ServiceControls.svcStop | ServiceControls.svcShutdown), Module1.m_Controls);
            Assert.Equal(120u, Host.Control(2u));
            clsFileWatch watch = (clsFileWatch)typeof(Service).GetField("m_FileWatch", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(service);
            Assert.False(watch.EnableFileWatch);
            List<string> messages = Drain();
            Assert.Equal(2, messages.Count);
            Assert.StartsWith("FileWatch Service path override: ", messages[0]);
            Assert.StartsWith("FileWatch Service Error occurred: File watching will not be enabled.", messages[1]);
            // Shutdown is one of the accepted controls, so it ends the service thread.
            Host.Control(5u);
            Assert.True(main.Join(5000));
        }
    }
}
