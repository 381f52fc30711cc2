using System;
using System.IO;
using System.Linq;
using System.Runtime.Remoting.Activation;
using System.Threading;
using Ralnorix.ServiceToolkit;
using Xunit;

namespace ServiceToolkit.Tests
{
    public class TestClient : MarshalByRefObject, IdwServiceClient
    {
        /// <summary>
        /// Static, because the client the service connects is built by remote activation rather
        /// than by the test.
        /// </summary>
        public static object ConnectedWith;
        public void OnConnect(object ServiceObject) { ConnectedWith = ServiceObject; }
        public void OnDisconnect(object ServiceObject) { }
        public void OnStop(object ServiceObject) { }
        public void ExecuteBackground() { }
        public int Answer() { return 42; }
    }

    /// <summary>
    /// The remote caller, in an application domain of its own.
    /// </summary>
    public class RemoteCaller : MarshalByRefObject
    {
        public int CreateAndCall(string url)
        {
            // One instance comes by client activation at the URL, the other by a well-known lookup
            // at the URL plus the type's full name; each answers 42, so 84 shows that both paths
            // reached the service.
            return ((TestClient)Activator.CreateInstance(typeof(TestClient), null, new object[] { new UrlAttribute(url) })).Answer()
                + ((TestClient)Activator.GetObject(typeof(TestClient), url + "/" + typeof(TestClient).FullName)).Answer();
        }
    }

    public class ControlObjectTests : IDisposable
    {
        readonly TestService service = new TestService();
        readonly Thread main;
        readonly IdwServiceCtl ctl;

        public ControlObjectTests()
        {
            main = Host.Start(service, ServiceControls.svcStop | ServiceControls.svcPauseAndContinue);
            ctl = Module1.ServiceCtl;
        }

        public void Dispose()
        {
            Host.Control(1u);
            main.Join(5000);
        }

        [Fact]
        public void WaitCompleteTellsSignalledHandleAndTimeOut()
        {
            ManualResetEvent first = new ManualResetEvent(false), second = new ManualResetEvent(false);
            // waitAll is false, so signalling only the second handle completes the wait; the
            // service records id, result and handle index, here index 1.
            int id = ctl.SetWaitOperation(new WaitHandle[] { first, second }, false, 5000);
            second.Set();
            Host.WaitFor(() => service.Waits.Count == 1);
            Assert.Equal(new[] { id, CWaitClass.WAIT_OBJECT_0, 1 }, service.Waits[0]);
            // Nothing signals this handle, so the 50 ms timeout yields WAIT_TIMEOUT with index 0.
            int timedOut = ctl.SetWaitOperation(new WaitHandle[] { first }, false, 50);
            Host.WaitFor(() => service.Waits.Count == 2);
            Assert.Equal(new[] { timedOut, CWaitClass.WAIT_TIMEOUT, 0 }, service.Waits[1]);
            // Once both operations have completed, the shared wait list is gone.
            Assert.Null(Module1.m_WaitList);
            // An array of 64 handles is refused with error 30118.
            Assert.Equal(30118, Assert.Throws<ServiceToolkitException>(() => ctl.SetWaitOperation(new WaitHandle[64], false, 0)).ErrorNumber);
        }

        [Fact]
        public void ClearWaitOperationStopsTheCallback()
        {
            ManualResetEvent signal = new ManualResetEvent(false);
            int id = ctl.SetWaitOperation(new WaitHandle[] { signal }, false, -1);
            // Clearing an id that was never issued must not disturb the real operation.
            ctl.ClearWaitOperation(id + 1000);
            ctl.ClearWaitOperation(id);
            signal.Set();
            // The 200 ms pause gives a wrongly kept callback time to arrive before the check.
            Thread.Sleep(200);
            Assert.Empty(service.Waits);
        }

