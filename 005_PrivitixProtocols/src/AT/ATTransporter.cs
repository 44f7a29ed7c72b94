using System;
using System.Collections;
using System.IO;
using System.Threading;
using System.Windows.Forms;

namespace Privitix.Protocols.AT
{	
	/// <summary>
	/// Sends AT commands to a device over a connected stream and collects the responses,
	/// either blocking or asynchronously.
	/// </summary>
	public class ATTransporter
	{
		System.IO.Stream m_steamCurrent;
		System.Collections.ArrayList m_listResult;
		ATCommand[] m_ATCommandSpecials;
		bool m_timeOutRead;
		bool m_timeOutWrite;
		bool m_inOperationPrivate;
		string m_strTotalReturn;
		ATCommand m_currentCommand;
		string m_strATCommand;
		private bool m_inOperation
		{
			get
			{
				return m_inOperationPrivate;
			}
			set
			{
				m_inOperationPrivate = value;
				// Ending an operation always clears the abort flag, so a Cancel affects only the
				// operation that was running when it was called.
				if( m_inOperationPrivate == false )
				{	
					m_blAborted = false;
				}
			}
		}

		System.Windows.Forms.Control m_ControlParent;
		bool m_blAborted;
		/// <summary>
		/// The lock is static, so every instance shares it when reading or writing Parent.
		/// </summary>
		private static object synchronizeParent = new object();

		/// <summary>
		/// The Control that should be considered the parent of the SerialPort instance. If you are using the 
		/// SerialPortStream or SerialMultiPortStream class any operations performed using the
		/// asynchronous methods will block the operations of the control parent. (Might result 
		/// in a .NET Compact Framework Runtime warning). To solve this
		/// it is advable to set the parent control here.
		/// </summary>
		public System.Windows.Forms.Control Parent
		{
			get
			{
				System.Windows.Forms.Control control;
				lock( synchronizeParent )
				{
					control = m_ControlParent;
				}
				return control;
				
			}
			set
			{
				lock( synchronizeParent )
				{
					m_ControlParent = value;
				}
			}
	
		}
		
		/// <summary>
		/// The delegate that will handle the ExecuteATLineCompleted event
		/// </summary>
		public event ATEventHandler ExecuteATLineCompleted;
		/// <summary>
		/// The delegate that will handle the ExecuteATCompleted event
		/// </summary>
		public event ATEventHandler ExecuteATCompleted;
		/// <summary>
		/// The delegate that will handle the ATExecuteError event
		/// </summary>
		public event ATEventHandler ExecuteATError;
		
		//byte[] declarations
		private byte[] m_bBuffer = new byte[25]; //Used to get more speed. Cannot set the buffer of the stream
		//timer declatarions
		System.Threading.Timer m_timerReadTimeOut;
		System.Threading.Timer m_timerWriteTimeOut;
		
		System.Threading.Timer m_timerReadTimeOutAsync;
		System.Threading.Timer m_timerWriteTimeOutAsync;
		
		//Callback methods
		System.Threading.TimerCallback m_timerReadTimeOutDelegate;
		System.Threading.TimerCallback m_timerWriteTimeOutDelegate;
		
		System.Threading.TimerCallback m_timerReadTimeOutAsyncDelegate;
		System.Threading.TimerCallback m_timerWriteTimeOutAsyncDelegate;

