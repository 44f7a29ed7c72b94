using System;
using System.IO;

namespace Privitix.Protocols.Obex
{
	/// <summary>
	/// This is a BinaryWriter that knows how to handle Big Endian byte arrays in a way that 
	/// makes sense to OBEX.
	/// </summary>
	internal class BigEndianBinaryWriter : BinaryWriter
	{
		public BigEndianBinaryWriter(System.IO.Stream output) : base(output)
		{
		}

		public void writeBigEndianUInt16(UInt16 value)
		{
			try
			{
				if (BitConverter.IsLittleEndian)
				{
					// Swaps the two bytes so BinaryWriter, which writes little-endian, puts the
					// high byte first. For example, 0x1234 becomes 0x3412 and is written as 12 34.
					Write(Convert.ToUInt16(value>>8 | (value<<8 & 65535)));  
				}
				else
				{
					Write(value);
				}
			}
			catch
			{
				throw;
			}
		}

		public void writeBigEndianInt32(UInt32 value)
		{
			try
			{
				if (BitConverter.IsLittleEndian)
				{
					// Reverses all four bytes for the same reason. For example, 0x11223344 becomes
					// 0x44332211 and is written as 11 22 33 44.
					Write(
						Convert.ToUInt32(value <<24 & Convert.ToUInt32(0xFF000000)) | 
						(value <<8 & Convert.ToUInt32(0xFF0000)) |
						(value >>8 & Convert.ToUInt32(0xFF00)) |
						(value >>24 & Convert.ToUInt32(0xFF))
						);

				}
				else
				{
					Write(value);
				}
			}
			catch
			{
				throw;
			}
		}
	}
}
