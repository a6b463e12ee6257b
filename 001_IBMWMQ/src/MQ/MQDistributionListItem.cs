using System;

namespace MQ
{
	/// <summary>
	/// One destination in a distribution list; the codes start at zero and the names empty until a
	/// send reports back for this item.
	/// </summary>
	public class MQDistributionListItem
	{
		private const String sccsid = "@(#) WMQ/MQDistributionListItem.cs, supportpacks, MA7P  1.1 03/02/05 10:21:17";
		private const String copyright_notice = "Licensed Materials - Property of IBM " +
			"5639-B43 (c) Copyright IBM Corp. 1997, 1999. All Rights Reserved. " +
			"US Government Users Restricted Rights - Use, duplication or disclosure " +
			"restricted by GSA ADP Schedule Contract with IBM Corp.";
		private const String clsName = "MQDistributionListItem";
		/// <summary>
		/// The last-reported completion code at the queue manager on behalf of the destination that is represented by this item in the distribution list.
		/// </summary>
		public int CompletionCode = 0;
		/// <summary>
		/// The last-reported reason code at the queue manager on behalf of the destination that is represented by this item in the distribution list.
		/// </summary>
		public int ReasonCode = 0;
		/// <summary>
		/// The name of the destination for the message, as reported in the object descriptor MQOD of the MQPUT.
		/// </summary>
		public string QueueName = "";
		/// <summary>
		/// The name of the destination queue manager for the message, as reported in the object descriptor MQOD.
		/// </summary>
		public string QueueManagerName = "";
		/// <summary>
		/// Leaves every field at its initializer, so an unsent item reads as code zero with empty
		/// queue and manager names.
		/// </summary>
		public MQDistributionListItem()
		{
		}
	}
}
