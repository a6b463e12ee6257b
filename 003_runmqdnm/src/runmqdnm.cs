using System;
using System.Runtime.InteropServices;
using System.Threading;
using System.EnterpriseServices;
using IBM.WMQ;
#pragma warning disable CS8600, CS8602

namespace runmqdnm
{
  /// <summary>
  /// Contract between the launcher and a monitor thread. Every property must be set before
  /// ProcessQueue is called, because ProcessQueue reads them without checking.
  /// </summary>
  internal interface IDotNetMonitor // interface definition
  {
   DotNetMonitorApp AppInstance
    {
      get;
      set;
    }

   ManualResetEvent CompleteEvent
    {
      get;
      set;
    }

   Type ClassRef
    {
      get;
      set;
    }

   string? QMgrName
    {
      get;
      set;
    }

   string? QueueName
    {
      get;
      set;
    }

   int Timeout
    {
      get;
      set;
    }

   int LoopTimeout
    {
      get;
      set;
    }

   string? Param
    {
      get;
      set;
    }

   int ThreadID
    {
      get;
      set;
    }

   int BackoutThreshold
    {
      get;
      set;
    }

   string? BackoutQueueName
    {
      get;
      set;
    }

   string? DeadQueueName
    {
      get;
      set;
    }

   bool Triggered
    {
      get;
      set;
    }

   int GMOOptions
    {
      get;
      set;
    }

    int PMOOptions
    {
      get;
      set;
    }

    // Procedure to be implemented
    void ProcessQueue();
  }

  /// <summary>
  /// Main class - for invocation from the command line.
  /// </summary>
  [Guid("552B3315-F5DD-11D8-8EEC-000255194318")]
  public class runmqdnm : DotNetMonitorBaseObject
  {
    // Source file version identifier
    private const string sccsid = "@(#) MQMBID sn=p931-L221006.DE su=_dnSbd0V_Ee2dRqwBk3Fcvg pn=basedotnet/runmqdnm/pc/winnt/runmqdnm.cs";

    //
    // Name: Main
    //
    // Description: Main entry point if using the class fom the command line
    //
    // Parameters:  string[] args   - command line arguments
    //
    // Returns:     int             - error return code to Launcher
    //
    [STAThread]
    static int Main(string[] args)
    {
      // Trace our entry on the thread we've been given
      TrEntry(0);

      // Since this executable is run by the command line, print a copyright notice
      CommonServices.DisplayCopyright();

      // Call the main app stuff always on a new thread
      try
      {
        // An object to contain everything we do
        DotNetMonitorApp app = new DotNetMonitorApp();

        // Parse the command line
        if (app.ParseCommandLine(args) == 0)
        {
          // Perform specific instance initialisation - i.e. handle monitor properties
          // and subsequently create a monitor thread for each monitor on the queue of this 
          // queue manager.
          if (app.InitInstance() == 0)
          {
            // Create a new thread to run the primary runmq activity
            Thread TheMonitorThread = new Thread(app.MonitorQueue);

            // Start the monitor thread.
            TheMonitorThread.Start();

            // Wait for the thread to exit
            TheMonitorThread.Join();
          }
        }
      }
      catch (Exception ex)
      {
        // Set the correct application RC
        DotNetMonitorBaseObject.applicationRC = rdmRC_UNEXPECTED;
        // Any exception escaping the monitor thread setup is reported and turned into exit code
        // 71. It is not allowed to propagate out of Main.
        DisplayUnexpectedException(ex);
        TrException(0, ex);
      }
      finally
      {
        // Trace our exit on the thread we've been given
        TrExit(0);
      }

      // Only a nonzero code is rebased. Subtracting from zero would give a negative exit code.
      if (applicationRC != 0)
      {
        // Application codes are kept in the form used for messages and mapped back to a small
        // process exit code here. For example, 28712 becomes 40, 28721 becomes 49 and 28743
        // becomes 71. Zero is left alone so that success still exits with 0.
        applicationRC -= 28672;
      }

      return (int)applicationRC;
    }
  }
}
