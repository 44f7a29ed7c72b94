using System;

namespace Privitix.Protocols.Obex.FTPClient
{
	/// <summary>
	/// Class used to dispatch any events.
	/// </summary>
	internal class EventDispatcher
	{
		/// <summary>
		/// The ObexEventArgs to hand over to the handler.
		/// </summary>
		private ObexEventArgs m_EventArgs=null;
		/// <summary>
		/// The ObexEvent Handler which is going to be called.
		/// </summary>
		private ObexEventHandler m_EventHandler=null;

		/// <summary>
		/// Creates an instance of an ObexEventDispatcher.
		/// </summary>
		/// <param name="obexEvent">The ObexEvent Handler which is going to be called</param>
		/// <param name="obexEventArgs">ObexEventArgs to hand over to Delegate.</param>
		public EventDispatcher(ObexEventHandler obexEvent, ObexEventArgs obexEventArgs)
		{
			m_EventArgs = obexEventArgs;
			m_EventHandler = obexEvent;
		}

		/// <summary>
		/// Method used to dispatch events.
		/// </summary>
		/// <param name="sender">Who sent the event.</param>
		/// <param name="evt">Empty event.</param>
		internal void Dispatch(object sender, EventArgs evt)
		{
			// A null handler means nothing is subscribed, and dispatching does nothing.
			if(m_EventHandler!=null)
			{
				m_EventHandler(sender, m_EventArgs);
			}
		}
	}
}
