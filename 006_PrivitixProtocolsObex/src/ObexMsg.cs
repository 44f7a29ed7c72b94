using System;
using System.Collections;
using System.IO;

namespace Privitix.Protocols.Obex
{
	/// <summary>
	/// Contains parsed Obex header data
	/// </summary>
	internal class ObexMsg
	{
		// Declarations
		#region Declare
		private StatusCode					m_status;
		private Hashtable					m_HeaderList = null;
		private int							m_iSize = 0;

		#endregion
		#region Exposure
		/// <summary>
		/// The size of packet
		/// </summary>
		public int Size { get { return m_iSize; } }

		/// <summary>
		/// The status of the obex-packet
		/// </summary>
		public StatusCode StatusCode { get { return m_status; } }

		/// <summary>
		/// Construct a message with a StatusCode
		/// </summary>
		public ObexMsg(StatusCode code) 
		{
			m_status	= code; 
			m_HeaderList = new Hashtable();
		}



		/// <summary>
		/// Parse a message coming from a stream
		/// </summary>
		public ObexMsg(Stream input, int timeout)
		{
			m_HeaderList = new Hashtable();
			try
			{ parse(input, timeout); }
			catch { throw; }
		}



		/// <summary>
		/// Reads a header and returns a byte array
		/// </summary>
		public byte[] GetHeader(Header hi)
		{
			if (m_HeaderList.ContainsKey(hi))
			{ return (byte[])m_HeaderList[hi]; }
			else if (hi == Header.BODY)
			{
				if (m_HeaderList.ContainsKey(Header.EOBODY))
				{ return (byte[])m_HeaderList[Header.EOBODY];}
			}
			return null;
		}

		/// <summary>
		/// Adds a new header w/ data
		/// </summary>
		public void AddHeader(Header hi, byte[] data)
		{
			if (!m_HeaderList.ContainsKey(hi))
			{ m_HeaderList.Add(hi, data); }
		}

		/// <summary>
		/// Remove a header if it exists
		/// </summary>
		public void RemoveHeader(Header hi)
		{
			if (m_HeaderList.ContainsKey(hi))
			{
				byte[] data = (byte[])m_HeaderList[hi];
				m_HeaderList.Remove(hi);
			}
			else if (hi == Header.ALL)
			{ m_HeaderList.Clear();}
		}

		/// <summary>
		/// Check that a header exists
		/// </summary>
		public bool HeaderExists(Header hi)
		{
			if (m_HeaderList.ContainsKey(hi))
			{ return true; }
			else if (hi == Header.BODY)
			{ return m_HeaderList.ContainsKey(Header.EOBODY); }
			return false;
		}

