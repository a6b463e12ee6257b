using System;
using System.IO;
using System.Net.Sockets;

namespace IBM.WMQ
{
	/// <summary> One client connection to a queue manager over TCP: each MQI call is one request
	/// (a verb and its arguments) and one reply (a reason code, then the call's results).</summary>
	internal sealed class MQConnection
	{
		private TcpClient client;
		private BinaryReader reader;
		private BinaryWriter writer;

		internal MQConnection(string host, int port)
		{
			try
			{
				client = new TcpClient(host, port);
			}
			catch (SocketException)
			{
				throw new MQException(MQC.MQCC_FAILED, MQC.MQRC_Q_MGR_NOT_AVAILABLE);
			}
			NetworkStream stream = client.GetStream();
			reader = new BinaryReader(stream);
			writer = new BinaryWriter(new BufferedStream(stream));
		}

		internal bool IsOpen
		{
			get { return client != null; }
		}

		/// <summary>Sends verb and the arguments that write puts after it; a reason other than
		/// MQRC_NONE throws MQException, else read takes the results.</summary>
		internal T Call<T>(string verb, Action<BinaryWriter> write, Func<BinaryReader, T> read)
		{
			lock (this)
			{
				if (client == null)
				{
					throw new MQException(MQC.MQCC_FAILED, MQC.MQRC_CONNECTION_BROKEN);
				}
				int reason;
				try
				{
					writer.Write(verb);
					if (write != null)
					{
						write(writer);
					}
					writer.Flush();
					reason = reader.ReadInt32();
					if (reason == MQC.MQRC_NONE)
					{
						return read == null ? default(T) : read(reader);
					}
				}
				catch (IOException)
				{
					Close();
					throw new MQException(MQC.MQCC_FAILED, MQC.MQRC_CONNECTION_BROKEN);
				}
				throw new MQException(MQC.MQCC_FAILED, reason);
			}
		}

		internal void Call(string verb, Action<BinaryWriter> write)
		{
			Call<object>(verb, write, null);
		}

		internal void Close()
		{
			lock (this)
			{
				if (client != null)
				{
					client.Close();
					client = null;
				}
			}
		}
	}
}
