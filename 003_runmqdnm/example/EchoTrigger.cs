using System;
using IBM.WMQ;
using IBM.WMQMonitor;

namespace example
{
    /// <summary>The trigger class that the README's start command hands to runmqdnm: it writes each
    /// message's text to the console.</summary>
    public class EchoTrigger : IMQObjectTrigger
    {
        public void Execute(MQQueueManager queueManager, MQQueue queue, MQMessage message, string param)
        {
            int bytesPerCharacter = message.CharacterSet == 1200 ? 2 : 1;
            Console.WriteLine(message.ReadString(message.DataLength / bytesPerCharacter));
        }
    }
}
