/*
 * Runs runmqdnm's monitor in process against QM1 and checks several paths. Messages reach the
 * trigger class named by -c and are committed. Failing messages go to the backout or dead-letter
 * queue once their backout count reaches the queue's threshold. COM+ transactional triggers can
 * abort and retry, and a trigger message can carry the options. Option, name and assembly errors
 * give their message and exit code. Monitor calls ParseCommandLine, InitInstance and MonitorQueue
 * in that order, while Main reaches the non-public entry point to get exit codes. The constructor
 * resets the static return code, the recorded messages and the captured console.
 */
using System;
using System.IO;
using System.Reflection;
using System.Text;
using IBM.WMQ;
using Xunit;

namespace runmqdnm.Tests
{
    /// <summary>runmqdnm's own classes against the queue manager stand-in QM1 on 127.0.0.1:1414.</summary>
    public class MonitorTests
    {
        /// <summary>
        /// The constructor makes this the current directory, so "-a runmqdnm.Tests.dll" is found by
        /// its bare name.
        /// </summary>
        private static readonly string Here = Path.GetDirectoryName(typeof(MonitorTests).Assembly.Location);
        private readonly StringWriter console = new StringWriter();

        public MonitorTests()
        {
            // The monitor takes its client connection from MQSERVER as
            // channel/transport/address(port); one test points it at port 1 to get exit 40.
            Environment.SetEnvironmentVariable("MQSERVER", "SYSTEM.DEF.SVRCONN/TCP/127.0.0.1(1414)");
            Directory.SetCurrentDirectory(Here);
            // applicationRC is static and becomes the exit code, so a code left by an earlier test
            // would change later results.
            DotNetMonitorBaseObject.applicationRC = 0;
            RecordingTrigger.Seen.Clear();
            Console.SetOut(console);
        }

        /// <summary>
        /// The checks that follow run as soon as MonitorQueue returns, so they rely on it coming
        /// back once the queue has been dealt with.
        /// </summary>
        private static DotNetMonitorApp Monitor(string queue, Type trigger)
        {
            var app = new DotNetMonitorApp();
            Assert.Equal(0u, app.ParseCommandLine(new[] { "-m", "QM1", "-q", queue, "-a", "runmqdnm.Tests.dll", "-c", trigger.FullName, "-t", "1" }));
            Assert.Equal(0u, app.InitInstance());
            app.MonitorQueue();
            return app;
        }

        private static int Main(params string[] args)
        {
            // The args array is wrapped in an object array so reflection passes it as Main's
            // single parameter. The result is the exit code, which is the application return code
            // less 28672.
            return (int)typeof(runmqdnm).GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { args });
        }

        private static void Put(string queueName, params string[] texts)
        {
            var qm = new MQQueueManager("QM1");
            MQQueue queue = qm.AccessQueue(queueName, MQC.MQOO_OUTPUT);
            foreach (string text in texts)
            {
                var message = new MQMessage { Format = MQC.MQFMT_STRING, Persistence = MQC.MQPER_PERSISTENT };
                message.WriteString(text);
                queue.Put(message, new MQPutMessageOptions());
            }
            qm.Disconnect();
        }

        /// <summary>
        /// Returns null instead of throwing when the queue is empty, and disconnects in every case.
        /// </summary>
        private static MQMessage Get(string queueName)
        {
            var qm = new MQQueueManager("QM1");
            var message = new MQMessage();
            try
            {
                qm.AccessQueue(queueName, MQC.MQOO_INPUT_AS_Q_DEF).Get(message, new MQGetMessageOptions());
                return message;
            }
            catch (MQException e) when (e.ReasonCode == MQC.MQRC_NO_MSG_AVAILABLE)
            {
                return null;
            }
            finally
            {
                qm.Disconnect();
            }
        }

        [Fact]
        public void MessagesGoToTheTriggerClassAndAreCommitted()
        {
            Put("MONITOR.QUEUE", "a", "b", "c");
            Monitor("MONITOR.QUEUE", typeof(RecordingTrigger));
            // Sorting makes the check independent of the order in which Execute calls were
            // recorded. Each entry is text/backout count/parameter, and the parameter is empty
            // because no -u is given.
            RecordingTrigger.Seen.Sort();
            Assert.Equal(new[] { "a/0/", "b/0/", "c/0/" }, RecordingTrigger.Seen);
            Assert.Null(Get("MONITOR.QUEUE"));
            Assert.Equal(0u, DotNetMonitorBaseObject.applicationRC);
            // On the empty queue the one getter, in the high-water slot 0, ends inactive.
            Assert.Equal(DotNetMonitorApp.state.INACTIVE, Monitor("MONITOR.QUEUE", typeof(RecordingTrigger)).GetThreadState(0));
        }

