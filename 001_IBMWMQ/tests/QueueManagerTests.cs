using System;
using System.Text;
using System.Transactions;
using IBM.WMQ;
using Xunit;

namespace IBM.WMQ.Tests
{
    /// <summary>The client classes against the queue manager stand-in that test.sh starts as QM1 on
    /// 127.0.0.1:1414.</summary>
    public class QueueManagerTests
    {
        /// <summary>
        /// Combining input, output, inquire and set lets a single handle put, get, inquire and set
        /// attributes within one test.
        /// </summary>
        private const int InputOutput = MQC.MQOO_INPUT_AS_Q_DEF | MQC.MQOO_OUTPUT | MQC.MQOO_INQUIRE | MQC.MQOO_SET;

        /// <summary>
        /// xUnit builds a new instance for every test, so these statics are reset each time;
        /// ConnectionAndObjectErrors sets Port to 1, which would otherwise break every test after
        /// it.
        /// </summary>
        public QueueManagerTests()
        {
            MQEnvironment.Hostname = "127.0.0.1";
            MQEnvironment.Port = 1414;
            MQEnvironment.Channel = "SYSTEM.DEF.SVRCONN";
        }

        private static void Put(MQQueue queue, string text, int options = MQC.MQPMO_NONE)
        {
            var message = new MQMessage { Format = MQC.MQFMT_STRING };
            message.WriteString(text);
            queue.Put(message, new MQPutMessageOptions { Options = options });
        }

        /// <summary>
        /// With the default no-wait option an empty queue raises MQException with
        /// MQRC_NO_MSG_AVAILABLE at once; wait is in milliseconds and only counts together with
        /// MQGMO_WAIT.
        /// </summary>
        private static MQMessage Get(MQQueue queue, int options = MQC.MQGMO_NO_WAIT, int wait = 0)
        {
            var message = new MQMessage();
            queue.Get(message, new MQGetMessageOptions { Options = options, WaitInterval = wait });
            return message;
        }

        /// <summary>
        /// Keeps getting until the queue reports no message; any other reason code propagates and
        /// fails the test.
        /// </summary>
        private static void Drain(MQQueue queue)
        {
            try
            {
                while (true) Get(queue);
            }
            catch (MQException e) when (e.ReasonCode == MQC.MQRC_NO_MSG_AVAILABLE)
            {
            }
        }

        [Fact]
        public void PutAndGetRoundTripThenWaitEndsWithNoMessage()
        {
            var qm = new MQQueueManager("QM1");
            MQQueue queue = qm.AccessQueue("TEST.QUEUE", InputOutput);
            Drain(queue);
            Put(queue, "first");
            Put(queue, "zweite Nachricht");

            MQMessage first = Get(queue);
            Assert.Equal(MQC.MQFMT_STRING, first.Format);
            // The test expects two bytes per written character here: "first" gives a MessageLength
            // of 10, halved to 5 characters.
            Assert.Equal("first", first.ReadString(first.MessageLength / 2));
            MQMessage second = Get(queue);
            Assert.Equal("zweite Nachricht", second.ReadString(16));

            // The get waits 300 ms, and the check accepts 250 ms, so a wait that ends up to 50 ms
            // early on a coarse clock still passes.
            DateTime start = DateTime.UtcNow;
            var e = Assert.Throws<MQException>(() => Get(queue, MQC.MQGMO_WAIT, 300));
            Assert.Equal(MQC.MQRC_NO_MSG_AVAILABLE, e.Reason);
            Assert.True(DateTime.UtcNow - start >= TimeSpan.FromMilliseconds(250));
            queue.Close();
            qm.Disconnect();
            Assert.False(qm.IsConnected);
        }

