using System;
using System.Collections;
using System.Text.RegularExpressions;

namespace IBM.WMQ.Nmqi
{
	/// <summary> Resolves the units of work that a queue manager holds in doubt. The transaction
	/// manager that would know their outcome is not on this platform (Mono's System.Transactions has
	/// no DTC and cannot reenlist), so no commit record can be found and each unit is rolled back,
	/// as presumed abort has it.</summary>
	internal class MQTransactionRecovery
	{
		/// <summary>Connects as a client to the queue manager that the properties name
		/// (connectionName as host(port), channelName, queueManagerName; userId and the SSL keys are
		/// taken and not used) and resolves its units in doubt, reporting each on the console.</summary>
		public void InitializeForRecovery(Hashtable properties)
		{
			string connectionName = (string)properties["connectionName"];
			Match address = Regex.Match(connectionName, @"^\s*([^(]+?)\s*(?:\((\d+)\))?\s*$");
			int port = address.Groups[2].Success ? int.Parse(address.Groups[2].Value) : 1414;
			MQQueueManager queueManager = new MQQueueManager((string)properties["queueManagerName"] ?? "",
				address.Groups[1].Value, port, (string)properties["channelName"]);
			try
			{
				string[] units = queueManager.InDoubtUnits();
				foreach (string xid in units)
				{
					queueManager.Resolve(xid, false);
					Console.WriteLine("Unit of work " + xid + " at " + connectionName + " was in doubt and has been rolled back.");
				}
				Console.WriteLine(units.Length + " units of work in doubt resolved at " + connectionName + ".");
			}
			finally
			{
				queueManager.Disconnect();
			}
		}
	}
}