		/// <summary>
		/// Constructs a new ATTransporter instance.
		/// </summary>
		public ATTransporter()
		{	
			m_inOperation = false;

			//Init the txtimeout
			m_timerReadTimeOutDelegate = new TimerCallback( m_readTimeOut );
			// A due time of -1 creates the timer disarmed. It is armed per command only when that
			// command has TimeOutEnabled.
			m_timerReadTimeOut = new System.Threading.Timer( m_timerReadTimeOutDelegate, this, -1, -1 );
			
			m_timerWriteTimeOutDelegate = new TimerCallback( m_writeTimeOut );
			m_timerWriteTimeOut = new System.Threading.Timer( m_timerWriteTimeOutDelegate, this, -1, -1 );
			
			//For asyncron functions
			m_timerReadTimeOutAsyncDelegate = new TimerCallback( m_readTimeOutAsync );
			m_timerReadTimeOutAsync = new System.Threading.Timer( m_timerReadTimeOutAsyncDelegate, this, -1, -1 );
			
			m_timerWriteTimeOutAsyncDelegate = new TimerCallback( m_writeTimeOutAsync );
			m_timerWriteTimeOutAsync = new System.Threading.Timer( m_timerWriteTimeOutAsyncDelegate, this, -1, -1 );

			m_listResult = new ArrayList();
			//Add the cellfones Commandstrings. Add more if neccesary
			ArrayList ATCommandArray = new ArrayList ();
			
			ATCommand ATCommandATDTn = new ATCommand
				();
			ATCommandATDTn.CommandString = new string [] {"ATDTn*"};
			// Dialing commands have no timeout and finish only when a trigger word such as NO
			// CARRIER or ERROR arrives.
			ATCommandATDTn.TriggerWords = new string [] {@"ERROR"+"\r\n", @"NO CARRIER"+"\r\n"};
			ATCommandATDTn.TimeOutEnabled = false;
			ATCommandATDTn.Type = ATCommandType.ATDT;
			// m_findCommand returns the first entry whose Compare matches, so the order of this
			// list decides which entry wins when more than one could match.
			ATCommandArray.Add ( ATCommandATDTn );
			
			ATCommand ATCommandATD = new ATCommand();
			ATCommandATD.CommandString = new string [] {"ATD*"};
			ATCommandATD.TriggerWords = new string [] {@"ERROR"+"\r\n", @"NO CARRIER"+"\r\n"};
			ATCommandATD.TimeOutEnabled = false;
			ATCommandATD.Type = ATCommandType.ATD;
			ATCommandArray.Add ( ATCommandATD );
			
			ATCommand ATCommandATCMGS = new ATCommand();
			ATCommandATCMGS.CommandString = new string [] {"AT+CMGS"};
			// The ">" prompt ends the exchange so that the caller can send the message body.
			ATCommandATCMGS.TriggerWords = new string [] {@">", @"ERROR"+"\r\n"};
			ATCommandATCMGS.Type = ATCommandType.ATCMGS;
			ATCommandArray.Add ( ATCommandATCMGS );
			
			ATCommand ATCommandATCMGW = new ATCommand();
			ATCommandATCMGW.CommandString = new string [] {"AT+CMGW"};
			ATCommandATCMGW.TriggerWords = new string [] {@">", @"ERROR"+"\r\n"};
			ATCommandATCMGW.Type = ATCommandType.ATCMGW;
			ATCommandArray.Add ( ATCommandATCMGW );
			
			ATCommand ATCommandATCMGR = new ATCommand();
			ATCommandATCMGR.CommandString = new string [] {"AT+CMGR"};
			ATCommandATCMGR.TriggerWords = new string [] {@"ERROR"+"\r\n", "ERROR: 500\r\n", "ERROR: 321\r\n", @"OK"+"\r\n"};
			ATCommandATCMGR.Type = ATCommandType.ATCMGR;
			ATCommandArray.Add ( ATCommandATCMGR );
			
			ATCommand ATCommandATCPMS = new ATCommand();
			ATCommandATCPMS.CommandString = new string [] {"AT+CPMS"};
			ATCommandATCPMS.TriggerWords = new string [] {@"ERROR"+"\r\n", "ERROR: 500\r\n", @"OK"+"\r\n"};
			ATCommandATCPMS.Type = ATCommandType.ATCPMS;
			ATCommandArray.Add ( ATCommandATCPMS );
	
			// Commands not in this table get a default ATCommand from m_findCommand.
			m_ATCommandSpecials = (ATCommand[])ATCommandArray.ToArray( typeof( ATCommand ) );
		}
		
		/// <summary>
		/// Connects to a specified Stream (that must already be open)
		/// </summary>
		/// <exception cref="ATException">If connection times out.</exception>
		/// <param name="serviceStream">A service stream returned by one of the Connect methods in ServiceStreamConnect</param>
		public void Connect( Stream serviceStream )
		{
			if( serviceStream == null )
			{
				throw new ArgumentNullException( ATTextMessages.ErrorNullStream );
			}
			// Connecting again closes the previous stream first. Errors while closing it are
			// ignored.
			if( m_steamCurrent != null )
			{
				try
				{
					m_steamCurrent.Close();
				}catch( Exception )
				{}
			}
			m_steamCurrent = null;
			
			try
			{
				m_steamCurrent = serviceStream;
			}catch( Exception e )
			{
				throw new ATException( ATErrorCodeType.UnableToConnect , ATTextMessages.ErrorUnableToConnect, e );
			}
		}

