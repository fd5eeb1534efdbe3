/*
 * Tests load the plug-in assembly into a PhoneClient, drive it with call-status events and check
 * what it writes to its log and which notifier invocations it makes. The constructor points the
 * plug-in's registry settings at a fresh temporary folder and a shell-script notifier, and Dispose
 * removes those values and the folder. The notifier appends its arguments as one line per call to
 * calls.txt, which WaitForCalls polls. A test must call Load before raising events or before
 * SetNotifierPath, which works on the static instance that loading creates.
 */
using System;
using System.IO;
using System.Reflection;
using System.Threading;
using Microsoft.Win32;
using MyPhonePlugins;
using Xunit;
using Plugin = SELLATEC.ThreeCX.CommandLineAPIPlugin.CommandLineAPIPlugin.MyCommandLineAPIPlugin;

namespace SELLATEC.ThreeCX.CommandLineAPIPlugin.Tests
{
    /// <summary>
    /// Loads the plug-in through the phone-client stand-in. The tests share the registry keys and the
    /// plug-in's static instance, so they stay in this one class and never run in parallel.
    /// </summary>
    public class CommandLineAPIPluginTests : IDisposable
    {
        private const string UserKey = @"HKEY_CURRENT_USER\Software\3CX\CRM";
        private const string MachineKey = @"HKEY_LOCAL_MACHINE\Software\3CX\CRM";

        /// <summary>
        /// xUnit builds a new class instance for each test, so the GUID gives every test its own
        /// folder, log file and calls file.
        /// </summary>
        private readonly string folder = Path.Combine(Path.GetTempPath(), "CommandLineAPIPlugin.Tests." + Guid.NewGuid().ToString("N"));
        private readonly string logFolder;
        private readonly string notifier;
        private readonly string callsFile;
        private readonly PhoneClient client = new PhoneClient();

        public CommandLineAPIPluginTests()
        {
            Directory.CreateDirectory(folder);
            // This folder is not created here, so reading Log only works if loading the plug-in
            // creates the path itself.
            logFolder = Path.Combine(folder, "logs", "made on demand");
            callsFile = Path.Combine(folder, "calls.txt");
            notifier = Path.Combine(folder, "notify.sh");
            // Each run of the script appends its arguments to calls.txt, so the number of lines in
            // that file equals the number of invocations.
            File.WriteAllText(notifier, "#!/bin/sh\necho \"$@\" >> '" + callsFile + "'\n");
            // The script gets execute permission and the wait blocks until chmod has finished, so
            // the script is runnable before any test starts it.
            System.Diagnostics.Process.Start("chmod", "+x \"" + notifier + "\"").WaitForExit();
            Registry.SetValue(UserKey, "CommandLineAPILogPath", logFolder);
            Registry.SetValue(UserKey, "CommandLineAPILogLevel", "AllEvents");
            Registry.SetValue(MachineKey, "CallNotifierPath", notifier);
        }

        public void Dispose()
        {
            // Passing false to DeleteValue lets cleanup succeed when a test has already removed a
            // value or never caused it to be read.
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(@"Software\3CX\CRM", true))
            {
                key.DeleteValue("CommandLineAPILogPath", false);
                key.DeleteValue("CommandLineAPILogLevel", false);
            }
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\3CX\CRM", true))
                key?.DeleteValue("CallNotifierPath", false);
            Directory.Delete(folder, true);
        }

        private string Log => File.ReadAllText(Path.Combine(logFolder, "3CXCommandLineAPIPlugin.log"));

        private void Load()
        {
            client.LoadPlugins(typeof(Plugin).Assembly.Location);
        }

        private void Raise(CallState state, bool incoming, string id, string number)
        {
            client.RaiseCallStatusChanged(new CallStatus { State = state, Incoming = incoming, CallID = id, OtherPartyNumber = number });
        }

