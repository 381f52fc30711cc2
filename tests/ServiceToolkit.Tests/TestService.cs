/*
 * Supplies the test double and the driver that the other test classes share. TestService logs each
 * callback it receives, and Host sets up Module1 around it and sends it controls. The tests touch
 * Module1's static state and environment variables, which is why the assembly turns off parallel
 * test runs.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using Ralnorix.ServiceToolkit;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ServiceToolkit.Tests
{
    /// <summary>
    /// The service author's part: records each callback it gets.
    /// </summary>
    public class TestService : IlanviLorice
    {
        public readonly List<string> Calls = new List<string>();
        /// <summary>
        /// Optional hook that runs after OnTimer is recorded, letting a test act on the control
        /// object from inside the timer.
        /// </summary>
        public Action<IdwServiceCtl> Timer;
        /// <summary>
        /// Each WaitComplete adds its id, type and index as one array.
        /// </summary>
        public readonly List<int[]> Waits = new List<int[]>();

        /// <summary>
        /// Callbacks arrive on the service's threads while tests read the list, so both writes and
        /// Count lock it.
        /// </summary>
        void Record(string call) { lock (Calls) { Calls.Add(call); } }
        public int OnStart(IdwServiceCtl c) { Record("OnStart"); return 0; }
        public void OnTimer(IdwServiceCtl c) { Record("OnTimer"); Timer?.Invoke(c); }
        public int OnStop(IdwServiceCtl c) { Record("OnStop"); return 0; }
        public int OnPause(IdwServiceCtl c) { Record("OnPause"); return 0; }
        public int OnContinue(IdwServiceCtl c) { Record("OnContinue"); return 0; }
        public int OnShutdown(IdwServiceCtl c, ref bool StopPending) { Record("OnShutdown"); return 0; }
        public void OnUserControlCode(IdwServiceCtl c, short code) { Record("OnUserControlCode " + code); }
        public void WaitComplete(IdwServiceCtl c, int id, int type, int index) { lock (Waits) { Waits.Add(new[] { id, type, index }); } }
        public void OnParamChange(IdwServiceCtl c) { Record("OnParamChange"); }
        public bool OnDeviceEvent(IdwServiceCtl c, int t, int d) { return false; }
        public bool OnHardwareProfileChange(IdwServiceCtl c, int t, int d) { return false; }
        public bool OnPowerRequest(IdwServiceCtl c, int m, int f) { return false; }

        public int Count(string call) { lock (Calls) { return Calls.FindAll(c => c == call).Count; } }
    }

    /// <summary>
    /// Runs a service through the host's module block and service main routine, as the
    /// simulator does, without the window.
    /// </summary>
    public static class Host
    {
        internal static unsafe Thread Start(IlanviLorice service, ServiceControls controls, IlanviLorConfig config = null, string parameter = null)
        {
            Module1.InitModule("TestService", service, config);
            // When a config is given, m_Controls is left alone and the controls argument is
            // ignored.
            if (config == null)
            {
                Module1.m_Controls = (int)controls;
            }
            // Allocates two 8-byte pointer slots. The first points 68 bytes into the module block,
            // and the second points to the parameter string.
            long argv = (long)Module1.@new(16u);
            ((sbyte**)argv)[0] = (sbyte*)((long)Module1._Module + 68L);
            ((sbyte**)argv)[1] = Module1.GetFromBSTR(parameter);
            // argc tells the service main whether the second slot is in use; without a parameter
            // it counts only the first.
            uint argc = parameter == null ? 1u : 2u;
            Thread main = new Thread(() => Module1.ServiceMainThunk(argc, (sbyte**)argv));
            main.Start();
            // Start returns only once the mode reaches 4, so a test can send controls right away.
            WaitFor(() => Module1.GetServiceMode() == 4);
            return main;
        }

        internal static unsafe uint Control(uint code)
        {
            // Sends the code to the handler with event type 0 and no event data, and returns
            // whatever the handler returns.
            return Module1.Handler(Module1._Module, code, 0u, null, null);
        }

        internal static void WaitFor(Func<bool> condition)
        {
            // Polls every 25 ms for at most 200 tries, about five seconds, then asserts, so a
            // condition that is never met fails the test.
            for (int i = 0; i < 200 && !condition(); i++)
            {
                Thread.Sleep(25);
            }
            Assert.True(condition());
        }
    }
}
