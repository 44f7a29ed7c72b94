// Stand-in for Microsoft.WindowsMobile.SharedSource.Bluetooth.BluetoothRadio (the Windows Mobile
// Bluetooth radio switch). The mode set is kept for the process; the radio starts connectable.
using System;

namespace Microsoft.WindowsMobile.SharedSource.Bluetooth
{
    public enum BluetoothRadioMode
    {
        PowerOff,
        Connectable,
        Discoverable
    }

    public class BluetoothRadio : IDisposable
    {
        private static BluetoothRadioMode s_mode = BluetoothRadioMode.Connectable;

        public BluetoothRadioMode BluetoothRadioMode
        {
            get { return s_mode; }
            set { s_mode = value; }
        }

        public void Dispose()
        {
        }
    }
}