        [Fact]
        public void FailingTriggerBacksOutThenBackoutQueueTakesTheMessage()
        {
            Put("MONITOR.QUEUE", "bad");
            // The first run's trigger throws, so the get is backed out and the message stays with
            // count 1. The second run finds the count at the queue's threshold of 1 and moves the
            // message to MONITOR.BACKOUT, as AMQ8382 reports.
            Monitor("MONITOR.QUEUE", typeof(ThrowingTrigger));
            Assert.Contains("the trigger class failed", console.ToString());
            Monitor("MONITOR.QUEUE", typeof(ThrowingTrigger));
            Assert.Contains("AMQ8382: A message of queue 'MONITOR.QUEUE' reached the backout threshold 1 and was moved to queue 'MONITOR.BACKOUT'.", console.ToString());
            Assert.Null(Get("MONITOR.QUEUE"));
            MQMessage moved = Get("MONITOR.BACKOUT");
            Assert.Equal("bad", moved.ReadString(3));
        }

        [Fact]
        public void WithoutBackoutQueueTheDeadLetterQueueTakesItBehindAHeader()
        {
            Put("MONITOR.NOBACKOUT", "dead");
            Monitor("MONITOR.NOBACKOUT", typeof(ThrowingTrigger));
            Monitor("MONITOR.NOBACKOUT", typeof(ThrowingTrigger));
            // With no backout queue, the message reaches the dead-letter queue behind a header.
            // The asserts trace its layout: "DLH " at 0, the reason as an Int32 in machine byte
            // order at 8, 48-byte queue and queue manager names from 12 to 107, the body's
            // character set 1200 at 112 and its 8-byte format at 116. The body "dead" is the last
            // 8 bytes, two per character.
            MQMessage dead = Get("SYSTEM.DEAD.LETTER.QUEUE");
            Assert.Equal(MQC.MQFMT_DEAD_LETTER_HEADER, dead.Format);
            byte[] data = new byte[dead.DataLength];
            dead.ReadFully(ref data);
            Assert.Equal("DLH ", Encoding.ASCII.GetString(data, 0, 4));
            Assert.Equal(MQC.MQRC_BACKED_OUT, BitConverter.ToInt32(data, 8));
            Assert.Equal("MONITOR.NOBACKOUT".PadRight(48) + "QM1".PadRight(48), Encoding.ASCII.GetString(data, 12, 96));
            Assert.Equal(1200, BitConverter.ToInt32(data, 112));
            Assert.Equal(MQC.MQFMT_STRING, Encoding.ASCII.GetString(data, 116, 8));
            Assert.Equal("dead", Encoding.Unicode.GetString(data, data.Length - 8, 8));
        }

        [Fact]
        public void TransactionalMonitorCommitsAndAnAbortReturnsTheMessage()
        {
            Put("MONITOR.TRAN", "t");
            Monitor("MONITOR.TRAN", typeof(TransactionalTrigger));
            // The first call votes to abort, so the message comes back with count 1; the second
            // call commits and the queue ends empty. Both calls run inside a transaction.
            Assert.Equal(new[] { "t/0/True", "t/1/True" }, TransactionalTrigger.Seen);
            Assert.Null(Get("MONITOR.TRAN"));
        }

        [Fact]
        public void BrokenConnectionExitsWith40()
        {
            Put("MONITOR.QUEUE", "x");
            // The trigger disconnects the monitor's own connection, which gives
            // rdmRC_Q_MGR_UNAVAILABLE, 28712 − 28672 = 40.
            Assert.Equal(40, Main("-m", "QM1", "-q", "MONITOR.QUEUE", "-a", "runmqdnm.Tests.dll", "-c", "runmqdnm.Tests.DisconnectingTrigger", "-t", "1"));
        }

