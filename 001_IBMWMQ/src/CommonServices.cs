using System;
using System.Collections.Generic;
using System.IO;

namespace IBM.WMQ
{
	/// <summary> Operator messages of the monitors: the text of a message id from the catalogue below,
	/// with the inserts put in, shown as AMQnnnn (the id's low 16 bits) on the console, or written to
	/// the error log AMQERR01.LOG beside the program.</summary>
	public static class CommonServices
	{
		/// <summary>Flags that show a message on the console</summary>
		private const uint DISPLAY = 0x00000020, DISPLAY_INFORMATION = 0xF0000002;

		/// <summary>Flag that writes a message to the error log</summary>
		private const uint LOG = 0xF0000010;

		public static string CommentInsert1, CommentInsert2;
		public static uint ArithInsert1;

		// {0} ArithInsert1, {1} CommentInsert1, {2} CommentInsert2
		private static readonly Dictionary<uint, string> catalogue = new Dictionary<uint, string>
		{
			{ 0x00008370, "Usage: runmqdnm -m QMgrName -q QName -a AssemblyName [-c ClassName] [-u UserData] [-d] [-n MaxThreads] [-t Timeout] [-b BackoutThreshold] [-r BackoutQName] [-s Syncpoint(Y|N|P)] [-p PassContext(N|I|A)]" },
			{ 0x40008371, "The command line option '{1}' is not expected." },
			{ 0x40008372, "The command line option '{1}' is missing." },
			{ 0x40008373, "The value '{2}' of the command line option '{1}' is not valid." },
			{ 0x40008374, "The assembly '{1}' cannot be found." },
			{ 0x40008375, "The queue manager name '{1}' is not known." },
			{ 0x40008376, "The queue manager '{1}' is not available." },
			{ 0x40008377, "The queue '{1}' is not known to the queue manager." },
			{ 0x40008378, "An unexpected error occurred, reason code {0}." },
			{ 0x40008379, "An unexpected exception occurred: {1}" },
			{ 0x40008380, "The assembly '{1}' holds no class that implements IBM.WMQMonitor.IMQObjectTrigger." },
			{ 0x40008381, "The assembly '{1}' holds {0} classes that implement IBM.WMQMonitor.IMQObjectTrigger: name one with -c." },
			{ 0x10008382, "A message of queue '{1}' reached the backout threshold {0} and was moved to queue '{2}'." },
			{ 0x40008383, "A message of queue '{1}' reached the backout threshold {0} and could not be moved to a backout or dead-letter queue." },
			{ 0x20008392, "The IBM.WMQ library does not match the installation." },
			{ 0x00008384, "Usage: WmqDotnetXAMonitor -n ConnectionName(s) -c ChannelName [-m QMgrName] [-i] [-k KeyRepository] [-s CipherSpec] [-dn PeerName] [-cr CertRevocationCheck] [-cl CertificateLabel] [-sn OutboundSNI] [-kr KeyResetCount]" },
			{ 0x00008386, "The XA transaction monitor has started." },
			{ 0x00008387, "The XA transaction monitor has ended." },
			{ 0x10008388, "Another XA transaction monitor is already running as process {0}." },
		};

		/// <summary>Clears the inserts before a message sets the ones it uses</summary>
		public static void SetValidInserts()
		{
			CommentInsert1 = null;
			CommentInsert2 = null;
			ArithInsert1 = 0;
		}

		public static void DisplayCopyright()
		{
			Console.WriteLine("IBM.WMQ classes for .NET, version " + MQEnvironment.MQVersion + "." + MQEnvironment.MQRelease + "." + MQEnvironment.MQCSDApplied);
		}

		/// <summary>Shows message id for source (a queue manager name or null) as flags say</summary>
		public static void DisplayMessage(string source, uint id, uint flags)
		{
			string text;
			if (!catalogue.TryGetValue(id, out text))
			{
				text = "Message {0} {1} {2}";
			}
			string line = "AMQ" + (id & 0xFFFF).ToString("X4") + ": " + string.Format(text, ArithInsert1, CommentInsert1, CommentInsert2);
			if (flags == DISPLAY || flags == DISPLAY_INFORMATION)
			{
				Console.WriteLine(line);
			}
			else if (flags == LOG)
			{
				lock (catalogue)
					File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AMQERR01.LOG"),
					DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + (source ?? "") + Environment.NewLine + line + Environment.NewLine);
			}
		}
	}
}