		/// <summary>
		/// Disconnects a service stream.
		/// </summary>
		/// <exception cref="ATException">If disconnection times out.</exception>
		public void Disconnect()
		{	
			if( m_steamCurrent != null )
			{
				try
				{
					m_steamCurrent.Close();
					m_steamCurrent = null;
				}catch( Exception )
				{
					throw new ATException( ATErrorCodeType.UnableToDisconnect, ATTextMessages.ErrorUnableToDisconnect );
				}					
			}
			else
			{
				throw new ATException( ATErrorCodeType.NoConnection, ATTextMessages.ErrorNoConnection);
			}
		}

		/// <summary>
		/// Executes an AT command and blocks until AT operation is done. Returns an array of the result.
		/// </summary>
		/// <remarks>
		/// The method will block until the AT command operation is completed. If an exception is thrown the stream will be closed.
		/// The following codes are valid for an ATErrorCode through and ATException: 
		/// SystemError, NoConnection, NotCompleted and ReadWriteTimeout.
		/// </remarks>
		/// <exception cref="ATException">If an error occurred while executing the AT command.</exception>
		/// <exception cref="System.ArgumentNullException">A parameter is null.</exception>
		/// <param name="commandString">A string containing the command to be sent.</param>

		public string[] ExecuteAT( string commandString )
		{
			// Each guard failure has its own branch below.
			if( ( ( commandString != null ) && !m_inOperation ) && ( m_steamCurrent != null) )
			{
				m_inOperation = true;
				//reset member variables, only once no operation is running that still uses them
				m_listResult.Clear(); 
				m_timeOutRead = false;
				m_timeOutWrite = false;
				// The command must be terminated before lookup and writing, because lookup and the
				// later response check use this terminated form.
				m_strATCommand =  Privitix.Protocols.SMS.StringParser.AddEnd( commandString );
				m_currentCommand = m_findCommand( m_strATCommand );
				if( m_currentCommand.TimeOutEnabled )
					m_timerWriteTimeOut.Change( m_currentCommand.TimeOutTime, -1 );
						
				//NOTE: never 'write' commands encoded in UTF8 (which is the default encoding in .NET) 'cause they will destroy the AT line parser and serial port
				byte[] bCharArray = Privitix.Protocols.SMS.StringParser.StringToByte( m_strATCommand );
				
				try
				{
					m_steamCurrent.Write( bCharArray, 0 , bCharArray.Length ) ;
				}catch( Exception e )
				{	
					// A Cancel also closes the stream, so an abort ends up here and returns null
					// instead of throwing. The flag is read before ending the operation clears it.
					bool aborted = m_blAborted;
					m_inOperation = false;
					if( aborted )
						return null;
					if( m_timeOutRead == true )
					{
						// Whatever was read so far is joined into the timeout message so the
						// caller can see the partial reply.
						string[] strarrayResult = new string[ 0 ];
						try
						{
							strarrayResult =new string[ m_listResult.Count ]; 
							strarrayResult = (string[])m_listResult.ToArray( typeof(string) );
						}catch( Exception )
						{}
						string strResult = "";
						for( int i = 0; i < strarrayResult.Length; ++i )
						{
							strResult = strResult + strarrayResult[i];
						}						
						throw new ATException( ATErrorCodeType.ReadTimeout, String.Format( ATTextMessages.ErrorReadTimeout , commandString, strResult ) );
					}
					else if( m_timeOutWrite == true )
					{
						string[] strarrayResult = new string[ 0 ];
						try
						{
							strarrayResult =new string[ m_listResult.Count ]; 
							strarrayResult = (string[])m_listResult.ToArray( typeof(string) );
						}catch( Exception )
						{}
						string strResult = "";
						for( int i = 0; i < strarrayResult.Length; ++i )
						{
							strResult = strResult + strarrayResult[i];
						}
						throw new ATException( ATErrorCodeType.WriteTimeout, String.Format( ATTextMessages.ErrorWriteTimeout,commandString,strResult ) );
					}
					else
					{
						m_inOperation = false;
						throw new ATException( ATErrorCodeType.SystemException, ATTextMessages.ErrorSystemException, e );
					}
				}
				m_timerWriteTimeOut.Change( -1, -1 );
				m_currentCommand = m_findCommand( m_strATCommand );
				if( m_currentCommand.ResponseExp )
				{
					//bool for When true loop should stop because an acceptable response was received
					bool blEndResult = false;
					//Used to store a total response. This is used to check for correct response for the send command
					string strTotalResult = "";
					//Stop LOOP1
					while( blEndResult == false && ( m_blAborted == false ) )
					{
						// The timer is re-armed before every single byte, so TimeOutTime limits
						// the gap between bytes, not the whole reply.
						if( m_currentCommand.TimeOutEnabled  )
						{ 	
							m_timerReadTimeOut.Change( m_currentCommand.TimeOutTime, -1 );
						}
						// Reads one byte at a time so the trigger check runs after every
						// character. The result list therefore holds one-character strings.
						byte[] bReadBuffer =new byte[1];
						try
						{	
							if( m_steamCurrent.Read( bReadBuffer, 0, 1  ) == 0 )
								throw new EndOfStreamException();
						}catch( Exception ex )
						{
							// The flag is read before ending the operation clears it.
							bool aborted = m_blAborted;
							m_inOperation = false;
							if( aborted )
								return null;
							if( m_timeOutRead == true )
							{
								string[] strarrayResult = new string[ 0 ];
								try
								{
									strarrayResult =new string[ m_listResult.Count ]; 
									strarrayResult = (string[])m_listResult.ToArray( typeof(string) );
								}catch( Exception )
								{}
								string strResult = "";
								for( int i = 0; i < strarrayResult.Length; ++i )
								{
									strResult = strResult + strarrayResult[i];
								}
								throw new ATException( ATErrorCodeType.ReadTimeout, String.Format( ATTextMessages.ErrorReadTimeout, commandString, strResult  ));
							}
							else if( m_timeOutWrite == true )
							{
								string[] strarrayResult = new string[ 0 ];
								try
								{
									strarrayResult =new string[ m_listResult.Count ]; 
									strarrayResult = (string[])m_listResult.ToArray( typeof(string) );
								}catch( Exception )
								{}
								string strResult = "";
								for( int i = 0; i < strarrayResult.Length; ++i )
								{
									strResult = strResult + strarrayResult[i];
								}
								m_inOperation = false;
								throw new ATException( ATErrorCodeType.WriteTimeout, String.Format( ATTextMessages.ErrorWriteTimeout, commandString, strResult ) );
							}
							else
							{
								throw new ATException( ATErrorCodeType.SystemException, ATTextMessages.ErrorSystemException, ex );
							}
						}
						m_timerReadTimeOut.Change( -1, -1 );
						System.Text.ASCIIEncoding encoding =new System.Text.ASCIIEncoding();
						string strReadResult = "";
						if( bReadBuffer.Length > 0 )
						{
							strReadResult = encoding.GetString(bReadBuffer,0,bReadBuffer.Length);
						}					
						//While it waits for an acceptable result it adds the result to an ArrayList
						m_listResult.Add( strReadResult );
						//Stores the current result string
						strTotalResult = strTotalResult + strReadResult;
						//Checks if the current result string is a caught key event
						if( m_currentCommand.CheckExpectedReturn( strTotalResult,m_strATCommand ) )
						{
							blEndResult =true;
						}						
					}
				}
				// If the command expects no response, the array is empty.
				string[] resultArray = new string[0];
				try
				{
					//Convert the ArrayList to an string array
					resultArray = new string[ m_listResult.Count ]; 
					resultArray = (string[])m_listResult.ToArray( typeof(string) );
				}catch( Exception )
				{}
				//Return the string array with result obtained from the cellfone
				m_inOperation = false;
				return resultArray;	
			}
			else 
			{
				if( m_inOperation ==true )
				{
					throw new ATException( ATErrorCodeType.NotCompleted,ATTextMessages.ErrorNotCompleted );
				}
				else if( m_steamCurrent ==null )
				{
					m_inOperation = false;
					throw new ATException( ATErrorCodeType.NoConnection,ATTextMessages.ErrorNoConnection );
				}
				else if( commandString ==null )
				{
					m_inOperation = false;
					throw new System.ArgumentNullException( ATTextMessages.ErrorNullString );
				}
				else
				{
					m_inOperation = false;
					// Only reached when the guard failed but none of the specific checks did. It
					// returns null.
					return null;		
				}
			}
		}
		/// <summary>
		/// Executes an AT command and is non blocking until AT operation is done.
		/// </summary>
		/// <remarks>
		/// The method will return immediately. The Hayes AT line parsing are done in another thread.
		/// </remarks>
		/// <exception cref="ATException">If an error occurred while executing the AT command.</exception>
		/// <exception cref="System.ArgumentNullException">A parameter is null.</exception>
		/// <param name="commandString">A string containing the command to be sent.</param>

