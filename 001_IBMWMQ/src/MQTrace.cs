using System;
using System.Text;
using System.Runtime.InteropServices;

namespace IBM.WMQ
{
	/// <summary> Tracing class for MQ classes for .NET</summary>
	internal sealed class MQTrace
	{
		/// <summary>SCCS Information </summary>
		private const System.String sccsid = "@(#) WMQ/MQTrace.cs, supportpacks, MA7P  1.1 03/02/05 10:21:34";

		/// <summary>Copyright notice </summary>
		private const System.String copyright_notice = "Licensed Materials - Property of IBM 5639-B43 " + "(c) Copyright IBM Corp. 1997, 1999. All Rights Reserved. " + "US Government Users Restricted Rights - Use, duplication or disclosure " + "restricted by GSA ADP Schedule Contract with IBM Corp.";

		/// <summary>Class name for tracing </summary>
		private const System.String clsName = "MQTrace";

		/// <summary>Trace detail level: default.</summary>
		private const UInt16 xtrDFT_DETAIL = 0;

		/// <summary>Control area for this thread</summary>
		unsafe private static uint * pCtl = null;

		/// <summary>Pointer to the trace isActive flag</summary>
		unsafe private static int * pTraceStatus = null;

		/// <summary>XCS external storage area</summary>
		private static xcsHPOOL hPool;

		/// <summary>Return code of the XCS initialisation</summary>
		private static uint csrc = 0;

		#region EXTERNS

