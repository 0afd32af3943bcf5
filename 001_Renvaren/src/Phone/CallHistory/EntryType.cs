namespace Renvaren.Phone.CallHistory
{
	/// <summary>
	/// The kind of a call log entry, as the log's IOM value gives it.
	/// </summary>
	public enum EntryType
	{
		Missed = 0,
		Incoming = 1,
		Outgoing = 2
	}

	public enum CallDirection
	{
		Incoming,
		Outgoing
	}
}
