/*
 * Checks installation against the file-based service entries that SERVICETOOLKIT_SERVICES points
 * to. The constructor sends that variable and the queues variable to a fresh temp folder, and
 * Entry reads the key=value lines written for a service. TestConfig supplies the settings the
 * entry should reflect. The lanviLor assembly path lets Main install and run the file-watch
 * service from its own command-line arguments.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using Ralnorix.ServiceToolkit;
using Xunit;

namespace ServiceToolkit.Tests
{
    public class TestConfig : IlanviLorConfig
    {
        /// <summary>
        /// The NUL splits the text, and only the part before it appears as the DisplayName.
        /// </summary>
        public string GetDescription() { return "Test Service\0A service of the tests"; }
        public void GetVersion(ref int MajorVersion, ref int MinorVersion) { }
        public bool InteractWithDesktop() { return true; }
        public bool AutoStart() { return true; }
        public string ServiceDependencies() { return "Alpha; Beta"; }
        public string ServiceAccount() { return "NT AUTHORITY\\Сетевая служба"; }
        public string ServiceAccountPassword() { return "secret"; }
        public ServiceControls ControlsAccepted() { return ServiceControls.svcStop; }
        public void DefaultTimes(ref int DefaultStartTime, ref int DefaultStopTime, ref int DefaultPauseTime, ref int DefaultContinueTime) { }
        public bool IgnoreStartupErrors() { return true; }
    }

    public class InstallTests
    {
        /// <summary>
        /// Passed first in the argument arrays given to Main.
        /// </summary>
        static readonly string lanviLor = typeof(lanviLor.Service).Assembly.Location;

        public InstallTests()
        {
            string folder = Path.Combine(Path.GetTempPath(), "ServicesTest" + Guid.NewGuid().ToString("N"));
            Environment.SetEnvironmentVariable("SERVICETOOLKIT_SERVICES", folder);
            Environment.SetEnvironmentVariable("SERVICETOOLKIT_QUEUES", folder);
        }

        static string[] Entry(string name)
        {
            return File.ReadAllLines(Module1.ServiceFile(name));
        }

        [Fact]
        public unsafe void InstallWritesTheConfigurationOnceAndUninstallRemovesIt()
        {
            Module1.InitModule("TestService", new TestService(), new TestConfig());
            Assert.Equal(0, Module1.Install(Module1._Module, "/services/test.dll", "one two"));
            Assert.Equal(1, Module1.IsServiceInstalled(Module1._Module));
            string[] entry = Entry("TestService");
            Assert.Contains("DisplayName=Test Service", entry);
            // 272 is 16, the type the file-watch install gets, plus 256 for InteractWithDesktop
            // returning true. StartType 2 and ErrorControl 0 are expected because AutoStart and
            // IgnoreStartupErrors return true.
            Assert.Contains("ServiceType=272", entry);
            Assert.Contains("StartType=2", entry);
            Assert.Contains("ErrorControl=0", entry);
            // The space after the semicolon in "Alpha; Beta" is dropped from the dependency list.
            Assert.Contains("Dependencies=Alpha;Beta", entry);
            Assert.Contains("ServiceStartName=NT AUTHORITY\\Сетевая служба", entry);
            // The binary path is quoted and followed by -service and then the install parameters.
            Assert.Contains(entry, l => l.StartsWith("BinaryPathName=") && l.EndsWith("\"/services/test.dll\" -service one two"));
            // A second install under the same name returns 1, and so does uninstalling once
            // nothing is installed.
            Assert.Equal(1, Module1.Install(Module1._Module, "/services/test.dll", null));
            Assert.Equal(0, Module1.Uninstall(Module1._Module));
            Assert.Equal(0, Module1.IsServiceInstalled(Module1._Module));
            Assert.Equal(1, Module1.Uninstall(Module1._Module));
        }

        [Fact]
        public void FileWatchInstallsAsDemandStartWithNormalErrors()
        {
            // With no extra parameters, the file-watch entry is expected as demand start (3),
            // normal errors (1), type 16 and no dependencies.
            Assert.Equal(0, Module1.Main(new[] { lanviLor, "-install" }));
            string[] entry = Entry("lanviLor");
            Assert.Contains("StartType=3", entry);
            Assert.Contains("ErrorControl=1", entry);
            Assert.Contains("ServiceType=16", entry);
            Assert.Contains("Dependencies=", entry);
        }

        [Fact]
        public unsafe void GetDependencyStringMakesADoubleNulBlock()
        {
            sbyte* block = Module1.GetDependencyString("a;b");
            // Each name is NUL-terminated and one more NUL closes the block, so "a;b" gives 97 0
            // 98 0 0.
            Assert.Equal(new sbyte[] { 97, 0, 98, 0, 0 }, Enumerable.Range(0, 5).Select(i => block[i]).ToArray());
            // A list made only of blanks and separators gives a null pointer, just as a null list
            // does.
            Assert.True(Module1.GetDependencyString(" ; ") == null);
            Assert.True(Module1.GetDependencyString(null) == null);
        }

        [Fact]
        public void DispatcherRunsAnInstalledServiceUntilStopped()
        {
            // Before the service is installed, -service returns 1.
            Assert.Equal(1, Module1.Main(new[] { lanviLor, "-service" }));
            Assert.Equal(0, Module1.Main(new[] { lanviLor, "-install", "watch", "this" }));
            int exitCode = -1;
            Thread dispatcher = new Thread(() => exitCode = Module1.Main(new[] { lanviLor, "-service", "watch", "this" }));
            dispatcher.Start();
            // Main blocks in the dispatcher until the service stops. It therefore runs on its own
            // thread while the test waits for mode 4.
            Host.WaitFor(() => Module1.GetServiceMode() == 4);
            // The arguments after -service are joined with a single space.
            Assert.Equal("watch this", Module1.ServiceCtl.InstallParameters);
            Assert.Equal(0u, Host.Control(1u));
            Assert.True(dispatcher.Join(5000));
            Assert.Equal(0, exitCode);
            Assert.Equal(1, Module1.GetServiceMode());
        }
    }
}
