using System.Net.Sockets;

namespace SiteFID_Monitor
{
    /// <summary>
    /// An IRwin detector over Bluetooth. While streaming it sends one reading a line, "S " or
    /// "X " and the value as a hexadecimal IEEE float.
    /// </summary>
    public class IRwinConnectionManager : SensorTextLink
    {
        public bool Connect(NetworkStream stream)
        {
            return Attach(stream);
        }

        public void StartStream()
        {
            Send("STREAM ON");
        }

        public void Disconnect()
        {
            Send("STREAM OFF");
            Detach();
        }
    }
}
