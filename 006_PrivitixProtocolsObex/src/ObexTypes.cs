using System;
using System.Threading;

namespace Privitix.Protocols.Obex
{
	/// <summary>
	/// OBEX operation codes and response codes as they go on the wire (final bit included), and
	/// the client's own operations that are never sent (Push, CreateDirectory). PutFile and
	/// GetFile name the Put and Get operations. Put is the PUT packet with more to come, Delete
	/// the final PUT (a PUT without a body deletes); GetPath is the final GET.
	/// </summary>
	public enum StatusCode
	{
		Put = 0x02,
		PutFile = Put,
		Get = 0x03,
		GetFile = Get,
		Connect = 0x80,
		Disconnect = 0x81,
		Delete = 0x82,
		GetPath = 0x83,
		SetPath = 0x85,
		Session = 0x87,
		Abort = 0xFF,
		ContinueFinal = 0x90,
		OkFinal = 0xA0,
		BadRequest = 0xC0,
		Unauthorized = 0xC1,
		Forbidden = 0xC3,
		Notfound = 0xC4,
		NotAcceptable = 0xC6,
		Timeout = 0xC8,
		Conflict = 0xC9,
		PreconditionFailed = 0xCC,
		UnsupportedMediaType = 0xCF,
		InternalServerError = 0xD0,
		NotImplemented = 0xD1,
		ServiceUnavailable = 0xD3,
		DatabaseFull = 0xE0,
		Push = 0x100,
		CreateDirectory = 0x101
	}

	/// <summary>
	/// OBEX header identifiers, and the fields of the CONNECT and SETPATH packets that come
	/// before the headers, in the order ObexMsg.GetBytes writes them: VERSION (OBEXVERSION), FLAGS
	/// (NCONNID), CONSTANTS (VAR1), MAXBUF (VAR2). The fields are above the one-byte range, so no
	/// header read from the wire is taken for one. ALL stands for every header.
	/// </summary>
	public enum Header
	{
		NAME = 0x01,
		TYPE = 0x42,
		DATE = 0x44,
		TARGET = 0x46,
		BODY = 0x48,
		EOBODY = 0x49,
		WHO = 0x4A,
		LENGTH = 0xC3,
		CONNID = 0xCB,
		VERSION = 0x100,
		OBEXVERSION = VERSION,
		FLAGS = 0x101,
		NCONNID = FLAGS,
		CONSTANTS = 0x102,
		VAR1 = CONSTANTS,
		MAXBUF = 0x103,
		VAR2 = MAXBUF,
		ALL = 0x1FF
	}

	/// <summary>What went wrong in an OBEX operation.</summary>
	public enum ErrorCode
	{
		NoError,
		Aborted,
		AlreadyConnected,
		AlreadyCopying,
		BadRequest,
		Conflict,
		CreateFolderDenied,
		DatabaseFull,
		DeleteDirectoryFailed,
		DisconnectFailed,
		Forbidden,
		InternalServerError,
		NoConnection,
		NotAcceptable,
		NotFound,
		NotImplemented,
		OperationsPending,
		SecurityAbort,
		SendDenied,
		ServiceUnavailable,
		SourceLost,
		StreamError,
		SystemError,
		Timeout,
		UnableToConnect,
		UnknownObexError,
		UnsupportedMediaType,
		WrongService
	}

	/// <summary>The events of the OBEX client.</summary>
	public enum EventType
	{
		ConnectBegin,
		ConnectEnd,
		DisconnectBegin,
		DisconnectEnd,
		PutFileBegin,
		PutFileEnd,
		PutFileProgress,
		GetFileBegin,
		GetFileEnd,
		GetFileProgress,
		CreateDirectoryStart,
		CreateDirectoryEnd,
		DeleteBegin,
		DeleteEnd,
		SetPathBegin,
		SetPathEnd,
		GetPathBegin,
		GetPathEnd,
		Error
	}

	/// <summary>The answer of a server's request handler.</summary>
	public enum Response
	{
		SUCCESS,
		ACCEPTED,
		BAD_REQUEST,
		DENIED,
		INTERNAL_SERVER_ERROR,
		NOT_FOUND,
		REQUEST_TIME_OUT
	}

	/// <summary>The services an ObexService offers.</summary>
	public enum ObexServiceType
	{
		ObexFTP,
		ObexObjectPush
	}

	/// <summary>The delegate of the OBEX client events.</summary>
	public delegate void ObexEventHandler( object sender, ObexEventArgs e );

	/// <summary>Called when a queued client operation has run.</summary>
	internal delegate void CleanUpHandler();

	/// <summary>
	/// The data of one transfer between a server session and its request handler, which run on
	/// different threads: what one writes the other reads. Read waits for data and gives -1 once
	/// the writer has closed the stream and all is read; with locking, Write waits while the
	/// reader is a buffer behind and has not closed it. Abort ends both waits.
	/// </summary>
	public class ObexStream
	{
		private const int LockingLimit = 65536;
		private readonly object m_lock = new object();
		private byte[] m_buffer = new byte[0];
		private long m_length;
		private bool m_abort;
		private bool m_done;

		public ObexStream()
		{
			EnableLocking = true;
		}

		/// <summary>Whether Write waits for the reader.</summary>
		public bool EnableLocking { get; set; }

		public bool Abort
		{
			get { return m_abort; }
			set
			{
				lock( m_lock )
				{
					m_abort = value;
					Monitor.PulseAll( m_lock );
				}
			}
		}

		/// <summary>Whether the writer has closed the stream.</summary>
		public bool IsDone
		{
			get { return m_done; }
			set
			{
				lock( m_lock )
				{
					m_done = value;
					Monitor.PulseAll( m_lock );
				}
			}
		}

		/// <summary>All bytes written.</summary>
		public long Length
		{
			get { return m_length; }
		}

		public void Write( byte[] data, int offset, int count )
		{
			lock( m_lock )
			{
				while( EnableLocking && m_buffer.Length >= LockingLimit && !m_abort && !m_done )
					Monitor.Wait( m_lock );
				byte[] joined = new byte[m_buffer.Length + count];
				Buffer.BlockCopy( m_buffer, 0, joined, 0, m_buffer.Length );
				Buffer.BlockCopy( data, offset, joined, m_buffer.Length, count );
				m_buffer = joined;
				m_length += count;
				Monitor.PulseAll( m_lock );
			}
		}

		/// <summary>
		/// Up to count bytes; 0 on an abort, -1 at the end. A count of 0 only waits until the
		/// writer has written or closed, and gives 0.
		/// </summary>
		public int Read( byte[] data, int offset, int count )
		{
			lock( m_lock )
			{
				while( m_buffer.Length == 0 && !m_done && !m_abort )
					Monitor.Wait( m_lock );
				if( count == 0 )
					return 0;
				if( m_buffer.Length == 0 )
					return m_done ? -1 : 0;
				int n = Math.Min( count, m_buffer.Length );
				Buffer.BlockCopy( m_buffer, 0, data, offset, n );
				byte[] rest = new byte[m_buffer.Length - n];
				Buffer.BlockCopy( m_buffer, n, rest, 0, rest.Length );
				m_buffer = rest;
				Monitor.PulseAll( m_lock );
				return n;
			}
		}

		/// <summary>Drops what is not read yet.</summary>
		public void Flush()
		{
			lock( m_lock )
			{
				m_buffer = new byte[0];
				Monitor.PulseAll( m_lock );
			}
		}

		/// <summary>The writer is done: the reader gets -1 after the rest.</summary>
		public void CloseStream()
		{
			IsDone = true;
		}
	}
}