		public void ExecuteATAsync( System.String commandString )
		{
			if( !( commandString == null ) && !m_inOperation && ( m_steamCurrent != null) )
			{
				try
				{
					m_inOperation = true;
					m_listResult.Clear();
					m_timeOutRead = false;
					m_timeOutWrite = false;
					m_strATCommand =  Privitix.Protocols.SMS.StringParser.AddEnd( commandString );
					ATCommand currentCommand = m_findCommand( m_strATCommand );
					if( currentCommand.TimeOutEnabled )
						m_timerWriteTimeOutAsync.Change( currentCommand.TimeOutTime, -1 );

					//NOTE: never 'write' commands encoded in UTF8 (which is the default encoding in .NET) 'cause they will destroy the AT line parser and serial port
					byte[] bCharArray =Privitix.Protocols.SMS.StringParser.StringToByte( m_strATCommand );		

					// Completion continues in m_writeCallbackAsync on another thread, which starts
					// the read loop. The result arrives only through events.
					m_steamCurrent.BeginWrite( bCharArray, 0 , bCharArray.Length,new AsyncCallback( m_writeCallbackAsync ), 
						m_steamCurrent );
				}
				catch( Exception exception )
				{	m_inOperation = false;
					throw new ATException( ATTextMessages.ErrorWriteUnexpected , exception );
				}
			}
			else 
			{
				if( m_inOperation ==true )
				{
					throw new ATException( ATErrorCodeType.NotCompleted, ATTextMessages.ErrorNotCompleted );
				}
				else if( m_steamCurrent ==null )
				{
					m_inOperation = false;
					throw new ATException( ATErrorCodeType.NoConnection,ATTextMessages.ErrorNoConnection );
				}
				else if( commandString ==null )
				{
					m_inOperation = false;
					throw new System.ArgumentNullException( ATTextMessages.ErrorNullString);
				}
			}
		}

