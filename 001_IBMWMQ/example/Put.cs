using System;
using System.IO;
using IBM.WMQ;

namespace example
{
    /// <summary>The library's example: puts, to the queue named first on the command line, each file
    /// named after it as one message, or with no file named each line of standard input, as text
    /// in code page 819. It reaches the queue manager through MQSERVER, e.g.
    /// MQSERVER='SYSTEM.DEF.SVRCONN/TCP/127.0.0.1(1414)' mono put.exe MONITOR.QUEUE a.xml</summary>
    public static class Put
    {
        public static int Main(string[] args)
        {
            if (args.Length == 0)
            {
                Console.Error.WriteLine("Usage: put QUEUE [FILE ...]");
                return 2;
            }
            try
            {
                MQQueueManager queueManager = new MQQueueManager();
                MQQueue queue = queueManager.AccessQueue(args[0], MQC.MQOO_OUTPUT);
                if (args.Length > 1)
                {
                    for (int i = 1; i < args.Length; i++)
                    {
                        PutText(queue, File.ReadAllText(args[i]));
                    }
                }
                else
                {
                    string line;
                    while ((line = Console.In.ReadLine()) != null)
                    {
                        PutText(queue, line);
                    }
                }
                queue.Close();
                queueManager.Disconnect();
                return 0;
            }
            catch (MQException e)
            {
                Console.Error.WriteLine("put: reason " + e.ReasonCode);
                return 1;
            }
        }

        private static void PutText(MQQueue queue, string text)
        {
            MQMessage message = new MQMessage { Format = MQC.MQFMT_STRING, CharacterSet = 819 };
            message.WriteString(text);
            queue.Put(message, new MQPutMessageOptions());
        }
    }
}
