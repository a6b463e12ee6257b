using IBM.WMQ;

namespace IBM.WMQMonitor
{
	/// <summary> A user's class that runmqdnm hands each message of its queue to</summary>
	public interface IMQObjectTrigger
	{
		void Execute(MQQueueManager queueManager, MQQueue queue, MQMessage message, string param);
	}
}