		[DllImport("amqxcs2.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern uint xcsInitialize(UInt16 scope, UInt16 attributes,
							byte[] charName, byte[] charPrefix,
							ref xcsHPOOL hPool);

		[DllImport("amqxcs2.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern uint xcsTerminate(xcsHPOOL hpool, UInt16 scope);

		[DllImport("amqxcs2.dll", CallingConvention = CallingConvention.Cdecl)]
		unsafe static internal extern int * xtr_getTraceStatus();

		[DllImport("amqxcs2.dll", CallingConvention = CallingConvention.Cdecl)]
		unsafe static internal extern uint * xcsDetachThread();

		[DllImport("amqxcs2.dll", CallingConvention = CallingConvention.Cdecl)]
		unsafe static internal extern uint xcsAttachThread(uint * pCtl);

		[DllImport("amqxcs2.dll", CallingConvention = CallingConvention.Cdecl)]
		unsafe static internal extern uint xtr_fnc_entryFn(uint * pCtl, uint component, uint module);

		[DllImport("amqxcs2.dll", CallingConvention = CallingConvention.Cdecl)]
		unsafe static internal extern uint xtr_fnc_retcodeFn(uint * pCtl, uint component, uint module, uint rc);

		[DllImport("amqxcs2.dll", CallingConvention = CallingConvention.Cdecl)]
		unsafe static extern private uint xtr_text(byte * pText);

		[DllImport("amqxcs2.dll", CallingConvention = CallingConvention.Cdecl)]
		unsafe static extern private uint xtr_printfFn(uint * pCtl, uint component, uint module, UInt16 detail, byte *pFormatString);
		#endregion EXTERNS

		//
		// This is where we talk to C++ land.  In here we register and generally help with
		// tracing.
		//
		static unsafe MQTrace()
		{
			// Locking the type object shares one lock with Entry, Exit and Trace, so no native
			// call runs before the pointers are set.
			lock(typeof(MQTrace))
			{

				hPool = new xcsHPOOL();
				// The native pool is set up once per process here; all later trace calls are
				// skipped unless this returned zero.
				csrc = xcsInitialize(48, 6, null, null, ref hPool);

				// if the call succeeds then we have a thread function 
				// to say we are alive for the first time
				if (csrc == 0)
				{
					// Get the Control object associated with this thread
					pCtl = xcsDetachThread();

					// Initialise the Trace status flag
					pTraceStatus = xtr_getTraceStatus();
				}

                // These records go through the same guards as any other trace, so they are dropped
                // when tracing is off at load time.
                Trace(clsName, "Assembly: " + MQEnvironment.AssemblyName);
                Trace(clsName, "WMQ Version: " + MQEnvironment.MQVersion);
                Trace(clsName, "WMQ Release: " + MQEnvironment.MQRelease);
                Trace(clsName, "WMQ CSD Applied: " + MQEnvironment.MQCSDApplied);

            }
		} // static MQTrace

		unsafe ~MQTrace()
		{
			lock(typeof(MQTrace))
			{
				// Terminate only a pool that initialised, matching the success test in the static
				// constructor.
				if(csrc == 0)
				{
					// The native control area is attached back to the finalizing thread before the
					// pool is terminated, since xcsDetachThread freed it from the constructing
					// thread.
					xcsAttachThread(pCtl);
					xcsTerminate(hPool, 7);
				}
			}
		} // ~MQTrace

		public static unsafe void Entry(uint component, 
							   uint module)
		{
			// Synchronize to prevent multiple threads having control at 
			// same time.  This will only happen in connection handle creation or
			// in a connection closing where there are multiple threads that were generated
			// using the connections start thread.
			lock(typeof(MQTrace))
			{
				// Call xtr_fnc_entryFn only if tracing is active and something was 
				// instantiated properly in the static constructor
				if ((0 == csrc) && (null != pCtl)
					&& (null != pTraceStatus) && (-1 != *pTraceStatus))
				{
					// A status of -1 means tracing is off, so the native call is skipped and costs
					// nothing.
					xtr_fnc_entryFn(pCtl, component, module);
				}
			}
		} // Entry

		public static unsafe void Exit(uint component, 
									   uint module, 
									   int compCode,
			                           int reason)
		{
			// Synchronize to prevent multiple threads having control at 
			// same time.  This will only happen in connection handle creation or
			// in a connection closing where there are multiple threads that were generated
			// using the connections start thread.
			lock(typeof(MQTrace))
			{
				// Call xtr_fnc_retcodeFn only if tracing is active and something was 
				// instantiated properly in the static constructor
				if ((0 == csrc) && (null != pCtl)
					&& (null != pTraceStatus) && (-1 != *pTraceStatus))
				{
					// Note that for the exit function return code only a uint 
					// is used so we need to convert our int reason into a uint
					xtr_fnc_retcodeFn(pCtl, component, module, (uint) reason);
				}
			}
		} // Exit

		public static unsafe void Trace(uint component, 
			                          uint module, 
			                          string traceText)
		{
			// Synchronize to prevent multiple threads having control at 
			// same time. 
			lock(typeof(MQTrace))
			{
				// Now lets check whether the Trace is going to be of use and lets
				// also check to make sure something has been instantiated properly
				if ((0 == csrc) && (null != pTraceStatus)
					&& (-1 != *pTraceStatus))
				{
					// Convert the C# Unicode internal string into a C ascii string

					// This is an ASCII string so just create a byte array with room for the terminator
					byte[] asciiTextBytes = new Byte[traceText.Length + 1];
					// The byte count is always traceText.Length, so the last array slot stays zero
					// and terminates the C string. For "abc" the array holds four bytes and the
					// fourth is zero.
					Encoding.ASCII.GetBytes(
						traceText,
						0,
						(asciiTextBytes.GetLength(0) > traceText.Length) ? traceText.Length : asciiTextBytes.GetLength(0),
						asciiTextBytes,
						0);

					// Enact trace
					fixed(byte *asciiTextPointer = &asciiTextBytes[0])
					{
						// Text passes as the format string at default detail, so any percent sign
						// in traceText reaches the native formatter unescaped.
						xtr_printfFn(pCtl, component, module, xtrDFT_DETAIL, asciiTextPointer);
					}
				}
			}
		} // Trace

		public static unsafe void Trace(string clsName, 
									   string traceText)
		{
			// Synchronize to prevent multiple threads having control at 
			// same time. 
			lock(typeof(MQTrace))
			{
				// Now lets check whether the Trace is going to be of use and lets
				// also check to make sure something has been instantiated properly
				if ((0 == csrc) && (null != pTraceStatus)
					&& (-1 != *pTraceStatus))
				{
					// Convert the C# Unicode internal string into a C ascii string

					// This is an ASCII string so just create a byte array with room for the terminator
					byte[] asciiTextBytes = new Byte[traceText.Length + 1];
					Encoding.ASCII.GetBytes(
						traceText,
						0,
						(asciiTextBytes.GetLength(0) > traceText.Length) ? traceText.Length : asciiTextBytes.GetLength(0),
						asciiTextBytes,
						0);

					// Enact trace
					fixed(byte *asciiTextPointer = &asciiTextBytes[0])
					{
						// Unlike the component overload, this needs no control area, so it does
						// not test pCtl.
						xtr_text(asciiTextPointer);
					}
				}
			}
		} // Trace
		#region xcsHPOOL
	/// <summary>
	/// Sequential layout keeps the three fields in native order so the pool handle can pass by
	/// reference to xcsInitialize and by value to xcsTerminate.
	/// </summary>
	[StructLayout(LayoutKind.Sequential)]
	internal struct xcsHPOOL
	{
		public UInt32 subpoolId;
		public UInt32 extentId;
		public UInt32 offset;
	}
	#endregion xcsHPOOL
	}
}
