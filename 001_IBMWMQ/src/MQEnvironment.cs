using System;
using System.Collections;

namespace IBM.WMQ
{
	/// <summary> Process-wide settings of the MQ classes for .NET: the client connection that a new
	/// MQQueueManager takes, and the version of this library.</summary>
	public static class MQEnvironment
	{
		/// <summary>Host of the queue manager; when null or empty the MQSERVER variable names it</summary>
		public static string Hostname = null;

		/// <summary>TCP port of the queue manager's listener</summary>
		public static int Port = 1414;

		/// <summary>Server-connection channel</summary>
		public static string Channel = null;

		/// <summary>Connection properties (MQC.TRANSPORT_PROPERTY and the like)</summary>
		public static Hashtable properties = new Hashtable();

		private static readonly Version version = typeof(MQEnvironment).Assembly.GetName().Version;

		/// <summary>Full name of this assembly</summary>
		public static string AssemblyName
		{
			get { return typeof(MQEnvironment).Assembly.FullName; }
		}

		/// <summary>Version of this library</summary>
		public static string MQVersion
		{
			get { return version.Major.ToString(); }
		}

		/// <summary>Release of this library</summary>
		public static string MQRelease
		{
			get { return version.Minor.ToString(); }
		}

		/// <summary>Maintenance level applied to this library</summary>
		public static string MQCSDApplied
		{
			get { return version.Build.ToString(); }
		}
	}
}
