// Stand-in for the Bluetooth stack: the devices this machine "sees". The file is named by the
// environment variable BLUETOOTH_DEVICES_FILE, else bluetooth-devices.txt beside the program.
// One device a line: "<address> <port> <kind> <name>", the address as 12 hex digits (colons
// allowed), the port a TCP port on 127.0.0.1, the kind the protocol the instrument stand-in
// (stubs/Instrument) speaks there, the name the rest of the line. Lines starting with # are skipped.
// The instrument stand-in (stubs/Instrument) and the BlueTools stand-in (stubs/BlueTools) read
// their ports from it through this reader too.
using System;
using System.Collections.Generic;
using System.IO;

namespace InTheHand.Net
{
    public sealed class DeviceEntry
    {
        public BluetoothAddress Address;
        public int Port;
        public string Kind;
        public string Name;
    }

    public static class DevicesFile
    {
        public static string Path
        {
            get
            {
                string path = Environment.GetEnvironmentVariable("BLUETOOTH_DEVICES_FILE");
                if (string.IsNullOrEmpty(path))
                {
                    path = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bluetooth-devices.txt");
                }
                return path;
            }
        }

        public static List<DeviceEntry> Read()
        {
            return Read(Path);
        }

        public static List<DeviceEntry> Read(string path)
        {
            List<DeviceEntry> devices = new List<DeviceEntry>();
            if (!File.Exists(path)) { return devices; }
            foreach (string raw in File.ReadAllLines(path))
            {
                string line = raw.Trim();
                if (line.Length == 0 || line.StartsWith("#")) { continue; }
                string[] parts = line.Split(new char[] { ' ', '\t' }, 4, StringSplitOptions.RemoveEmptyEntries);
                if (parts.Length < 3) { continue; }
                DeviceEntry entry = new DeviceEntry();
                entry.Address = BluetoothAddress.Parse(parts[0]);
                entry.Port = int.Parse(parts[1]);
                entry.Kind = parts[2];
                entry.Name = parts.Length > 3 ? parts[3] : parts[0];
                devices.Add(entry);
            }
            return devices;
        }

        public static DeviceEntry Find(BluetoothAddress address)
        {
            foreach (DeviceEntry entry in Read())
            {
                if (entry.Address.Equals(address)) { return entry; }
            }
            return null;
        }
    }
}