        [Fact]
        public void SyncpointGetBacksOutWithCountAndCommitRemoves()
        {
            var qm = new MQQueueManager();
            MQQueue queue = qm.AccessQueue("TEST.SYNCPOINT", InputOutput);
            Drain(queue);
            // A syncpoint put stays invisible to gets until committed, so the no-wait get fails;
            // Commit then makes the message available.
            Put(queue, "one", MQC.MQPMO_SYNCPOINT);
            Assert.Throws<MQException>(() => Get(queue));
            qm.Commit();

            // Backout returns the got message with its backout count raised from 0 to 1, and the
            // commit after the second get removes it.
            Assert.Equal(0, Get(queue, MQC.MQGMO_SYNCPOINT).BackoutCount);
            qm.Backout();
            Assert.Equal(1, Get(queue, MQC.MQGMO_SYNCPOINT).BackoutCount);
            qm.Commit();
            Assert.Equal(MQC.MQRC_NO_MSG_AVAILABLE, Assert.Throws<MQException>(() => Get(queue)).ReasonCode);

            // A dropped connection backs its unit of work out.
            Put(queue, "two");
            // A second connection takes the message under syncpoint, and its connection is then
            // closed without Disconnect. The message must come back with count 1, and the 2000 ms
            // wait allows it to reappear some time after the close.
            var dropped = new MQQueueManager();
            Get(dropped.AccessQueue("TEST.SYNCPOINT", MQC.MQOO_INPUT_SHARED), MQC.MQGMO_SYNCPOINT);
            dropped.connection.Close();
            Assert.Equal(1, Get(queue, MQC.MQGMO_WAIT, 2000).BackoutCount);
            qm.Disconnect();
        }

        [Fact]
        public void InquireAndSetAttributes()
        {
            var qm = new MQQueueManager("QM1");
            MQQueue queue = qm.AccessQueue("TEST.ATTRIBUTES", InputOutput);
            MQQueue second = qm.AccessQueue("TEST.ATTRIBUTES", MQC.MQOO_INPUT_SHARED);

            // Integer selectors fill ints in their order: backout threshold 3, open input count 2
            // (this handle and second) and inhibit put 0. The one character selector fills all 48
            // bytes of chars with a space-padded name.
            int[] ints = new int[3];
            byte[] chars = new byte[MQC.MQ_Q_NAME_LENGTH];
            queue.Inquire(new[] { MQC.MQIA_BACKOUT_THRESHOLD, MQC.MQCA_BACKOUT_REQ_Q_NAME, MQC.MQIA_OPEN_INPUT_COUNT, MQC.MQIA_INHIBIT_PUT }, ints, chars);
            Assert.Equal(new[] { 3, 2, 0 }, ints);
            Assert.Equal("TEST.BACKOUT".PadRight(48), Encoding.ASCII.GetString(chars));
            qm.Inquire(new[] { MQC.MQCA_DEAD_LETTER_Q_NAME }, null, chars);
            Assert.Equal("SYSTEM.DEAD.LETTER.QUEUE".PadRight(48), Encoding.ASCII.GetString(chars));

            // Closing second drops the open input count to 1, and after the set the inhibit put
            // attribute reads 1.
            second.Close();
            queue.Set(new[] { MQC.MQIA_INHIBIT_PUT }, new[] { MQC.MQQA_PUT_INHIBITED }, null);
            Assert.Equal(MQC.MQRC_PUT_INHIBITED, Assert.Throws<MQException>(() => Put(queue, "x")).ReasonCode);
            queue.Inquire(new[] { MQC.MQIA_OPEN_INPUT_COUNT, MQC.MQIA_INHIBIT_PUT }, ints, null);
            Assert.Equal(1, ints[0]);
            Assert.Equal(1, ints[1]);
            // Puts are allowed again and the queue is drained, so later runs find the queue
            // accepting puts and empty.
            queue.Set(new[] { MQC.MQIA_INHIBIT_PUT }, new[] { MQC.MQQA_PUT_ALLOWED }, null);
            Put(queue, "x");
            Drain(queue);
            qm.Disconnect();
        }

        [Fact]
        public void ConnectionAndObjectErrors()
        {
            var qm = new MQQueueManager("QM1");
            Assert.Equal(MQC.MQRC_UNKNOWN_OBJECT_NAME, Assert.Throws<MQException>(() => qm.AccessQueue("NO.SUCH.QUEUE", MQC.MQOO_OUTPUT)).ReasonCode);
            MQQueue inhibited = qm.AccessQueue("TEST.INHIBITED", InputOutput);
            Assert.Equal(MQC.MQRC_PUT_INHIBITED, Assert.Throws<MQException>(() => Put(inhibited, "x")).ReasonCode);
            Assert.Equal(MQC.MQRC_GET_INHIBITED, Assert.Throws<MQException>(() => Get(inhibited)).ReasonCode);
            qm.Disconnect();
            Assert.Equal(MQC.MQRC_CONNECTION_BROKEN, Assert.Throws<MQException>(() => qm.Commit()).ReasonCode);

            // Only the name QM1 is accepted at this address. Port 1 gives a not-available reason
            // instead, and the constructor restores 1414 for later tests.
            Assert.Equal(MQC.MQRC_Q_MGR_NAME_ERROR, Assert.Throws<MQException>(() => new MQQueueManager("OTHER")).ReasonCode);
            MQEnvironment.Port = 1;
            Assert.Equal(MQC.MQRC_Q_MGR_NOT_AVAILABLE, Assert.Throws<MQException>(() => new MQQueueManager("QM1")).ReasonCode);
        }