        [Fact]
        public void ReportEvent2WritesTheEventAndRefusesAnUnnamedSource()
        {
            string folder = Path.Combine(Path.GetTempPath(), "EventLogTest" + Guid.NewGuid().ToString("N"));
            Environment.SetEnvironmentVariable("SERVICETOOLKIT_EVENTLOG", folder);
            ctl.ReportEvent2("TestSource", EventReportTypes.svcEventlogWarning, 3, 1001, new[] { "first", "second" }, new byte[] { 1, 255 });
            ctl.ReportEvent(EventReportTypes.svcEventlogError, "by name", null);
            string[] lines = File.ReadAllLines(Path.Combine(folder, "Application.log"));
            // Skip(1) drops the timestamp; the bytes 1 and 255 are written as hex "01ff".
            Assert.Equal(new[] { "TestSource", "2", "3", "1001", "first|second", "01ff" }, lines[0].Split('\t').Skip(1));
            // ReportEvent writes under the service's own name, with category 0, id 0 and no data.
            Assert.Equal(new[] { "TestService", "1", "0", "0", "by name", "" }, lines[1].Split('\t').Skip(1));
            Assert.Equal(unchecked((int)0x80070057), Assert.Throws<ServiceToolkitException>(() => ctl.ReportEvent2("", EventReportTypes.svcEventlogError, 0, 1, null, null)).ErrorNumber);
        }

        [Fact]
        public void MessageSourceReceivesEachControlUntilDisposed()
        {
            ServiceMessageSource source = (ServiceMessageSource)ctl.GetStateCoderMessageSource();
            // Controls 2 and 3 are pause and continue; the source queues them in that order.
            Host.Control(2u);
            Host.Control(3u);
            Assert.True(source.MessageReadySignal.WaitOne(0));
            Assert.Equal(SCMessageType.Pause, ((ISCMessage)source.RetrieveMessage()).MessageType);
            Assert.Equal(SCMessageType.Continue, ((ISCMessage)source.RetrieveMessage()).MessageType);
            Assert.Null(source.RetrieveMessage());
            // Once the queue is drained, the ready signal is reset.
            Assert.False(source.MessageReadySignal.WaitOne(0));
            source.Dispose();
            Host.Control(2u);
            Assert.False(Module1.m_MessageSources.Contains(source));
            // Continuing again leaves the service running, so Dispose can stop it.
            Host.Control(3u);
        }

        [Fact]
        public void RemoteCallersReachRegisteredObjects()
        {
            Module1.StartRemoting();
            ctl.RegisterClientObjectName(typeof(TestClient).FullName);
            ctl.RegisterApplicationObject(new TestClient());
            AppDomain remote = AppDomain.CreateDomain("RemoteCaller", null, AppDomain.CurrentDomain.SetupInformation);
            RemoteCaller caller = (RemoteCaller)remote.CreateInstanceAndUnwrap(typeof(RemoteCaller).Assembly.FullName, typeof(RemoteCaller).FullName);
            Assert.Equal(84, caller.CreateAndCall("tcp://127.0.0.1:18085"));
            Assert.Same(service, TestClient.ConnectedWith);
            AppDomain.Unload(remote);
        }

        [Fact]
        public void DeviceNotificationsAreTakenBackAtStop()
        {
            CServiceCtl control = (CServiceCtl)ctl;
            int handle = ctl.RegisterDeviceNotification(5);
            Assert.NotEqual(0, handle);
            ctl.UnregisterDeviceNotifcation(handle);
            Assert.Empty(control.m_DeviceNotifications);
            ctl.RegisterDeviceNotification(5);
            // The handle registered here is never unregistered by the test, so only the stop can
            // clear it.
            Host.Control(1u);
            main.Join(5000);
            Assert.Empty(control.m_DeviceNotifications);
        }

        [Fact]
        public void GetInteractiveUserNamesTheCurrentUser()
        {
            string domain = null;
            Assert.Equal(Environment.UserName, ctl.GetInteractiveUser(ref domain));
            Assert.False(string.IsNullOrEmpty(domain));
        }
    }
}
