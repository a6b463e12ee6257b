/*
 * Exercises the XA recovery monitor against QM1 on port 1414 and QM2 on 1415. Each recovery test
 * first leaves a syncpoint get prepared under an xid and disconnected, then runs StartRecovery. It
 * then checks that the unit is gone and that its message is back with a backout count of 1. Other
 * tests cover the private GetArguments parser, reached by reflection, and the dnetxa section of
 * the monitor assembly's config file. That file is shared, so its contents are saved for each test
 * and restored in Dispose.
 */
using System;
using System.Collections;
using System.IO;
using System.Reflection;
using IBM.WMQ;
using IBM.WMQ.Nmqi;
using Xunit;

namespace WmqDotnetXAMonitor.Tests
{
    /// <summary>The XA monitor against the queue manager stand-ins QM1 (127.0.0.1:1414) and QM2 (:1415).</summary>
    public class XAMonitorTests : IDisposable
    {
        /// <summary>
        /// This is the monitor assembly's own .config file, which MQDnetAppConfigReader reads and
        /// the config test overwrites.
        /// </summary>
        private static readonly string Config = typeof(MQMonitor).Assembly.Location + ".config";
        private readonly string savedConfig = File.Exists(Config) ? File.ReadAllText(Config) : null;
        private readonly StringWriter console = new StringWriter();

        public XAMonitorTests()
        {
            Console.SetOut(console);
        }

        public void Dispose()
        {
            // xUnit calls Dispose after each test. A file that did not exist before is deleted, so
            // later command-line tests don't read settings left behind by the config test.
            if (savedConfig == null) File.Delete(Config); else File.WriteAllText(Config, savedConfig);
        }