        [Fact]
        public void ExamplePutsEachFileOrEachLineAsSingleByteText()
        {
            var qm = new MQQueueManager("QM1");
            MQQueue queue = qm.AccessQueue("TEST.QUEUE", InputOutput);
            Drain(queue);
            // Given a queue and a file, the example puts the whole file as one message; given only
            // a queue, it reads standard input and puts each line as its own message, so three
            // messages arrive in this order.
            string file = System.IO.Path.GetTempFileName();
            System.IO.File.WriteAllText(file, "<a>Grüße</a>");
            Assert.Equal(0, example.Put.Main(new[] { "TEST.QUEUE", file }));
            Console.SetIn(new System.IO.StringReader("one\ntwo\n"));
            Assert.Equal(0, example.Put.Main(new[] { "TEST.QUEUE" }));

            foreach (string text in new[] { "<a>Grüße</a>", "one", "two" })
            {
                MQMessage message = Get(queue);
                Assert.Equal(MQC.MQFMT_STRING, message.Format);
                Assert.Equal(819, message.CharacterSet);
                // ReadString is given MessageLength, so each character, the umlaut and sharp s
                // included, must take one byte.
                Assert.Equal(text, message.ReadString(message.MessageLength));
            }
            qm.Disconnect();
        }

        [Fact]
        public void TransactionsCommitRollBackAndLeaveUnitsInDoubt()
        {
            var reader = new MQQueueManager();
            MQQueue queue = reader.AccessQueue("TEST.XA", InputOutput);
            Drain(queue);

            // Two connections in one transaction: each unit of work is a branch of its own.
            using (var scope = new TransactionScope())
            {
                // Completing the scope before disposal commits both branches. The gets wait up to
                // 2000 ms, since the committed messages may appear only after the scope ends.
                var qm = new MQQueueManager();
                Put(qm.AccessQueue("TEST.XA", MQC.MQOO_OUTPUT), "committed", MQC.MQPMO_SYNCPOINT);
                var other = new MQQueueManager();
                Put(other.AccessQueue("TEST.XA", MQC.MQOO_OUTPUT), "committed too", MQC.MQPMO_SYNCPOINT);
                scope.Complete();
            }
            Assert.Equal(0, Get(queue, MQC.MQGMO_WAIT, 2000).BackoutCount);
            Assert.Equal(0, Get(queue, MQC.MQGMO_WAIT, 2000).BackoutCount);

            Put(queue, "rolled back");
            // The scope is disposed without Complete, so the syncpoint get rolls back and the
            // message returns with backout count 1.
            using (new TransactionScope())
            {
                var qm = new MQQueueManager();
                Get(qm.AccessQueue("TEST.XA", MQC.MQOO_INPUT_SHARED), MQC.MQGMO_SYNCPOINT);
            }
            Assert.Equal(1, Get(queue, MQC.MQGMO_WAIT, 2000).BackoutCount);

            Put(queue, "in doubt");
            // Prepare under the xid, then Disconnect, leaves the get in doubt: the message is
            // neither back nor removed, so a no-wait get fails.
            var failing = new MQQueueManager();
            Get(failing.AccessQueue("TEST.XA", MQC.MQOO_INPUT_SHARED), MQC.MQGMO_SYNCPOINT);
            failing.Prepare("test-xid-1");
            failing.Disconnect();
            Assert.Equal(MQC.MQRC_NO_MSG_AVAILABLE, Assert.Throws<MQException>(() => Get(queue)).ReasonCode);
            Assert.Contains("test-xid-1", reader.InDoubtUnits());
            // Resolving with false backs the unit out, as the returned message with count 1 shows.
            reader.Resolve("test-xid-1", false);
            Assert.Equal(1, Get(queue).BackoutCount);
            reader.Disconnect();
        }
    }
}
