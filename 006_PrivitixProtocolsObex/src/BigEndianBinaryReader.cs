using System;
using System.IO;
using System.Threading;
namespace Privitix.Protocols.Obex
{
	/// <summary>
	/// This is a BinaryReader that knows how to handle Big Endian byte arrays in a way that 
	/// makes sense to OBEX.
	/// </summary>
	internal class BigEndianBinaryReader : BinaryReader
	{
		private static TimerCallback m_TimerCallBack = new TimerCallback(m_abortStreamRead);
		/// <summary>
		/// Each reader has its own timer, so a timeout aborts the stream of the reader that waited.
		/// </summary>
		private Timer m_TimerAbortTimer = null;


		private System.IO.Stream source = null;
		private bool m_boolTimedOut = false;
		private int m_iTimeout = -1;

		#region public props
		internal bool TimedOut { get { return m_boolTimedOut; } set { m_boolTimedOut = value; } }
		internal int TimeoutValue { get { return m_iTimeout; } set { m_iTimeout = value; } }
		#endregion public props
		/// <summary>
		/// A timeout of -1 means reads wait indefinitely, because the timer is never started with a
		/// finite due time.
		/// </summary>
		public BigEndianBinaryReader(System.IO.Stream input, int timeout) : base(input)
		{
			source = input;
			this.TimedOut = false;
			m_iTimeout = timeout;
			// The timer is created disarmed (due time -1) and is armed only around each blocking
			// read.
			m_TimerAbortTimer = new Timer(m_TimerCallBack, this, -1, -1);
		}

		public UInt16 readBigEndianUInt16()
		{
			try
			{
				byte[] buf;
				buf = new byte[2];
				int count = 0;
				// If the timer fires before both bytes arrive, the source stream is closed, Read
				// throws, and the catch turns that into a timeout exception.
				m_TimerAbortTimer.Change(TimeoutValue, -1);
				do
					count += ReadSome(buf, count, 2 - count);
				while (count != 2);
				m_TimerAbortTimer.Change(-1, -1);
									// The bytes are combined by shifting, so the first received
									// byte is always the high byte. For example, 0x01 0x02 gives
									// 0x0102 (258).
									if (BitConverter.IsLittleEndian)
				{
					return Convert.ToUInt16(buf[0] << 8 | buf[1]);
				}
				else
				{
					return Convert.ToUInt16(buf[1] << 8 | buf[0]);
				}
			}
			catch
			{
				m_TimerAbortTimer.Change(-1, -1);
				// TimedOut is never cleared after this, so a later read that fails for any other
				// reason is also reported as a timeout.
				if (TimedOut) throw new ObexTimeoutException(ErrorCode.Timeout, "Got tired of waiting.");
				throw;
			}
		}

		public byte ReadOneByte()
		{
			try
			{
				byte[] tempBuf = new byte[1];

				m_TimerAbortTimer.Change(TimeoutValue, -1);
				int count=0;
				
				// The index is fixed at 0, so the loop keeps going until Read returns one byte.
				do
					count += ReadSome(tempBuf, 0, 1);
				while (count != 1);

				m_TimerAbortTimer.Change(-1, -1);
				
				return tempBuf[0];
			}
			catch
			{
				m_TimerAbortTimer.Change(-1, -1);
				if (TimedOut) throw new ObexTimeoutException(ErrorCode.Timeout, "Got tired of waiting.");
				throw;
			}
		}

		public short ReadInt()
		{
			try
			{
				byte[] buf;
				buf = new byte[2];
				int count=0;
				m_TimerAbortTimer.Change(TimeoutValue, -1);
				do
					count += ReadSome(buf, count, 2 - count);
				while (count != 2);

				m_TimerAbortTimer.Change(-1, -1);

				// Unlike readBigEndianUInt16, this combines the bytes low byte first. For example,
				// 0x01 0x02 gives 0x0201 (513), and 0x10 0x90 the negative short 0x9010.
				return (short)(buf[1] << 8 | buf[0]);
			}
			catch
			{
				m_TimerAbortTimer.Change(-1, -1);
				if (TimedOut) throw new ObexTimeoutException( ErrorCode.Timeout, "Got tired of waiting.");
				throw;
			}
		}

		public byte[] ReadByteArray(int count)
		{
			try
			{
				// A zero count returns at once without arming the timer or touching the stream.
				if (count == 0) return new byte[0];
				byte[] tempBuffer = new byte[count];

				m_TimerAbortTimer.Change(TimeoutValue, -1);
				int currentcount=0;

				while ((currentcount = currentcount + ReadSome(tempBuffer, currentcount, count - currentcount)) != count) ;

				m_TimerAbortTimer.Change(-1, -1);
				return tempBuffer;
			}
			catch
			{
				m_TimerAbortTimer.Change(-1, -1);
				if (TimedOut) throw new ObexTimeoutException( ErrorCode.Timeout, "Got tired of waiting.");
				throw;
			}
		}

		/// <summary>
		/// The end of the stream (the peer closed it) ends the read instead of reading nothing for
		/// ever.
		/// </summary>
		private int ReadSome(byte[] buffer, int offset, int count)
		{
			int read = source.Read(buffer, offset, count);
			if (read == 0)
				throw new EndOfStreamException();
			return read;
		}

		/// <summary>
		/// Runs on a timer thread. Closing the stream is the only way to unblock a pending Read,
		/// and a failing Close is ignored so the timeout flag still stands.
		/// </summary>
		private static void m_abortStreamRead(object state)
		{
			BigEndianBinaryReader reader = (BigEndianBinaryReader)state;
			reader.TimedOut = true;
			try
			{
				reader.source.Close();
			}
			catch { }
		}

	}
}