		/// <summary>
		/// Cancels AT operations ExecuteAT andExecuteATAsync. 
		/// </summary>
		public void Cancel()
		{
			// With nothing running, no operation's end would clear the flag for the next command.
			if( m_inOperation == false )
				return;
			m_blAborted = true;
			//Gives the thread a bit more time to close down.
			System.Threading.Thread.Sleep( 1000 );
			//If still active close stream.
			if( m_inOperation == true )
			{
				if( m_steamCurrent != null )
				{
					try
					{
						m_steamCurrent.Close();
					}catch( Exception )
					{}
				}
			}
		}

		private ATCommand m_findCommand( string cmdString )
		{
			for( int i =0; i < m_ATCommandSpecials.Length;i = i+1 )
			{
				ATCommand temp = m_ATCommandSpecials[i];
				if( temp.Compare( cmdString ) == true )
				{
					return temp;
				}
			}
			// A fresh ATCommand supplies the default ResponseExp and timeout settings for any
			// unknown command.
			return new ATCommand();
		}
		
		private void m_readDeviceResponseAsync( string cmdString )
		{
			m_currentCommand = m_findCommand ( cmdString );
			// A command that expects no reply ends the operation right after the write, and no
			// completion event is raised.
			if( m_currentCommand.ResponseExp)
			{
				m_strTotalReturn = "";
				//Handle timeouts
				if( m_currentCommand.TimeOutEnabled  )
				{ 	
					m_timerReadTimeOutAsync.Change( m_currentCommand.TimeOutTime, -1 );
				}
				// The buffer is passed as the state, and m_readCallbackAsync gets it back from
				// AsyncState.
				m_steamCurrent.BeginRead( m_bBuffer, 0, m_bBuffer.Length, new AsyncCallback( this.m_readCallbackAsync ), m_bBuffer );	
			}
			else
			{
				m_inOperation = false;
			}
		}

