/*
 * Drives TestService through Host. Each test starts the service on a service-main thread, sends
 * control codes straight to the handler, and checks the recorded callbacks and
 * Module1.GetServiceMode(); Start waits for that mode to reach 4. Tests that leave the service
 * running end with control 1 and a join, so the next test begins with no service thread left over.
 * The last test calls the command-line parser directly, with no service running.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;
using Ralnorix.ServiceToolkit;
using Xunit;

namespace ServiceToolkit.Tests
{
    public class HostTests
    {
        [Fact]
        public void StartRunsOnStartAndStopEndsInStopped()
        {
            TestService service = new TestService();
            Thread main = Host.Start(service, ServiceControls.svcStop);
            Assert.Equal(1, service.Count("OnStart"));
            // Control 1 is accepted and returns 0. The main thread then ends by itself, and the
            // mode reads 1.
            Assert.Equal(0u, Host.Control(1u));
            Assert.True(main.Join(5000));
            Assert.Equal(1, Module1.GetServiceMode());
            Assert.Equal(1, service.Count("OnStop"));
        }

        [Fact]
        public void PauseThenContinue()
        {
            TestService service = new TestService();
            Thread main = Host.Start(service, ServiceControls.svcStop | ServiceControls.svcPauseAndContinue);
            Host.Control(2u);
            // Pause moves the mode to 7 and continue brings it back to 4, with one callback for
            // each step.
            Assert.Equal(7, Module1.GetServiceMode());
            Host.Control(3u);
            Assert.Equal(4, Module1.GetServiceMode());
            Assert.Equal(new[] { "OnStart", "OnPause", "OnContinue" }, service.Calls.ToArray());
            Host.Control(1u);
            main.Join(5000);
        }

        [Fact]
        public void ShutdownCallsOnShutdownAndStops()
        {
            TestService service = new TestService();
            Thread main = Host.Start(service, ServiceControls.svcStop | ServiceControls.svcShutdown);
            // Shutdown ends the service through OnShutdown alone; OnStop is never called.
            Host.Control(5u);
            Assert.True(main.Join(5000));
            Assert.Equal(1, service.Count("OnShutdown"));
            Assert.Equal(0, service.Count("OnStop"));
        }

        [Fact]
        public void ControlNotAcceptedChangesNothing()
        {
            TestService service = new TestService();
            Thread main = Host.Start(service, ServiceControls.svcStop);
            // Codes that are not in the accepted controls return 120, and neither the mode nor the
            // call list changes.
            Assert.Equal(120u, Host.Control(2u));
            Assert.Equal(120u, Host.Control(5u));
            Assert.Equal(4, Module1.GetServiceMode());
            Assert.Equal(new[] { "OnStart" }, service.Calls.ToArray());
            Host.Control(1u);
            main.Join(5000);
        }

        [Fact]
        public void TimeOutDrivesOnTimerUntilZero()
        {
            TestService service = new TestService();
            Thread main = Host.Start(service, ServiceControls.svcStop);
            IdwServiceCtl ctl = Module1.ServiceCtl;
            ctl.TimeOut = 100;
            // A TimeOut of 100 ms makes the host call OnTimer again and again; setting it to 0
            // turns the calls off.
            Host.WaitFor(() => service.Count("OnTimer") >= 2);
            ctl.TimeOut = 0;
            // The 150 ms pause lets a tick already under way finish before the count is taken. The
            // next 400 ms must then add no calls.
            Thread.Sleep(150);
            int ticks = service.Count("OnTimer");
            Thread.Sleep(400);
            Assert.Equal(ticks, service.Count("OnTimer"));
            Host.Control(1u);
            main.Join(5000);
        }

        [Fact]
        public void StopServiceFromOnTimerEndsTheLoop()
        {
            TestService service = new TestService();
            // OnTimer stops the service itself, so the main thread ends in mode 1 and OnStop is
            // never called.
            service.Timer = c => c.StopService();
            Thread main = Host.Start(service, ServiceControls.svcStop);
            Module1.ServiceCtl.TimeOut = 50;
            Assert.True(main.Join(5000));
            Assert.Equal(1, Module1.GetServiceMode());
            Assert.Equal(0, service.Count("OnStop"));
        }

        [Fact]
        public void TimeOutAndTransitionTimeRules()
        {
            TestService service = new TestService();
            Thread main = Host.Start(service, ServiceControls.svcStop);
            IdwServiceCtl ctl = Module1.ServiceCtl;
            // A negative TimeOut is rejected with error 30117.
            Assert.Equal(30117, Assert.Throws<ServiceToolkitException>(() => ctl.TimeOut = -1).ErrorNumber);
            // Asking for more transition time while the service is running, not pending, fails
            // with 30520. A time of 0 raises an ArgumentException instead.
            ServiceToolkitException e = Assert.Throws<ServiceToolkitException>(() => ctl.UpdateTransitionTime(500));
            Assert.Equal(30520, e.ErrorNumber);
            Assert.Contains("pending", e.Message);
            Assert.Throws<ArgumentException>(() => ctl.UpdateTransitionTime(0));
            Host.Control(1u);
            main.Join(5000);
        }

        class LogoutService : TestService, IlanviLorice2
        {
            public void OnLogout(IdwServiceCtl c) { Calls.Add("OnLogout"); }
        }

        [Fact]
        public unsafe void SessionChangeCallsOnLogoutOnlyForLogoff()
        {
            LogoutService service = new LogoutService();
            Thread main = Host.Start(service, ServiceControls.svcStop);
            // Session-change control 14 with event 5 is refused with 120 and no callback. Event 6
            // calls OnLogout, returns 0 and leaves the service running.
            Assert.Equal(120u, Module1.HandlerExThunk(14u, 5u, null, null));
            Assert.Equal(0u, Module1.HandlerExThunk(14u, 6u, null, null));
            Assert.Equal(new[] { "OnStart", "OnLogout" }, service.Calls.ToArray());
            Assert.Equal(4, Module1.GetServiceMode());
            Host.Control(1u);
            main.Join(5000);
        }

        [Fact]
        public unsafe void GetParsedCommandsSplitsQuotedArguments()
        {
            int count;
            // The count covers all three arguments, and the middle one has its quotes removed.
            // Index 3 is past the end and gives null.
            sbyte* parsed = Module1.GetParsedCommands(Module1.GetFromBSTR("a \"b c\" d"), &count);
            Assert.Equal(3, count);
            Assert.Equal("b c", Marshal.PtrToStringAnsi(new IntPtr(Module1.GetParsedCommandValue(parsed, 1))));
            Assert.Equal("d", Marshal.PtrToStringAnsi(new IntPtr(Module1.GetParsedCommandValue(parsed, 2))));
            Assert.True(Module1.GetParsedCommandValue(parsed, 3) == null);
            // Empty quotes are an empty argument and leave the rest of the line alone.
            parsed = Module1.GetParsedCommands(Module1.GetFromBSTR("\"\" b"), &count);
            Assert.Equal(2, count);
            Assert.Equal("b", Marshal.PtrToStringAnsi(new IntPtr(Module1.GetParsedCommandValue(parsed, 1))));
        }
    }
}