		/// <summary>
		/// Rebuild this msg to the original state
		/// </summary>
		public byte[] GetBytes()
		{
			MemoryStream output = new MemoryStream();
			BigEndianBinaryWriter writer = new BigEndianBinaryWriter(output);

			// Write the status code
			writer.Write((byte)m_status);
			writer.Seek(2, SeekOrigin.Current);

			// Set base value
			m_iSize = 3;

			// Write typical Obex headers
			byte[] value;
			if (m_HeaderList.ContainsKey(Header.VERSION))
			{
				value = (byte[])m_HeaderList[Header.VERSION];
				writer.Write(value);
				m_iSize += (value.Length);
			}
			if (m_HeaderList.ContainsKey(Header.FLAGS))
			{
				value = (byte[])m_HeaderList[Header.FLAGS];
				writer.Write(value);
				m_iSize += (value.Length);
			}
			if (m_HeaderList.ContainsKey(Header.CONSTANTS))
			{
				value = (byte[])m_HeaderList[Header.CONSTANTS];
				writer.Write(value);
				m_iSize += (value.Length);
			}
			if (m_HeaderList.ContainsKey(Header.MAXBUF))
			{
				value = (byte[])m_HeaderList[Header.MAXBUF];
				writer.Write(value);
				m_iSize += (value.Length);
			}

			// Write typical headers
			
			if (m_HeaderList.ContainsKey(Header.CONNID))
			{
				// Create data
				value = (byte[])m_HeaderList[Header.CONNID];
                writer.Write((byte)Header.CONNID);
				writer.Write(value);

				// Increase indicator
				m_iSize += value.Length + 1;
			}

			if (m_HeaderList.ContainsKey(Header.WHO))
			{
				// Create data
				value = (byte[])m_HeaderList[Header.WHO];
				writer.Write((byte)Header.WHO);
				writer.writeBigEndianUInt16(Convert.ToUInt16(value.Length + 3));
				writer.Write(value);

				// Increase indicator
				m_iSize += value.Length + 3;
			}

			if (m_HeaderList.ContainsKey(Header.NAME))
			{
				// Create data
				value = (byte[])m_HeaderList[Header.NAME];
				writer.Write((byte)Header.NAME);
				writer.writeBigEndianUInt16(Convert.ToUInt16(value.Length + 3));
				writer.Write(value);

				// Increase indicator
				m_iSize += value.Length + 3;
			}

			if (m_HeaderList.ContainsKey(Header.LENGTH))
			{
				// Create data
				value = (byte[])m_HeaderList[Header.LENGTH];
                writer.Write((byte)Header.LENGTH);
				writer.Write(value);

				// Increase indicator
				m_iSize += 5;
			}

			if (m_HeaderList.ContainsKey(Header.DATE))
			{
				// Create data
				value = (byte[])m_HeaderList[Header.DATE];
				writer.Write((byte)Header.DATE);
				writer.Write(value);

				// Increase indicator
				m_iSize += value.Length + 1;
			}

			if (m_HeaderList.ContainsKey(Header.BODY))
			{
				// Create packet data
				value = (byte[])m_HeaderList[Header.BODY];
				writer.Write((byte)Header.BODY);
				writer.writeBigEndianUInt16(Convert.ToUInt16(value.Length + 3));
				writer.Write(value);

				// Increase size
				m_iSize += value.Length + 3;
			}

			if (m_HeaderList.ContainsKey(Header.EOBODY))
			{
				// Create packet data
				value = (byte[])m_HeaderList[Header.EOBODY];
				writer.Write((byte)Header.EOBODY);
				writer.writeBigEndianUInt16(Convert.ToUInt16(value.Length + 3));
				writer.Write(value);

				// Increase size
				m_iSize += value.Length + 3;
			}

			if (m_HeaderList.ContainsKey(Header.TARGET))
			{
				// Create packat data
				value = (byte[])m_HeaderList[Header.TARGET];
				writer.Write((byte)Header.TARGET);
				writer.Write(value);

				// Increase size
				m_iSize += value.Length + 1;
			}

			if (m_HeaderList.ContainsKey(Header.TYPE))
			{
				// Create data
				value = (byte[])m_HeaderList[Header.TYPE];
				writer.Write((byte)Header.TYPE);
				writer.Write(value);

				// Increase indicator
				m_iSize += value.Length + 1;
			}

			// Update packet size
			writer.Seek(1, SeekOrigin.Begin);
			writer.writeBigEndianUInt16(Convert.ToUInt16(m_iSize));

			return output.ToArray();
		}
		#endregion

		/// <summary>
		/// Reads a header length and checks that it covers its own prefix and fits in the packet
		/// </summary>
		private static UInt16 readHeaderLength(BigEndianBinaryReader reader, long consumedBytes, UInt16 packetSize)
		{
			UInt16 length = reader.readBigEndianUInt16();
			if (length < 3 || consumedBytes + length > packetSize)
			{ throw new IOException("Invalid OBEX header length"); }
			return length;
		}

		/// <summary>
		/// Skips a header according to its encoding and returns the number of bytes it occupied
		/// </summary>
		private static UInt16 skipHeader(BigEndianBinaryReader reader, Header head, long consumedBytes, UInt16 packetSize)
		{
			switch ((int)head & 0xC0)
			{
				case 0x80:
					reader.ReadByteArray(1);
					return 2;
				case 0xC0:
					reader.ReadByteArray(4);
					return 5;
				default:
					UInt16 length = readHeaderLength(reader, consumedBytes, packetSize);
					reader.ReadByteArray(length - 3);
					return length;
			}
		}