        private static bool GetArguments(MQMonitor monitor, params string[] args)
        {
            try
            {
                // Unwrapping TargetInvocationException lets Assert.Throws see the
                // WmqDotnetXAMonitorException that the method raised.
                return (bool)typeof(MQMonitor).GetMethod("GetArguments", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(monitor, new object[] { args });
            }
            catch (TargetInvocationException e)
            {
                throw e.InnerException;
            }
        }

        private static WmqDotnetXAMonitorException Refused(params string[] args)
        {
            return Assert.Throws<WmqDotnetXAMonitorException>(() => GetArguments(new MQMonitor(), args));
        }

        /// <summary>Leaves a syncpoint get of one message in doubt under xid on the queue manager at port.</summary>
        private static void LeaveInDoubt(int port, string qmName, string xid)
        {
            var qm = new MQQueueManager(qmName, "127.0.0.1", port, "SYSTEM.DEF.SVRCONN");
            MQQueue queue = qm.AccessQueue("TEST.XA", MQC.MQOO_INPUT_SHARED | MQC.MQOO_OUTPUT);
            var message = new MQMessage();
            // The message carries the xid as its text, so AssertMessageBack can tell which unit's
            // message returned.
            message.WriteString(xid);
            queue.Put(message, new MQPutMessageOptions());
            queue.Get(new MQMessage(), new MQGetMessageOptions { Options = MQC.MQGMO_SYNCPOINT });
            qm.Prepare(xid);
            qm.Disconnect();
        }

        private static void AssertMessageBack(int port, string xid)
        {
            var qm = new MQQueueManager("", "127.0.0.1", port, "SYSTEM.DEF.SVRCONN");
            // No units may remain in doubt, and the message must be back with count 1. A commit
            // would have removed it, so this shows the unit was rolled back.
            Assert.Empty(qm.InDoubtUnits());
            var message = new MQMessage();
            qm.AccessQueue("TEST.XA", MQC.MQOO_INPUT_SHARED).Get(message, new MQGetMessageOptions());
            Assert.Equal(xid, message.ReadString(xid.Length));
            Assert.Equal(1, message.BackoutCount);
            qm.Disconnect();
        }

        [Fact]
        public void RecoversTheUnitsInDoubtOfOneAddress()
        {
            LeaveInDoubt(1414, "QM1", "xa-one");
            var monitor = new MQMonitor();
            Assert.True(GetArguments(monitor, "-n", "127.0.0.1(1414)", "-c", "SYSTEM.DEF.SVRCONN", "-m", "QM1"));
            monitor.StartRecovery();
            Assert.Contains("Unit of work xa-one at 127.0.0.1(1414) was in doubt and has been rolled back.", console.ToString());
            AssertMessageBack(1414, "xa-one");
        }

        [Fact]
        public void RecoversEachAddressOfACommaList()
        {
            LeaveInDoubt(1414, "QM1", "xa-first");
            LeaveInDoubt(1415, "QM2", "xa-second");
            var monitor = new MQMonitor();
            // Both addresses in the comma list are recovered, including the one at 1415 that holds
            // QM2, although -m names QM1.
            Assert.True(GetArguments(monitor, "-n", "127.0.0.1(1414),127.0.0.1(1415)", "-c", "SYSTEM.DEF.SVRCONN", "-m", "QM1"));
            monitor.StartRecovery();
            AssertMessageBack(1414, "xa-first");
            AssertMessageBack(1415, "xa-second");
        }

        [Fact]
        public void ReadsTheDnetxaSectionOfTheConfigFile()
        {
            const string template = @"<?xml version=""1.0""?>
<configuration>
  <configSections>
    <sectionGroup name=""IBM.WMQ""><section name=""dnetxa"" type=""System.Configuration.AppSettingsSection, System.Configuration""/></sectionGroup>
  </configSections>
  <IBM.WMQ><dnetxa>
    <add key=""ConnectionName"" value=""127.0.0.1(1414)""/>
    <add key=""ChannelName"" value=""SYSTEM.DEF.SVRCONN""/>
    <add key=""QueueManagerName"" value=""""/>
    <add key=""{0}"" value=""x""/>
  </dnetxa></IBM.WMQ>
</configuration>";
            File.WriteAllText(Config, string.Format(template, "SSLCipherSpec"));
            Hashtable settings = MQDnetAppConfigReader.ReadFromAppConfig();
            // Keys come back with their first letter lowercased, and QueueManagerName, whose value
            // is empty, is left out.
            Assert.Equal("127.0.0.1(1414)", settings["connectionName"]);
            Assert.Equal("SYSTEM.DEF.SVRCONN", settings["channelName"]);
            Assert.Equal("x", settings["sslCipherSpec"]);
            Assert.False(settings.ContainsKey("queueManagerName"));
            // With the config file in place, -n alone is accepted without -c.
            Assert.True(GetArguments(new MQMonitor(), "-n", "ignored"));

            // An unknown key is refused like an unexpected option, with the key as insert1.
            File.WriteAllText(Config, string.Format(template, "Colour"));
            var e = Assert.Throws<WmqDotnetXAMonitorException>(() => MQDnetAppConfigReader.ReadFromAppConfig());
            Assert.Equal(MQDotnetXAMonitorTools.xadmRC_UNEXPECTED_CMD_LINE_OPT, e.exceptionType);
            Assert.Equal("Colour", e.insert1);
        }

        [Fact]
        public void CommandLineIsParsedAndValidated()
        {
            Assert.Equal(MQDotnetXAMonitorTools.xadmRC_USAGE, Refused().exceptionType);

            WmqDotnetXAMonitorException missing = Refused("-c", "SYSTEM.DEF.SVRCONN");
            Assert.Equal(MQDotnetXAMonitorTools.xadmRC_MISSING_CMD_LINE_OPT, missing.exceptionType);
            Assert.Equal("ConnectionName", missing.insert1);
            // With -n given and no -c, the missing option is reported as "Channel Name".
            Assert.Equal("Channel Name", Refused("-n", "127.0.0.1(1414)", "-i").insert1);

            // An empty -k value is refused as unexpected and reported under SSLKEYREPOSITORY.
            WmqDotnetXAMonitorException empty = Refused("-n", "127.0.0.1(1414)", "-c", "X", "-k", "");
            Assert.Equal(MQDotnetXAMonitorTools.xadmRC_UNEXPECTED_CMD_LINE_OPT, empty.exceptionType);
            Assert.Equal("SSLKEYREPOSITORY", empty.insert1);

            // A second value after -n is invalid, and the unknown -z is unexpected.
            Assert.Equal(MQDotnetXAMonitorTools.xadmRC_INVALID_CMD_LINE_OPT, Refused("-n", "a", "b").exceptionType);
            Assert.Equal(MQDotnetXAMonitorTools.xadmRC_UNEXPECTED_CMD_LINE_OPT, Refused("-z", "a").exceptionType);

            // DisplayMessage writes the error message followed by the usage text.
            empty.DisplayMessage();
            Assert.Contains("AMQ8371: The command line option 'SSLKEYREPOSITORY' is not expected.", console.ToString());
            Assert.Contains("AMQ8384: Usage: WmqDotnetXAMonitor", console.ToString());
        }
    }
}