        [Fact]
        public void TriggerMessageGivesQueueManagerQueueAndUserDataOptions()
        {
            // Builds one fixed-width argument: "TMC ", version "   2", the 48-character queue
            // name, blank fields of 48+64+4+256+128 = 548 characters, 128 characters of options
            // and the 48-character queue manager name, 780 characters in all. The quoted -u value
            // keeps its space, giving "hello world" as the parameter.
            string tmc = "TMC " + "   2" + "MONITOR.QUEUE".PadRight(48) + new string(' ', 48 + 64 + 4 + 256 + 128)
                + "-a runmqdnm.Tests.dll -c runmqdnm.Tests.RecordingTrigger -u \"hello world\" -t 1".PadRight(128) + "QM1".PadRight(48);
            Put("MONITOR.QUEUE", "triggered");
            var app = new DotNetMonitorApp();
            Assert.Equal(0u, app.ParseCommandLine(new[] { tmc }));
            Assert.Equal(0u, app.InitInstance());
            app.MonitorQueue();
            Assert.Equal(new[] { "triggered/0/hello world" }, RecordingTrigger.Seen);
        }

        [Fact]
        public void UsageAndOptionErrorsGiveTheirMessageAndExitCode()
        {
            Assert.Equal(0, Main("-?"));
            Assert.Contains("AMQ8370: Usage: runmqdnm", console.ToString());

            // Each option error sets application code 28692, which gives exit 20. A -t with
            // nothing after it is reported with the empty value ''.
            Assert.Equal(20, Main("-m", "QM1", "-q", "MONITOR.QUEUE"));
            Assert.Contains("AMQ8372: The command line option '-a' is missing.", console.ToString());

            Assert.Equal(20, Main("-x", "1"));
            Assert.Contains("AMQ8371: The command line option '-x' is not expected.", console.ToString());

            Assert.Equal(20, Main("-q", "MONITOR.QUEUE", "-a", "x.dll", "-t"));
            Assert.Contains("AMQ8373: The value '' of the command line option '-t' is not valid.", console.ToString());

            Assert.Equal(20, Main("-q", "MONITOR.QUEUE", "-a", "x.dll", "-s", "X"));
            Assert.Contains("AMQ8373: The value 'X' of the command line option '-s' is not valid.", console.ToString());
        }

        [Fact]
        public void QueueManagerQueueAndAssemblyErrorsAreRefused()
        {
            Assert.Equal(72, Main("-m", "OTHER", "-q", "MONITOR.QUEUE", "-a", "x.dll"));
            Assert.Contains("AMQ8375: The queue manager name 'OTHER' is not known.", console.ToString());

            // applicationRC is reset between calls because it is static, and one call's code would
            // otherwise carry into the next.
            DotNetMonitorBaseObject.applicationRC = 0;
            Assert.Equal(85, Main("-m", "QM1", "-q", "NO.SUCH.QUEUE", "-a", "x.dll"));
            Assert.Contains("AMQ8377: The queue 'NO.SUCH.QUEUE' is not known to the queue manager.", console.ToString());

            DotNetMonitorBaseObject.applicationRC = 0;
            Assert.Equal(20, Main("-m", "QM1", "-q", "MONITOR.QUEUE", "-a", "missing.dll"));
            Assert.Contains("AMQ8374: The assembly 'missing.dll' cannot be found.", console.ToString());

            DotNetMonitorBaseObject.applicationRC = 0;
            // The library assembly holds no trigger class, while the test assembly holds the four
            // in Triggers.cs. Without -c, neither leaves exactly one class to pick.
            Assert.Equal(20, Main("-m", "QM1", "-q", "MONITOR.QUEUE", "-a", "IBM.WMQ.dll"));
            Assert.Contains("AMQ8380: The assembly 'IBM.WMQ.dll' holds no class", console.ToString());

            DotNetMonitorBaseObject.applicationRC = 0;
            Assert.Equal(20, Main("-m", "QM1", "-q", "MONITOR.QUEUE", "-a", "runmqdnm.Tests.dll"));
            Assert.Contains("AMQ8381: The assembly 'runmqdnm.Tests.dll' holds 4 classes", console.ToString());

            // No queue manager listens on port 1, which gives rdmRC_Q_MGR_UNAVAILABLE and exit 40.
            Environment.SetEnvironmentVariable("MQSERVER", "SYSTEM.DEF.SVRCONN/TCP/127.0.0.1(1)");
            DotNetMonitorBaseObject.applicationRC = 0;
            Assert.Equal(40, Main("-m", "QM1", "-q", "MONITOR.QUEUE", "-a", "x.dll"));
            Assert.Contains("AMQ8376: The queue manager 'QM1' is not available.", console.ToString());
        }
    }
}