		private void m_readCallbackAsync( System.IAsyncResult result )
		{
			// Disarmed first so the timeout cannot fire while this chunk is being handled.
			m_timerReadTimeOutAsync.Change( -1, -1 );
			if( m_blAborted == true )
			{
				m_inOperation = false; //set timeout to stop again
				return;
			}
			if( m_steamCurrent != null )
			{
				byte[] bReadBuffer = null;
				int iReadLen = 0;
				try
				{			
					iReadLen = m_steamCurrent.EndRead( result );
					if( iReadLen == 0 )
						throw new EndOfStreamException();
					bReadBuffer = (byte[])result.AsyncState;
				}catch( Exception ex )
				{
					m_inOperation = false;
					// A timeout closes the stream, which makes EndRead throw. The timeout handler
					// has already reported that, so no second error is raised here.
					if( ( m_timeOutRead == false ) && (m_timeOutWrite ==false ) )
					{
						OnExecuteATError( new ATErrorEventArgs( ATTextMessages.ErrorReadUnexpected, ex ) );
					}
					return;
				}
				//Decodes the recieved array
				System.Text.ASCIIEncoding encoding = new System.Text.ASCIIEncoding();
				string strResult="";
				if(iReadLen >0)
				{
					strResult =encoding.GetString(bReadBuffer,0,iReadLen);
				}	
				// Each chunk is reported as it arrives, before the completion check.
				OnExecuteATLineCompleted( strResult );
				m_listResult.Add( strResult );
				m_strTotalReturn = m_strTotalReturn + strResult;

				// If there is no trigger match yet, the timer is re-armed and the next read is
				// chained. Each callback starts at most one new read.
				if( !m_currentCommand.CheckExpectedReturn( m_strTotalReturn, m_strATCommand ) )
				{
					if( m_currentCommand.TimeOutEnabled )
					{
						m_timerReadTimeOutAsync.Change( m_currentCommand.TimeOutTime, -1 );
					}
					try
					{
						m_steamCurrent.BeginRead( m_bBuffer, 0, m_bBuffer.Length, new AsyncCallback( this.m_readCallbackAsync ), m_bBuffer );		
					}catch( Exception ex )
					{
						if( ( m_timeOutRead == false ) && (m_timeOutWrite ==false ) )
						{
							m_inOperation = false;
							OnExecuteATError( new ATErrorEventArgs( ATTextMessages.ErrorReadUnexpected, ex ) );
							return;
						}
					}
				}
				else
				{
					// The result is taken before m_inOperation is cleared, so a handler that
					// starts a new command cannot clear the list first.
					string[] strarrayResult =( string[] )m_listResult.ToArray( typeof( string ));
					m_inOperation = false ;
					OnExecuteATCompleted( strarrayResult );
					return;
				}
			}
			else if( ( m_timeOutRead == false )&& (m_timeOutWrite ==false ) )
			{
				m_inOperation = false;
				OnExecuteATError( new ATErrorEventArgs (ATTextMessages.ErrorNoConnection,new ArgumentNullException( ATTextMessages.ErrorNullString ) ) );
				return;
			}
		}
		private void m_writeCallbackAsync( System.IAsyncResult result )
		{
			m_timerWriteTimeOutAsync.Change( -1, -1 );
			if( m_blAborted == true )
			{
				m_inOperation = false;
				return;
			}
			// A failed write, or a stream a write timeout has closed, ends the operation as a
			// failed read does; the timeout has already reported its own error.
			try
			{
				m_steamCurrent.EndWrite( result );
			}catch( Exception ex )
			{
				m_inOperation = false;
				if( ( m_timeOutRead == false ) && (m_timeOutWrite ==false ) )
					OnExecuteATError( new ATErrorEventArgs( ATTextMessages.ErrorWriteUnexpected, ex ) );
				return;
			}
			m_readDeviceResponseAsync( m_strATCommand );
		}
		
