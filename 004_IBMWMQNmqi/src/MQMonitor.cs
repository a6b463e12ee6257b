/*
 * Console entry point for the XA recovery monitor. It forces managed transport, refuses to start
 * if another process with the same name is running, and gathers connection settings from the
 * config section or else from the command line. It then validates those settings and runs
 * transaction recovery. The settings live in connectionProperties: GetArguments and ParseArgs fill
 * it, ValidateInput checks it, and StartRecovery reads it, so GetArguments must run first. A
 * single connection name runs recovery on the main thread. A comma-separated list runs one
 * recovery per entry on delegate threads and waits for all of them.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.Text;
using System.Threading;

namespace IBM.WMQ.Nmqi
{
  internal class MQMonitor
  {
    private const string sccsid = "@(#) MQMBID sn=p931-L221006.DE su=_dnSbd0V_Ee2dRqwBk3Fcvg pn=basedotnet/xamonitor/MQDnetMonitor.cs";

    /// <summary>
    /// These keys must match the names MQDnetAppConfigReader writes, because a table read from
    /// config replaces connectionProperties as it is.
    /// </summary>
    private const string qmgrName = "queueManagerName";
    private const string channelname = "channelName";
    private const string connName = "connectionName";
    private const string sslKeyRepository = "sslKeyRepository";
    private const string sslCipherSpec = "sslCipherSpec";
    private const string sslPeerName = "sslPeerName";
    private const string sslKeyResetCount = "sslKeyResetCount";
    private const string sslCertRevocationCheck = "sslCertRevocationCheck";
    private const string certificateLabel = "certificateLabel";
    private const string outboundSNI = "outboundSNI";

    private string connname_ = null;
    private bool certificateRevocationCheck = false;

    /// <summary>
    /// Set once by the static constructor. It is shown in the header and used to leave this process
    /// out of the duplicate check.
    /// </summary>
    private static int processId = 0;
    /// <summary>
    /// Id of the thread that built the instance, shown in every header.
    /// </summary>
    private int threadId = 0;

    static MQMonitor()
    {
      Process p = Process.GetCurrentProcess();
      processId = p.Id;
      // The Id has already been copied, so the Process object can be released.
      p.Dispose();
    }
    private Hashtable connectionProperties = new Hashtable();

    public MQMonitor()
    {
      threadId = Thread.CurrentThread.ManagedThreadId;
    }
    static void Main(string[] args)
    {
      // Set before any recovery object exists, so every connection made afterwards uses the
      // managed transport.
      IBM.WMQ.MQEnvironment.properties.Add(MQC.TRANSPORT_PROPERTY, MQC.TRANSPORT_MQSERIES_MANAGED);

      MQMonitor m = new MQMonitor();
      Console.Write(m.GetHeader());
      MQDotnetXAMonitorTools.DisplayMessage(MQDotnetXAMonitorTools.xadmMsg_MONITOR_STARTED, null);
      try
      {
        // The duplicate check comes before argument handling, so a second instance fails even when
        // its arguments are bad.
        m.CheckIfAlreadyRunning();
        bool status = m.GetArguments(args);

        if (status)
          m.StartRecovery();
      }

      catch (WmqDotnetXAMonitorException je)
      {
        je.DisplayMessage();
      }
      catch (Exception e)
      {
        Console.WriteLine(e.ToString());
        Console.WriteLine(e.StackTrace);
        if (e.InnerException != null)
        {
          Console.WriteLine(e.InnerException.ToString());
          Console.WriteLine(e.StackTrace);
        }
      }

      Console.Write(m.GetHeader());
      MQDotnetXAMonitorTools.DisplayMessage(MQDotnetXAMonitorTools.xadmMsg_MONITOR_ENDED, null);
      // Waits for a key press before the process exits.
      Console.ReadKey();
    }

    private void CheckIfAlreadyRunning()
    {
      // Matches on process name only, so any process with the same executable name counts. The
      // list includes this process, which is why more than one entry means another instance is
      // running.
      Process[] processes = System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess().ProcessName);

      if ((processes != null) && (processes.Length > 1))
      {
        StringBuilder buf = new StringBuilder();
        // Only the first other process id is reported; the exception later parses it back with
        // Convert.ToUInt32.
        for (int i = 0; i < processes.Length; i++)
        {
          if (processes[i].Id != processId)
          {
            buf.Append(processes[i].Id);
            break;
          }
        }
        throw new WmqDotnetXAMonitorException(MQDotnetXAMonitorTools.xadmRC_MONITOR_ALREADY_RUNNING, buf.ToString());
      }
    }

    private string GetHeader()
    {
      StringBuilder details = new StringBuilder();
      // The header reads "<short time> : 4321 : 1" followed by four spaces, with process id 4321
      // and thread id 1.
      details.Append(DateTime.Now.ToShortTimeString());
      details.Append(" : ");
      details.Append(processId);
      details.Append(" : ");
      details.Append(threadId);
      details.Append("    ");
      return details.ToString();
    }

    internal void StartRecovery()
    {
      try
      {
        // ValidateInput has already ensured this string exists and is not empty.
        connname_ = (string)connectionProperties[connName];
        // For example, "hostA(1414),hostB(1415)" gives two entries and so two parallel recoveries.
        // Spaces around commas are kept as part of the entries.
        string[] connectionName = connname_.Split(',');

        if (connectionName.Length == 1)
        {
          MQTransactionRecovery mqTransactionRecovery = new MQTransactionRecovery();
          mqTransactionRecovery.InitializeForRecovery(connectionProperties);
        }
        else
        {
          int count = connectionName.Length;

          IAsyncResult[] results = new IAsyncResult[count];

          for (int i = 0; i < count; i++)
          {
            RecoveryDelegate r = new RecoveryDelegate(this.Run);
            // Each worker gets its own shallow copy, so changing the connection and queue manager
            // entries leaves the shared table and the other workers untouched.
            Hashtable properties = (Hashtable)connectionProperties.Clone();

            properties[connName] = connectionName[i];
            // The queue manager name is blanked for every list entry, so a -m value takes effect
            // only in the single-connection path.
            properties[qmgrName] = "";

            // BeginInvoke runs Run on a thread-pool thread and returns immediately, so all
            // recoveries start before any wait begins.
            results[i] = r.BeginInvoke(properties, null, null);
          }

          for (int j = 0; j < count; j++)
          {
            // Polls every 100 ms, in list order, so the loop ends once the slowest recovery
            // completes.
            while (!results[j].IsCompleted)
              Thread.Sleep(100);
          }
        }
      }

      catch
      {
        throw;
      }
    }
    
    internal delegate void RecoveryDelegate(Hashtable properties);

    /// <summary>
    /// Body of one worker: the same recovery as the single-connection path, but with that worker's
    /// own copy of the settings.
    /// </summary>
    internal void Run(Hashtable properties)
    {
      try
      {
        MQTransactionRecovery mqTransactionRecovery = new MQTransactionRecovery();
        mqTransactionRecovery.InitializeForRecovery(properties);
      }
      catch
      {
        throw;
      }
    }

    /// <summary>
    /// Config and command line are not merged. If the config section yields any setting, the
    /// arguments are ignored entirely. If that config has neither a connection nor a channel name,
    /// connectionProperties stays empty and ValidateInput reports usage.
    /// </summary>
    private bool GetArguments(string[] args)
    {
      // First attempt to get parameters from the app config file.  
      // If any of these are found they will override parameters found on the command line.
      Hashtable props = MQDnetAppConfigReader.ReadFromAppConfig();
      bool status = false;

      if ((props != null) && (props.Count > 0))
      {
        // Before processing the Hashtable check to make sure the at least a Connname or Channel
        // name have been speoified in the configuration otherwise it may be that the wrong config
        // element has been created - this is not an error.  
        if (props.ContainsKey(connName) || props.ContainsKey(channelname))
        {
          connectionProperties = props;
          status = true;
        }
      }
      else
      {
        // Get the parameters from the command line
        status = ParseArgs(args);
      }

      // Check all the values have been set.
      ValidateInput();
      return status;
    }

    private bool ParseArgs(string[] args)
    {
      bool status = true;

      // No arguments and no config settings leads straight to the usage message.
      if (args.Length == 0)
      {
        throw new WmqDotnetXAMonitorException(MQDotnetXAMonitorTools.xadmRC_USAGE);
      }
      for (int i = 0; i < args.Length; i++)
      {
        if (args[i][0] != '-')
        {
          throw new WmqDotnetXAMonitorException(MQDotnetXAMonitorTools.xadmRC_INVALID_CMD_LINE_OPT, args[i]);
        }

        // Options are case-insensitive, so "-M" equals "-m". Options that take a value consume the
        // next argument through ++i. A repeated option makes Hashtable.Add throw
        // ArgumentException.
        switch (args[i].ToLower())
        {

          case "-m":
            connectionProperties.Add(qmgrName, args[++i]);
            break;

          case "-n":
            connectionProperties.Add(connName, args[++i]);
            break;

          case "-c":
            connectionProperties.Add(channelname, args[++i]);
            break;

          case "-i":
            // A flag with no value: it stores boolean true under "UserMode".
            connectionProperties.Add("UserMode", true);
            break;

          case "-dn":
            connectionProperties.Add(sslPeerName, args[++i]);
            break;

          case "-s":
            connectionProperties.Add(sslCipherSpec, args[++i]);
            break;

          case "-k":
            connectionProperties.Add(sslKeyRepository, args[++i]);
            break;

          case "-cr":
            connectionProperties.Add(sslCertRevocationCheck, args[++i]);
            break;

          case "-cl":
            connectionProperties.Add(certificateLabel, args[++i]);
            break;

          case "-sn":
            connectionProperties.Add(outboundSNI, args[++i]);
            break;

          case "-kr":
            connectionProperties.Add(sslKeyResetCount, args[++i]);
            break;

          default:
            throw new WmqDotnetXAMonitorException(MQDotnetXAMonitorTools.xadmRC_UNEXPECTED_CMD_LINE_OPT, args[i]);
            
        }
      }

      return status;
    }
    /// <summary>
    /// Checks run in order: empty table, then a missing connection name, a missing channel, an
    /// empty connection or channel, and finally any empty value. For example, "-n host(1414)" alone
    /// fails with the missing "Channel Name" error.
    /// </summary>
    private void ValidateInput()
    {
      if (connectionProperties.Count == 0)
      {
        throw new WmqDotnetXAMonitorException(MQDotnetXAMonitorTools.xadmRC_USAGE);
      }
      if (!connectionProperties.ContainsKey(connName))
        throw new WmqDotnetXAMonitorException(MQDotnetXAMonitorTools.xadmRC_MISSING_CMD_LINE_OPT, "ConnectionName");

      if (!connectionProperties.ContainsKey(channelname))
        throw new WmqDotnetXAMonitorException(MQDotnetXAMonitorTools.xadmRC_MISSING_CMD_LINE_OPT, "Channel Name");

      if ((connectionProperties[connName] == null) || (connectionProperties[connName].Equals(String.Empty)))
        throw new WmqDotnetXAMonitorException(MQDotnetXAMonitorTools.xadmRC_UNEXPECTED_CMD_LINE_OPT, "ConnectionName", "Empty String");

      if ((connectionProperties[channelname] == null) || (connectionProperties[channelname].Equals(String.Empty)))
        throw new WmqDotnetXAMonitorException(MQDotnetXAMonitorTools.xadmRC_UNEXPECTED_CMD_LINE_OPT, "Channel", "Empty String");

      foreach (DictionaryEntry item in connectionProperties)
      {
        // A boolean value such as UserMode becomes "True" and passes. An empty entry is reported
        // by its upper-cased key, for example "SSLPEERNAME".
        if (string.IsNullOrEmpty(item.Value.ToString()))
          throw new WmqDotnetXAMonitorException(MQDotnetXAMonitorTools.xadmRC_UNEXPECTED_CMD_LINE_OPT, item.Key.ToString().ToUpper(), "Empty String");
      }
    }
  }
}
