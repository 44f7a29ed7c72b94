using System;
using System.Collections;
using System.IO;

namespace Privitix.Protocols.Obex.FTPClient
{
	/// <summary>
	/// Used to enqueue Obex operations to be run sequentially
	/// as performing a new Obex operation while performing another
	/// will make the process hang.
	/// </summary>
	internal class EventQueue
	{
		#region Public props
		/// <summary>
		/// Despite the name, this gets and sets m_alive, which starts as false.
		/// </summary>
		internal bool Dead
		{
			get
			{
				lock(m_objectShutdownSynchronize)
				{
					return m_alive;
				}
			}

			set
			{
				lock(m_objectShutdownSynchronize)
				{
					m_alive = value;
				}
			}
		}

		public bool Busy
		{
			get
			{
				lock(m_objectBusySynchronize)
				{
					return m_busy;
				}
			}
		}
		#endregion

		bool m_busy = false;
		private object m_objectBusySynchronize = new object();
		object m_objectShutdownSynchronize = new object();
		private object m_objectSynchronizeConnect = new object();

		System.Collections.Queue m_EventQueue=null;
		private bool m_alive=false;
		ThreadWrapper m_ThreadWrapper=null;
		System.IO.Stream m_streamObexStream=null;

		
		/// <summary>
		/// Creates an instance of EventQueue
		/// </summary>
		/// <param name="filebrowser">The FileBrowser performing the operations.</param>
		public EventQueue( FileBrowser filebrowser )
		{
			m_EventQueue = new Queue();
			m_ThreadWrapper = new ThreadWrapper(filebrowser, m_streamObexStream, this, new CleanUpHandler(CleanUp));
		}
		
		/// <summary>
		/// Enqueue an operation to happen sometime later on (FIFO), never lose it even if the thread
		/// creator stops it so at least it will run through this object.
		/// </summary>
		/// <param name="operation">The operation to perform.</param>
		/// <param name="param">The arguments needed.</param>
		/// <param name="synchronous">Run this task in sync or async.</param>
		public void Enqueue(StatusCode operation, object[] param, bool synchronous)
		{
			ObexQueueEvent queueEvent = new ObexQueueEvent();
			queueEvent.operation = operation;
			queueEvent.param = param;
			queueEvent.synchronized=synchronous;
			// Holding the queue lock keeps the Busy check and the start or enqueue step atomic
			// with respect to m_HandleEvents.
			lock(m_EventQueue.SyncRoot)
			{
				if(queueEvent.synchronized)
				{
					// A synchronous request is refused rather than queued while another operation
					// is running, because it would have to wait inside this lock.
					if(Busy)
					{
						throw new ObexException(ErrorCode.OperationsPending, "Operations pending.");
					}
					else
					{
						try
						{
							// Runs on the caller's thread while the queue lock is held, and the
							// exception comes back to the caller.
							m_ThreadWrapper.DoEvents(queueEvent);							
						}
						catch(System.ObjectDisposedException)
						{
							throw;
						}
						catch(ObexTimeoutException)
						{
							throw;
						}
						catch(ObexException)
						{
							throw;
						}
					}
				}
				else
				{
					if(Busy)
					{
						m_EventQueue.Enqueue(queueEvent);
					}
					else
					{
						// Busy is set before dispatch, so later asynchronous requests queue until
						// CleanUp clears it.
						lock(m_objectBusySynchronize)
						{
							m_busy=true;
						}
						m_ThreadWrapper.DoEvents(queueEvent);
					}
				}
			}
		}
		
		/// <summary>
		/// Called by ThreadWrapper after every operation, both synchronous and asynchronous, on the
		/// thread that ran it.
		/// </summary>
		private void CleanUp()
		{
			bool runNext;
			lock(m_EventQueue.SyncRoot)
			{
				runNext = !Dead && m_EventQueue.Count > 0;
				lock(m_objectBusySynchronize)
				{
					m_busy = runNext;
				}
			}

			// While Dead is true (m_alive set), queued operations stay in the queue and are not
			// started.
			if(runNext)
			{
				//Run next event if there is one.
				m_HandleEvents();
			}
		}

		/// <summary>
		/// Dequeues inside the lock but dispatches outside it, so Enqueue is not blocked while an
		/// operation runs.
		/// </summary>
		private void m_HandleEvents()
		{
			ObexQueueEvent thisEvent = null;

			lock(m_EventQueue.SyncRoot)
			{
				if(m_EventQueue.Count > 0)
				{
					lock(m_objectBusySynchronize)
					{
						m_busy = true;
					}
					thisEvent = (ObexQueueEvent)m_EventQueue.Dequeue();
				}
			}
			if(thisEvent!=null)
				m_ThreadWrapper.DoEvents(thisEvent);
		}
	}
}