		/// <summary>
		/// Parses data from the input stream
		/// </summary>
		private void parse(Stream input, int timeout) 
		{
			// Declare base
			BigEndianBinaryReader reader = null;

			try 
			{
				// Create a new reader
				reader = new BigEndianBinaryReader(input, timeout);

				// Get status code
				m_status = (StatusCode)reader.ReadOneByte();

				// Create memory stream to copy in-data to
				MemoryStream output = new MemoryStream();

				// Create new writer
				BigEndianBinaryWriter writer = new BigEndianBinaryWriter(output);


				// Get size of packet
                UInt16 psize  = reader.readBigEndianUInt16();
				if (psize < 3)
				{ throw new IOException("Invalid OBEX packet size"); }

				// Numbers of byte
				long consumedBytes = 3;

				Header head;
				byte[] value;
				UInt16 length;
				switch(m_status)
				{
					case StatusCode.NotImplemented:
						// Just empty buffer
						reader.ReadByteArray(psize - 3);
						break;
        
					case StatusCode.Connect:
					{
						// Read out VERSION
						value = reader.ReadByteArray(1);
						AddHeader(Header.VERSION, value);
						consumedBytes++;

						// Read out FLAGS
						value = reader.ReadByteArray(1);
						AddHeader(Header.FLAGS, value);
						consumedBytes++;

						// Read out MAXBUF
						value = reader.ReadByteArray(2);
						AddHeader(Header.MAXBUF, value);
						consumedBytes+=2;

						// Read out rest of the data
						while(consumedBytes < psize)
						{
							// Read a byte 
                            head = (Header)reader.ReadOneByte();

							// Check header
							switch(head)
							{
								// TARGET
								case Header.TARGET:
									// Read length
                                    length = readHeaderLength(reader, consumedBytes, psize);

									// Read value
									value = reader.ReadByteArray(length - 3);
									AddHeader(Header.TARGET, value);
									consumedBytes += length;
									break;

								default:
									consumedBytes += skipHeader(reader, head, consumedBytes, psize);
									break;
							}
						}
						break;
					}
        
					case StatusCode.SetPath:
					{
						// Read out flag
						value = reader.ReadByteArray(1);
						AddHeader(Header.FLAGS, value);
						consumedBytes++;

						// Read out constants
						value = reader.ReadByteArray(1);
						AddHeader(Header.CONSTANTS, value);
						consumedBytes++;

						// Loop through
						while (consumedBytes < psize)
						{
							// Read a byte 
                            head = (Header)reader.ReadOneByte();

							// Check header
							switch(head)
							{
								// CONNID
								case Header.CONNID:
                                    // Read out Connection ID
                                    value = reader.ReadByteArray(4);
                                    AddHeader(Header.CONNID, value);
                                    consumedBytes += 5;
									break;
								
								// NAME
								case Header.NAME:
									// Read length
									length = readHeaderLength(reader, consumedBytes, psize);
									value = reader.ReadByteArray(length-3);
									AddHeader(Header.NAME, value);
									consumedBytes+= length;
									break;

								// Buffer anything that does not have a byte length
								default:
									consumedBytes += skipHeader(reader, head, consumedBytes, psize);
									break;
							}
						}
						break;
					}

					case StatusCode.GetPath:
					{
						// Read out header data
						while(consumedBytes < psize)
						{
							// Read a byte 
							head = (Header)reader.ReadOneByte();

							// Check header
							switch(head)
							{
								// CONNID
								case Header.CONNID:
									// Read out Connection ID
									value = reader.ReadByteArray(4);
									AddHeader(Header.CONNID, value);
									consumedBytes += 5;
									break;

								// TYPE
								case Header.TYPE:
									// Read in length
                                    length = readHeaderLength(reader, consumedBytes, psize);

									// Read out data
									value = reader.ReadByteArray(length - 3);
									AddHeader(Header.TYPE, value);
									consumedBytes += length;
									break;

								// LENGTH
								case Header.LENGTH:
									// Read length (4 bytes - length is fixed)
									value = reader.ReadByteArray(4);
									AddHeader(Header.LENGTH, value);
									consumedBytes+=5;
									break;

								// NAME
								case Header.NAME:
									// Read length
                                    length = readHeaderLength(reader, consumedBytes, psize);
									value = reader.ReadByteArray(length-3);
									AddHeader(Header.NAME, value);
									consumedBytes+= length;
									break;

								// Buffer anything that does not have a byte length
								default:
                                    length = readHeaderLength(reader, consumedBytes, psize);
									reader.ReadByteArray(length - 3);
									consumedBytes+= length;
									break;
							}
						}
						break;
					}

					case StatusCode.OkFinal:
					case StatusCode.ContinueFinal:
					{
						// Parse headers
						while (consumedBytes < psize)
						{
							// Read a byte
                            head = (Header)reader.ReadOneByte();
							
							// Check header
							switch(head)
							{
								case Header.CONNID:
									// Read length (4 bytes - length is fixed)
									value = reader.ReadByteArray(4);
									AddHeader(head, value);
									consumedBytes+=5;
									break;

								case Header.DATE:
                                    length = readHeaderLength(reader, consumedBytes, psize);
									reader.ReadByteArray(length - 3);
									consumedBytes += length;
									break;

								case Header.LENGTH:
									// Read length (4 bytes - length is fixed)
									value = reader.ReadByteArray(4);
									AddHeader(head, value);
									consumedBytes+=5;
									break;

								// Binary
								case Header.WHO:
								case Header.BODY:
								case Header.EOBODY:
                                    length = readHeaderLength(reader, consumedBytes, psize);
									value = reader.ReadByteArray(length - 3);
									consumedBytes+= length;
									AddHeader(head, value);
									break;

								// Invalid
								case (Header)255:
									consumedBytes++;
									break;

								// Buffer anything that does not have a byte length
								default:
                                    length = readHeaderLength(reader, consumedBytes, psize);
									reader.ReadByteArray(length - 3);
									consumedBytes+= length;
									break;
							}
						}
						break;
					}

					case StatusCode.Put:
					case StatusCode.Delete:
					{
						// Parse headers
						while (consumedBytes < psize)
						{
							// Read a byte
                            head = (Header)reader.ReadOneByte();
							
							// Check header
							switch(head)
							{
								// Connection ID
								case Header.CONNID:
									// Read length (4 bytes - length is fixed)
									value = reader.ReadByteArray(4);
									AddHeader(Header.CONNID, value);
									consumedBytes+=5;
									break;

								// Length
								case Header.LENGTH:
									// Read length (4 bytes - length is fixed)
									value = reader.ReadByteArray(4);
									AddHeader(Header.LENGTH, value);
									consumedBytes+=5;
									break;

								// binary
								case Header.NAME:
								case Header.TYPE:
                                    length = readHeaderLength(reader, consumedBytes, psize);
									value = reader.ReadByteArray(length - 3);
									consumedBytes+= length;
									AddHeader(head, value);
									break;

								// Flags
								case Header.FLAGS:
									value = reader.ReadByteArray(1);
									AddHeader(head, value);
									consumedBytes+=2;
									break;

								// Binary
								case Header.DATE:
                                    length = readHeaderLength(reader, consumedBytes, psize);
									value = reader.ReadByteArray(length - 3);
									consumedBytes+= length;
									AddHeader(head, value);
									break;

								// Body data is stored as end of body
								case Header.BODY:
								case Header.EOBODY:
                                    length = readHeaderLength(reader, consumedBytes, psize);
									value = reader.ReadByteArray(length - 3);
									consumedBytes+= length;
									AddHeader(Header.EOBODY, value);
									break;

								// Buffer anything that does not have a byte length
								default:
                                    length = readHeaderLength(reader, consumedBytes, psize);
									reader.ReadByteArray(length - 3);
									consumedBytes+= length;
									break;
							}
						}
						break;
					}

					// Other commands are skipped
					default:
						reader.ReadByteArray(psize - 3);
						break;
				}
			} 
			catch (ObexTimeoutException)
 			{
				throw;
			}
			catch 
			{
				throw;
			}
		}

	}
}
