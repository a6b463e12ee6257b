/*
 * Wraps a queue opened on its queue manager's shared connection and turns Get, Put and Close into
 * single request/reply calls. The handle returned by the OPEN reply is written first in every
 * later call.
 */
namespace IBM.WMQ
{
	/// <summary> A queue opened by MQQueueManager.AccessQueue</summary>
	public class MQQueue : MQManagedObject
	{
		private bool isOpen;

		internal MQQueue(MQQueueManager queueManager, string queueName, int openOptions)
		{
			connection = queueManager.connection;
			handle = connection.Call("OPEN", w =>
			{
				w.Write(queueName);
				w.Write(openOptions);
			}, r => r.ReadInt32());
			isOpen = true;
		}

		public bool IsOpen
		{
			get { return isOpen; }
		}

		/// <summary>Gets the next message into message; with MQGMO_WAIT it waits up to WaitInterval</summary>
		public void Get(MQMessage message, MQGetMessageOptions gmo)
		{
			connection.Call<object>("GET", w =>
			{
				w.Write(handle);
				w.Write(gmo.Options);
				// For example, MQGMO_NO_WAIT with WaitInterval 5000 sends 0.
				w.Write((gmo.Options & MQC.MQGMO_WAIT) != 0 ? gmo.WaitInterval : 0);
			}, r =>
			{
				// The reply has no field tags, so these reads must match the server's order
				// exactly: format, CCSID, encoding, persistence, backout count, then the
				// length-prefixed data.
				message.Format = r.ReadString();
				message.CharacterSet = r.ReadInt32();
				message.Encoding = r.ReadInt32();
				message.Persistence = r.ReadInt32();
				message.BackoutCount = r.ReadInt32();
				message.SetBuffer(r.ReadBytes(r.ReadInt32()));
				return null;
			});
		}

		/// <summary>Puts the whole of message</summary>
		public void Put(MQMessage message, MQPutMessageOptions pmo)
		{
			byte[] data = message.GetBuffer();
			connection.Call("PUT", w =>
			{
				w.Write(handle);
				w.Write(pmo.Options);
				w.Write(message.Format);
				w.Write(message.CharacterSet);
				w.Write(message.Encoding);
				w.Write(message.Persistence);
				w.Write(data.Length);
				w.Write(data);
			});
		}

		public void Close()
		{
			connection.Call("CLOSE", w => w.Write(handle));
			// This runs only after CLOSE succeeds; a failed close throws and leaves isOpen true.
			isOpen = false;
		}
	}
}