		//Raise Events
		protected virtual void OnExecuteATLineCompleted( System.String result )
		{
			if( ExecuteATLineCompleted != null )
			{
				// With a Parent set, the event is marshalled to that control's thread through
				// Invoke, which blocks until the handler returns. Otherwise it runs on the calling
				// or worker thread.
				if( Parent != null )
				{
					ATEventDispatcher dispatch =
						new ATEventDispatcher( ExecuteATLineCompleted, new ATEventArgs( result ) );

					Parent.Invoke(new EventHandler(dispatch.Dispatch));
				}
				else
				{
					ExecuteATLineCompleted( this, new ATEventArgs( result ) );
				}
			}
		}
		protected virtual void OnExecuteATCompleted( string[] resultArray )
		{
			if( ExecuteATCompleted != null )
			{
				if( Parent != null )
				{
					ATEventDispatcher dispatch =
						new ATEventDispatcher( ExecuteATCompleted, new ATEventArgs( resultArray ) );
					
					Parent.Invoke(new EventHandler(dispatch.Dispatch));
				}
				else
				{
					ExecuteATCompleted( this, new ATEventArgs( resultArray ) );
				}
			}
		}
		protected virtual void OnExecuteATError( ATErrorEventArgs e )
		{
			if( ExecuteATError != null )
			{
				if( Parent != null )
				{
					ATEventDispatcher dispatch =
						new ATEventDispatcher( ExecuteATError, e );
					
					Parent.Invoke(new EventHandler(dispatch.Dispatch));
				}
				else
				{

					ExecuteATError( this, e );
				}
			}
		}		
		protected virtual void OnExecuteATError( String message )
		{
			if( ExecuteATError != null )
			{
				if( Parent != null )
				{
					ATEventDispatcher dispatch =
						new ATEventDispatcher( ExecuteATError, new ATErrorEventArgs( message ) );
					
					Parent.Invoke(new EventHandler(dispatch.Dispatch));
				}
				else
				{
					ExecuteATError( this, new ATErrorEventArgs( message ) );
				}
			}
		}
	
		private void m_readTimeOutAsync( object sender )
		{
			// One-shot: the timer is disarmed at once so it cannot fire again.
			m_timerReadTimeOutAsync.Change(-1,-1);
			if( m_blAborted == true )
			{
				m_inOperation = false;
				return;
			}
			else
			{
				// Set before closing the stream so that the read callback, which fails once the
				// stream closes, knows not to raise its own error.
				m_timeOutRead = true;
				string[] resultArray = new String[ m_listResult.Count ];
				resultArray = (String[])m_listResult.ToArray( typeof(string) );
				string result = "";
				for( int i = 0; i < resultArray.Length; ++i )
				{
					result = result + resultArray[i];
				}
				try
				{
					if( m_steamCurrent != null )
					{
						m_steamCurrent.Close();
					}
				}catch( Exception ex )
				{
					// If Close throws, two error events are raised: this one and the read-timeout
					// event below.
					m_inOperation = false;
					OnExecuteATError( new ATErrorEventArgs (String.Format( ATTextMessages.ErrorReadTimeout, m_strATCommand, result ), ex ) );
				}
				m_inOperation = false;
				OnExecuteATError( new ATErrorEventArgs( ATErrorCodeType.ReadTimeout, String.Format( ATTextMessages.ErrorReadTimeout, m_strATCommand, result )) );
				return;
			}
		}
		private void m_writeTimeOutAsync( object sender )
		{
			m_timerWriteTimeOutAsync.Change(-1,-1);
			if( m_blAborted == true )
			{
				m_inOperation = false;
				return;
			}
			else
			{
				// Set before Close for the same reason as m_timeOutRead, so the failing callbacks
				// stay silent.
				m_timeOutWrite = true;
				try
				{
					if( m_steamCurrent != null )
					{
						m_steamCurrent.Close();
					}
					m_inOperation = false;
					OnExecuteATError( String.Format( ATTextMessages.ErrorWriteTimeout, m_strATCommand, "" ) );
					return;
				}catch( Exception ex )
				{
					m_inOperation = false;
					OnExecuteATError( new ATErrorEventArgs ( ATTextMessages.ErrorSystemException, ex ) );
					return;
				}
			}
		}
		
		private void m_readTimeOut( object sender )
		{
			m_timerReadTimeOut.Change(-1,-1);
			if( m_blAborted == true )
			{
				m_inOperation = false;
				return;
			}
			else
			{
				// The blocking ExecuteAT loop sees this flag in its catch block after the Close
				// below makes Read throw.
				m_timeOutRead = true;
				m_inOperation = false;
				if( m_steamCurrent != null )  //Close to enable steam exceptions
				{
					// Exceptions from Close are not caught in this timer callback.
					m_steamCurrent.Close(); //hopefully thrown exceptions are caugth
				}
			}
		}
		private void m_writeTimeOut( object sender )
		{
			m_timerWriteTimeOut.Change(-1,-1);
			if( m_blAborted == true )
			{
				m_inOperation = false;
				return;
			}
			else
			{
				// ExecuteAT checks this flag after the Close makes its Write throw.
				m_timeOutWrite = true;
				m_inOperation = false;
				if( m_steamCurrent != null )  //Close to enable steam exceptions
				{
					m_steamCurrent.Close(); //hopefully thrown exceptions are caugth
				}
			}
		}
	}
}
