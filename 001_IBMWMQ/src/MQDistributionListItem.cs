using System;

namespace IBM.WMQ
{
	/// <summary> A class that represents a Distribution List Item: one destination in a distribution
	/// list; the codes start at zero and the names empty until a send reports back for this item.</summary>
	public class MQDistributionListItem
	{
		/// <summary>SCCS Information </summary>
		private const System.String sccsid = "@(#) WMQ/MQDistributionListItem.cs, supportpacks, MA7P  1.1 03/02/05 10:21:17";

		/// <summary>Copyright notice </summary>
		private const System.String copyright_notice = "Licensed Materials - Property of IBM " + "5639-B43 (c) Copyright IBM Corp. 1997, 1999. All Rights Reserved. " + "US Government Users Restricted Rights - Use, duplication or disclosure " + "restricted by GSA ADP Schedule Contract with IBM Corp.";

		/// <summary>Class name for tracing</summary>
		private const System.String clsName = "MQDistributionListItem";

		/// <summary>The completion code for the PUT operation: the last-reported completion code at the
		/// queue manager on behalf of the destination that is represented by this item in the
		/// distribution list. Refer to <code>MQException</code> for more details.</summary>
		public int CompletionCode = 0;

		/// <summary>The reason code for the PUT operation: the last-reported reason code at the queue
		/// manager on behalf of the destination that is represented by this item in the distribution
		/// list. Refer to <code>MQException</code> for more details.</summary>
		public int ReasonCode = 0;

		/// <summary>The name of the queue: the name of the destination for the message, as reported in
		/// the object descriptor MQOD of the MQPUT.</summary>
		public System.String QueueName = "";

		/// <summary>The name of the queue manager that owns the queue: the name of the destination queue
		/// manager for the message, as reported in the object descriptor MQOD.</summary>
		public System.String QueueManagerName = "";

		/// <summary>
		/// Leaves every field at its initializer, so an unsent item reads as code zero with empty
		/// queue and manager names.
		/// </summary>
		public MQDistributionListItem()
		{
		}
	}
}