        /// <summary>Sets the notifier path on the loaded plug-in, as a valid licence would have left it.</summary>
        private static void SetNotifierPath(string path)
        {
            // The static field is null until Load has run, so calling this first would fail when
            // setting the instance field.
            object instance = typeof(Plugin).GetField("instance", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            typeof(Plugin).GetField("callNotifierPath", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(instance, path);
        }

        private string[] WaitForCalls(int count)
        {
            // The loop polls every 100 ms up to 100 times, about ten seconds. It returns whatever
            // lines exist then, or an empty array if no invocation ever wrote the file.
            for (int i = 0; i < 100 && (!File.Exists(callsFile) || File.ReadAllLines(callsFile).Length < count); i++)
                Thread.Sleep(100);
            return File.Exists(callsFile) ? File.ReadAllLines(callsFile) : new string[0];
        }

        [Fact]
        public void LoadLogsSettingsAndLicenseRefusalThenIgnoresCalls()
        {
            Load();
            Raise(CallState.Ringing, true, "1", "0123");

            string log = Log;
            Assert.Contains(typeof(Plugin).Assembly.Location + " version ", log);
            Assert.Contains(@"CommandLineAPILogPath found. " + "\r\n  Using path: " + logFolder + ".", log);
            Assert.Contains("Using Log Level: AllEvents.", log);
            Assert.Contains("Plugin invocations will call " + notifier + ".", log);
            Assert.Contains(" 4 - Error 101: Error loading license\r\nNo valid license. Plugin invocations will be ignored.", log);
            Assert.Contains("AllEvents: Ignoring call status change (Ringing) because callNotifierPath not set.", log);
            Assert.False(File.Exists(callsFile));
        }

        [Theory]
        [InlineData("CommandLineAPILogLevel", "Verbose", "Value 'Verbose' unknown (should be 'ImportantEvents' or 'AllEvents'). Will use default.\r\n  Using Log Level: ImportantEvents.")]
        [InlineData("CallNotifierPath", null, @"HKEY_LOCAL_MACHINE\Software\3CX\CRM\CallNotifierPath not defined. " + "\r\n  Plugin invocations will be ignored.")]
        [InlineData("CallNotifierPath", "/no/such/notifier", "However '/no/such/notifier' does not exist, so plugin invocations will be ignored.")]
        public void LoadReportsBadSettings(string name, string value, string expected)
        {
            // The notifier path is a machine setting and the log settings are user settings, so
            // each case writes to the key the plug-in reads it from.
            string key = name == "CallNotifierPath" ? MachineKey : UserKey;
            // A null value makes this case remove the notifier setting that the constructor wrote,
            // rather than write a new one.
            if (value == null)
                Registry.LocalMachine.OpenSubKey(@"Software\3CX\CRM", true).DeleteValue(name);
            else
                Registry.SetValue(key, name, value);

            Load();

            Assert.Contains(expected, Log);
        }

        [Fact]
        public void ImportantEventsLevelLeavesOutAllEventsLines()
        {
            // This overrides the AllEvents level that the constructor set.
            Registry.SetValue(UserKey, "CommandLineAPILogLevel", "ImportantEvents");
            Load();
            Raise(CallState.Ringing, true, "1", "0123");

            Assert.Contains("ImportantEvents: ", Log);
            Assert.DoesNotContain("AllEvents: ", Log);
        }

        [Fact]
        public void CallEventsStartTheNotifierBehindTheLicense()
        {
            Load();
            SetNotifierPath(notifier);

            Raise(CallState.Ringing, true, "11", "+33 (1) 23");
            // Waiting after each raise keeps the appended lines in the order the events were
            // raised, so the final comparison is deterministic.
            Assert.Single(WaitForCalls(1));
            Raise(CallState.Undefined, true, "12", "0123");
            Raise(CallState.Connected, false, "13", "0456");
            // Reaching two lines after three raises shows that the Undefined event started no
            // notifier.
            Assert.Equal(2, WaitForCalls(2).Length);
            Raise(CallState.Disconnected, false, "14", "0456");

            Assert.Equal(new[] { "/N:S /C:+33123 /T:I /I:11", "/N:C /C:0456 /T:O /I:13", "/N:E /C:0456 /T:O /I:14" }, WaitForCalls(3));
            Assert.Contains("AllEvents: Unhandled call state 'Undefined'received. Ignoring.", Log);
        }

        [Fact]
        public void NotifierThatNoLongerExistsLogsTheFailure()
        {
            Load();
            SetNotifierPath(notifier);
            // Deleting the script after its path is set makes the next invocation fail, so the
            // test can check the failure log line with the full arguments.
            File.Delete(notifier);

            Raise(CallState.Dialing, false, "21", "0123");

            Assert.Contains("ImportantEvents: Failed to invoke " + notifier + " /N:S /C:0123 /T:O /I:21 \r\n  ", Log);
        }
    }
}
