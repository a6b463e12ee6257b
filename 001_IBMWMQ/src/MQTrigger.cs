namespace IBM.WMQ
{
	/// <summary> A trigger message in its character form (MQTMC2), as a triggered program gets it on
	/// its command line</summary>
	public class MQTrigger
	{
		private readonly string tmc;

		public MQTrigger(string triggerMessage)
		{
			tmc = triggerMessage ?? "";
		}

		/// <summary>QName: 48 characters after StrucId and Version</summary>
		public string QueueName
		{
			get { return Field(8, 48); }
		}

		/// <summary>UserData: 128 characters after ProcessName, TriggerData, ApplType, ApplId and EnvData</summary>
		public string UserData
		{
			get { return Field(556, 128); }
		}

		/// <summary>QMgrName: the last 48 characters</summary>
		public string QueueManagerName
		{
			get { return Field(684, 48); }
		}

		private string Field(int offset, int length)
		{
			if (offset >= tmc.Length)
			{
				return "";
			}
			return tmc.Substring(offset, System.Math.Min(length, tmc.Length - offset)).Trim();
		}
	}
}
