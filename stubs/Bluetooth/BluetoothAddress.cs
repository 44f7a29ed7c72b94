// Stand-in for 32feet's InTheHand.Net.BluetoothAddress and BluetoothEndPoint: a 48-bit address.
using System;
using System.Globalization;

namespace InTheHand.Net
{
    /// <summary>
    /// Keeps a Bluetooth address as a long, read from 12 hex digits and written back as 12 hex
    /// digits, with or without colons. Two addresses are equal when their values are.
    /// BluetoothEndPoint pairs an address with a service class GUID.
    /// </summary>
    public sealed class BluetoothAddress
    {
        private readonly long m_value;

        private BluetoothAddress(long value) { m_value = value; }

        /// <summary>Parses 12 hex digits, with or without ':' or '-' between the bytes.</summary>
        public static BluetoothAddress Parse(string text)
        {
            if (text == null) { throw new ArgumentNullException("text"); }
            string digits = text.Replace(":", "").Replace("-", "").Trim();
            if (digits.Length != 12) { throw new FormatException("Not a Bluetooth address: " + text); }
            return new BluetoothAddress(long.Parse(digits, NumberStyles.HexNumber, CultureInfo.InvariantCulture));
        }

        /// <summary>"C" gives the bytes joined by ':'; anything else 12 hex digits.</summary>
        public string ToString(string format)
        {
            string digits = m_value.ToString("X12", CultureInfo.InvariantCulture);
            switch (format)
            {
                case "C":
                    string joined = digits.Substring(0, 2);
                    for (int i = 2; i < 12; i += 2) { joined += ":" + digits.Substring(i, 2); }
                    return joined;
                default:
                    return digits;
            }
        }

        public override string ToString() { return ToString("N"); }

        public override bool Equals(object obj)
        {
            BluetoothAddress other = obj as BluetoothAddress;
            return other != null && other.m_value == m_value;
        }

        public override int GetHashCode() { return m_value.GetHashCode(); }
    }

    public class BluetoothEndPoint : System.Net.EndPoint
    {
        public BluetoothEndPoint(BluetoothAddress address, Guid service)
        {
            Address = address;
            Service = service;
        }

        public BluetoothAddress Address { get; private set; }

        public Guid Service { get; private set; }
    }
}
