// Stand-in for 32feet's InTheHand.Net.Sockets (BluetoothClient, BluetoothDeviceInfo) and
// InTheHand.Net.Bluetooth (BluetoothService, BluetoothRadio). A connection is a TCP connection to
// 127.0.0.1 on the port the devices file gives the address; discovery lists that file.
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;

namespace InTheHand.Net.Sockets
{
    public class BluetoothClient : IDisposable
    {
        private TcpClient m_tcp = new TcpClient(AddressFamily.InterNetwork);

        public TimeSpan InquiryLength { get; set; }

        public Socket Client { get { return m_tcp.Client; } }

        public bool Connected { get { return m_tcp.Client != null && m_tcp.Connected; } }

        public IAsyncResult BeginConnect(BluetoothEndPoint remoteEP, AsyncCallback requestCallback, object state)
        {
            DeviceEntry device = DevicesFile.Find(remoteEP.Address);
            if (device == null)
            {
                throw new SocketException((int)SocketError.HostNotFound);
            }
            return m_tcp.BeginConnect(IPAddress.Loopback, device.Port, delegate (IAsyncResult result)
            {
                try { m_tcp.EndConnect(result); } catch (Exception) { }
                if (requestCallback != null) { requestCallback(result); }
            }, state);
        }

        public NetworkStream GetStream() { return m_tcp.GetStream(); }

        /// <summary>The devices of the devices file, up to maxDevices; the other flags don't narrow it.</summary>
        public BluetoothDeviceInfo[] DiscoverDevices(int maxDevices, bool authenticated, bool remembered, bool unknown)
        {
            List<BluetoothDeviceInfo> found = new List<BluetoothDeviceInfo>();
            foreach (DeviceEntry entry in DevicesFile.Read())
            {
                if (found.Count >= maxDevices) { break; }
                found.Add(new BluetoothDeviceInfo(entry.Address));
            }
            return found.ToArray();
        }

        public void Close() { m_tcp.Close(); }

        public void Dispose() { ((IDisposable)m_tcp).Dispose(); }
    }

    public class BluetoothDeviceInfo
    {
        public BluetoothDeviceInfo(BluetoothAddress address) { DeviceAddress = address; }

        public BluetoothAddress DeviceAddress { get; private set; }

        public string DeviceName
        {
            get
            {
                DeviceEntry entry = DevicesFile.Find(DeviceAddress);
                return entry != null ? entry.Name : DeviceAddress.ToString();
            }
        }
    }
}

namespace InTheHand.Net.Bluetooth
{
    public static class BluetoothService
    {
        /// <summary>The serial port profile's service class.</summary>
        public static readonly Guid SerialPort = new Guid("00001101-0000-1000-8000-00805F9B34FB");
    }

    public static class BluetoothRadio
    {
        /// <summary>Loopback stands in for the radio, so it is always there.</summary>
        public static bool IsSupported { get { return true; } }
    }
}
