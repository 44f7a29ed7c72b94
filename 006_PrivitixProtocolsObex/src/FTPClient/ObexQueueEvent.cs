namespace Privitix.Protocols.Obex.FTPClient
{
	/// <summary>
	/// An Obex operation waiting in the EventQueue.
	/// </summary>
	internal class ObexQueueEvent
	{
		/// <summary>
		/// The operation to perform.
		/// </summary>
		public StatusCode operation;
		/// <summary>
		/// The arguments needed.
		/// </summary>
		public object[] param;
		/// <summary>
		/// Run this task in sync or async.
		/// </summary>
		public bool synchronized;

		public ObexQueueEvent()
		{
		}
	}
}
