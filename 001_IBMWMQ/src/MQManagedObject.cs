using System.IO;
using System.Text;

namespace IBM.WMQ
{
	/// <summary> What a queue manager and an open queue share: the connection, the object handle
	/// (-1 for the queue manager itself), and the inquiry and setting of attributes.</summary>
	public abstract class MQManagedObject
	{
		internal MQConnection connection;
		internal int handle = -1;

		/// <summary>Integer attributes (MQIA_*) go to intAttrs in selector order; character attributes
		/// (MQCA_*) to charAttrs, each MQ_Q_NAME_LENGTH bytes padded with blanks.</summary>
		public void Inquire(int[] selectors, int[] intAttrs, byte[] charAttrs)
		{
			connection.Call<object>("INQ", w => WriteSelectors(w, selectors), r =>
			{
				int intIndex = 0, charOffset = 0;
				foreach (int selector in selectors)
				{
					if (r.ReadBoolean())
					{
						intAttrs[intIndex++] = r.ReadInt32();
					}
					else
					{
						byte[] value = Encoding.ASCII.GetBytes(r.ReadString().PadRight(MQC.MQ_Q_NAME_LENGTH));
						System.Array.Copy(value, 0, charAttrs, charOffset, MQC.MQ_Q_NAME_LENGTH);
						charOffset += MQC.MQ_Q_NAME_LENGTH;
					}
				}
				return null;
			});
		}

		/// <summary>Sets the integer attributes that selectors name to intAttrs</summary>
		public void Set(int[] selectors, int[] intAttrs, byte[] charAttrs)
		{
			connection.Call("SET", w =>
			{
				WriteSelectors(w, selectors);
				foreach (int value in intAttrs)
				{
					w.Write(value);
				}
			});
		}

		private void WriteSelectors(BinaryWriter w, int[] selectors)
		{
			w.Write(handle);
			w.Write(selectors.Length);
			foreach (int selector in selectors)
			{
				w.Write(selector);
			}
		}
	}
}
