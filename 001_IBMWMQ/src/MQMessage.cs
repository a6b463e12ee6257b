using System;
using System.IO;

namespace IBM.WMQ
{
	/// <summary> A message: the descriptor fields the programs use and the data, read and written
	/// at one cursor, with text in the message's CharacterSet and numbers in its Encoding.</summary>
	public class MQMessage
	{
		private MemoryStream data = new MemoryStream();

		/// <summary>Format name of the data, 8 characters</summary>
		public string Format = MQC.MQFMT_NONE;

		/// <summary>Coded character set of the text in the data</summary>
		public int CharacterSet = MQSession.getDefaultCCSID();

		/// <summary>Encoding of the numbers in the data</summary>
		public int Encoding = MQC.MQENC_NATIVE;

		/// <summary>MQPER_* persistence</summary>
		public int Persistence = MQC.MQPER_PERSISTENCE_AS_Q_DEF;

		/// <summary>How often the message was got and backed out</summary>
		public int BackoutCount = 0;

		/// <summary>Bytes in the message</summary>
		public int MessageLength
		{
			get { return (int)data.Length; }
		}

		/// <summary>Bytes from the cursor to the end</summary>
		public int DataLength
		{
			get { return (int)(data.Length - data.Position); }
		}

		/// <summary>The whole data, whatever the cursor</summary>
		internal byte[] GetBuffer()
		{
			return data.ToArray();
		}

		/// <summary>Replaces the data and puts the cursor at its start</summary>
		internal void SetBuffer(byte[] bytes)
		{
			data = new MemoryStream();
			data.Write(bytes, 0, bytes.Length);
			data.Position = 0;
		}

		private System.Text.Encoding TextEncoding
		{
			get
			{
				switch (CharacterSet)
				{
					case 1200: return System.Text.Encoding.Unicode;
					case 1208: return System.Text.Encoding.UTF8;
					case 819: return System.Text.Encoding.GetEncoding(28591);
					default: return System.Text.Encoding.GetEncoding(CharacterSet);
				}
			}
		}

		/// <summary>Reads length characters at the cursor</summary>
		public string ReadString(int length)
		{
			System.Text.Encoding encoding = TextEncoding;
			byte[] rest = new byte[DataLength];
			data.Read(rest, 0, rest.Length);
			string text = encoding.GetString(rest);
			if (text.Length < length)
			{
				data.Position -= rest.Length;
				throw new EndOfStreamException();
			}
			text = text.Substring(0, length);
			data.Position -= rest.Length - encoding.GetByteCount(text);
			return text;
		}

		/// <summary>Fills b from the cursor</summary>
		public void ReadFully(ref byte[] b)
		{
			if (DataLength < b.Length)
			{
				throw new EndOfStreamException();
			}
			data.Read(b, 0, b.Length);
		}

		/// <summary>Writes the text at the cursor</summary>
		public void WriteString(string s)
		{
			Write(TextEncoding.GetBytes(s));
		}

		/// <summary>Writes a 4-byte integer at the cursor, reversed when the Encoding says so</summary>
		public void WriteInt4(int i)
		{
			byte[] b = BitConverter.GetBytes(i);
			if (BitConverter.IsLittleEndian != ((Encoding & 0x0F) == 2))
			{
				Array.Reverse(b);
			}
			Write(b);
		}

		/// <summary>Writes the bytes at the cursor</summary>
		public void Write(byte[] b)
		{
			data.Write(b, 0, b.Length);
		}
	}
}
