// NOTE: 32Feet.NET must be downloaded and installed.
using InTheHand.Net;
using InTheHand.Net.Sockets;

namespace SiteFID_Monitor
{
    /// <summary>
    /// Plain holder pairing a Bluetooth address string with its device name.
    /// </summary>
    public class BTDevice
    {
        public BTDevice()
        {

        }

        public string BluetoothAddress { get; set; }
        public string DeviceName { get; set; }
    }
}
