// Stand-in for Microsoft.WindowsMobile.Status (Windows Mobile's system state notifications). This
// machine has no phone radio and no ActiveSync, modem or cellular connections: the phone and
// connection states answer as absent hardware. A SystemState instance polls its property once a
// second and raises Changed when the value changes (the time changes each minute).
using System;
using System.Threading;

namespace Microsoft.WindowsMobile.Status
{
    public enum SystemProperty
    {
        PhoneRadioOff,
        PhoneRadioPresent,
        PhoneGprsCoverage,
        PhoneHomeService,
        PhoneSignalStrength,
        Time
    }

    public class ChangeEventArgs : EventArgs
    {
        private readonly object _newValue;

        public ChangeEventArgs(object newValue)
        {
            _newValue = newValue;
        }

        public object NewValue
        {
            get { return _newValue; }
        }
    }

    public delegate void ChangeEventHandler(object sender, ChangeEventArgs args);

    public class SystemState : IDisposable
    {
        private readonly SystemProperty _property;
        private readonly Timer _timer;
        private object _lastValue;

        public event ChangeEventHandler Changed;

        public SystemState(SystemProperty property)
        {
            _property = property;
            _lastValue = GetValue(property);
            _timer = new Timer(Poll, null, 1000, 1000);
        }

        public object CurrentValue
        {
            get { return GetValue(_property); }
        }

        /// <summary>
        /// These answers are fixed, where the Windows Mobile properties read the device's live
        /// state. A SystemState watching any of these five therefore never raises Changed; only
        /// Time changes.
        /// </summary>
        public static bool PhoneRadioOff { get { return true; } }
        public static bool PhoneRadioPresent { get { return false; } }
        public static bool PhoneGprsCoverage { get { return false; } }
        public static bool PhoneHomeService { get { return false; } }
        public static int PhoneSignalStrength { get { return 0; } }
        public static int ConnectionsDesktopCount { get { return 0; } }
        public static string ConnectionsDesktopDescriptions { get { return string.Empty; } }
        public static int ConnectionsModemCount { get { return 0; } }
        public static string ConnectionsModemDescriptions { get { return string.Empty; } }
        public static int ConnectionsCellularCount { get { return 0; } }
        public static string ConnectionsCellularDescriptions { get { return string.Empty; } }

        public static object GetValue(SystemProperty property)
        {
            switch (property)
            {
                case SystemProperty.PhoneRadioOff: return PhoneRadioOff;
                case SystemProperty.PhoneRadioPresent: return PhoneRadioPresent;
                case SystemProperty.PhoneGprsCoverage: return PhoneGprsCoverage;
                case SystemProperty.PhoneHomeService: return PhoneHomeService;
                case SystemProperty.PhoneSignalStrength: return PhoneSignalStrength;
                default:
                    DateTime now = DateTime.Now;
                    return new DateTime(now.Year, now.Month, now.Day, now.Hour, now.Minute, 0);
            }
        }

        private void Poll(object state)
        {
            object value = GetValue(_property);
            if (object.Equals(value, _lastValue))
                return;
            _lastValue = value;
            ChangeEventHandler handler = Changed;
            if (handler != null)
                handler(this, new ChangeEventArgs(value));
        }

        public void Dispose()
        {
            _timer.Dispose();
        }
    }
}
