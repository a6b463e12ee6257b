using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Threading;
using System.Transactions;

namespace IBM.WMQ
{
	/// <summary> A client connection to a queue manager: at MQEnvironment's Hostname, Port and
	/// Channel when a host is set, else where the MQSERVER variable (CHANNEL/TCP/host(port)) points.
	/// Made inside a System.Transactions transaction, it enlists in it.</summary>
	public class MQQueueManager : MQManagedObject
	{
		private int characterSet;
		private static int branches;

		public MQQueueManager()
			: this("")
		{
		}

		public MQQueueManager(string queueManagerName)
			: this(queueManagerName, null, 0, null)
		{
		}

		/// <summary>Connects to queueManagerName at host(port) on channel; a null host takes
		/// MQEnvironment or MQSERVER. An empty name takes whichever queue manager answers.</summary>
		internal MQQueueManager(string queueManagerName, string host, int port, string channel)
		{
			if (host == null)
			{
				if (!string.IsNullOrEmpty(MQEnvironment.Hostname))
				{
					host = MQEnvironment.Hostname;
					port = MQEnvironment.Port;
					channel = MQEnvironment.Channel;
				}
				else
				{
					Match server = Regex.Match(Environment.GetEnvironmentVariable("MQSERVER") ?? "",
						@"^([^/]+)/TCP/([^(]+)(?:\((\d+)\))?$", RegexOptions.IgnoreCase);
					if (!server.Success)
					{
						throw new MQException(MQC.MQCC_FAILED, MQC.MQRC_Q_MGR_NOT_AVAILABLE);
					}
					channel = server.Groups[1].Value;
					host = server.Groups[2].Value;
					port = server.Groups[3].Success ? int.Parse(server.Groups[3].Value) : 1414;
				}
			}
			connection = new MQConnection(host, port);
			try
			{
				characterSet = connection.Call("CONN", w =>
				{
					w.Write(queueManagerName ?? "");
					w.Write(channel ?? "");
				}, r => r.ReadInt32());
			}
			catch (MQException)
			{
				connection.Close();
				throw;
			}
			Transaction transaction = Transaction.Current;
			if (transaction != null)
			{
				// Each connection's unit of work is a branch of its own within the transaction.
				string xid = transaction.TransactionInformation.LocalIdentifier + "." + Interlocked.Increment(ref branches);
				transaction.EnlistVolatile(new MQEnlistment(this, xid), EnlistmentOptions.None);
			}
		}

		public bool IsConnected
		{
			get { return connection.IsOpen; }
		}

		/// <summary>Coded character set of the queue manager</summary>
		public int CharacterSet
		{
			get { return characterSet; }
		}

		public MQQueue AccessQueue(string queueName, int openOptions)
		{
			return new MQQueue(this, queueName, openOptions);
		}

		public void Commit()
		{
			connection.Call("CMIT", null);
		}

		public void Backout()
		{
			connection.Call("BACK", null);
		}

		/// <summary>Commits the unit of work and ends the connection; a connection that is already
		/// broken or ended has nothing left to end.</summary>
		public void Disconnect()
		{
			if (connection.IsOpen)
			{
				connection.Call("DISC", null);
			}
			connection.Close();
		}

		/// <summary>Hands the unit of work to the queue manager, in doubt under xid</summary>
		internal void Prepare(string xid)
		{
			connection.Call("PREP", w => w.Write(xid));
		}

		/// <summary>Commits or backs out the unit of work in doubt under xid</summary>
		internal void Resolve(string xid, bool commit)
		{
			connection.Call("RSLV", w =>
			{
				w.Write(xid);
				w.Write(commit);
			});
		}

		/// <summary>The identifiers of the queue manager's units of work in doubt</summary>
		internal string[] InDoubtUnits()
		{
			return connection.Call("RECOVER", null, r =>
			{
				List<string> xids = new List<string>();
				for (int count = r.ReadInt32(); count > 0; count--)
				{
					xids.Add(r.ReadString());
				}
				return xids.ToArray();
			});
		}
	}

	/// <summary> The part a queue manager connection takes in a System.Transactions transaction:
	/// prepare puts its unit of work in doubt under its branch of the transaction, and the outcome
	/// resolves it. A unit whose outcome cannot be delivered stays in doubt for recovery.</summary>
	internal sealed class MQEnlistment : IEnlistmentNotification
	{
		private readonly MQQueueManager queueManager;
		private readonly string xid;
		private bool prepared;

		internal MQEnlistment(MQQueueManager queueManager, string xid)
		{
			this.queueManager = queueManager;
			this.xid = xid;
		}

		public void Prepare(PreparingEnlistment preparingEnlistment)
		{
			try
			{
				queueManager.Prepare(xid);
				prepared = true;
				preparingEnlistment.Prepared();
			}
			catch (MQException e)
			{
				preparingEnlistment.ForceRollback(e);
			}
		}

		public void Commit(Enlistment enlistment)
		{
			Complete(enlistment, true);
		}

		public void Rollback(Enlistment enlistment)
		{
			Complete(enlistment, false);
		}

		public void InDoubt(Enlistment enlistment)
		{
			enlistment.Done();
		}

		private void Complete(Enlistment enlistment, bool commit)
		{
			try
			{
				if (prepared)
				{
					queueManager.Resolve(xid, commit);
				}
				else if (!commit)
				{
					queueManager.Backout();
				}
			}
			catch (MQException)
			{
				// The connection is gone: a prepared unit stays in doubt, an unprepared one was
				// backed out by the queue manager when the connection dropped.
			}
			enlistment.Done();
		}
	}
}
