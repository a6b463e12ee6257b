using System;
using System.Collections.Generic;
using System.EnterpriseServices;
using IBM.WMQ;
using IBM.WMQMonitor;

namespace runmqdnm.Tests
{
    /// <summary>Records each message's text, backout count and the user's parameter.</summary>
    public class RecordingTrigger : IMQObjectTrigger
    {
        public static readonly List<string> Seen = new List<string>();

        public void Execute(MQQueueManager queueManager, MQQueue queue, MQMessage message, string param)
        {
            lock (Seen) Seen.Add(message.ReadString(message.DataLength / 2) + "/" + message.BackoutCount + "/" + param);
        }
    }

    public class ThrowingTrigger : IMQObjectTrigger
    {
        public void Execute(MQQueueManager queueManager, MQQueue queue, MQMessage message, string param)
        {
            throw new InvalidOperationException("the trigger class failed");
        }
    }

    /// <summary>Ends the connection under the monitor, as a queue manager that goes away does.</summary>
    public class DisconnectingTrigger : IMQObjectTrigger
    {
        public void Execute(MQQueueManager queueManager, MQQueue queue, MQMessage message, string param)
        {
            queueManager.Disconnect();
        }
    }

    /// <summary>A COM+ component: votes to abort the first message it sees, then records.</summary>
    public class TransactionalTrigger : ServicedComponent, IMQObjectTrigger
    {
        public static readonly List<string> Seen = new List<string>();

        public void Execute(MQQueueManager queueManager, MQQueue queue, MQMessage message, string param)
        {
            Seen.Add(message.ReadString(message.DataLength / 2) + "/" + message.BackoutCount + "/" + ContextUtil.IsInTransaction);
            if (Seen.Count == 1)
            {
                ContextUtil.SetAbort();
            }
        }
    }
}
