/*
 * Manages dial-up internet links on Windows Mobile handhelds. It picks a connection name, powers
 * Bluetooth or the phone radio when that entry's device needs it, maps the phone's Bluetooth
 * address to a COM7 port, starts the system dialer and later hangs up.
 * EstablishConnectionUsingRNAapp registers the port and launches rnaapp.exe, and the sync variant
 * polls IsConnected, a DNS lookup, until it succeeds, the dialer exits or time runs out. Behaviour
 * branches on MobileDeviceProperties: TCU models use native Bluetooth calls and the dialer window,
 * while a fixed list of other models use the radio and configuration-manager APIs. The fields
 * DUNConnectionName and RASConnectionHandle carry the active link from detection to Hangup, and
 * the registered port handle is also saved in the registry so a later call can release it.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Text;
using Microsoft.WindowsMobile.Status;
using Microsoft.WindowsMobile.SharedSource.Bluetooth;
using Microsoft.Win32;
using Microsoft.WindowsMobile.Configuration;
using System.Xml;
using System.Windows.Forms;
using System.Net;
using System.Collections.Generic;

namespace Brimeto.LandSurveyMobile.Common
{
    public class ActiveInternetConnection
    {
        /// <summary>
        /// Registry path under HKEY_LOCAL_MACHINE where SetLastUsedNetworkConnection writes, and
        /// GetLastUsedTCUNetworkConnection reads, the LastUsedRASConnection value; neither creates
        /// the key, so a missing key means no write and an empty read.
        /// </summary>
        public const string INTERNET_SETUP_REG_KEY = "SOFTWARE\\Brimeto Mobile\\Applications\\Internet Setup\\";

        /// <summary>
        /// Destination GUID compared with each provisioning entry's DestId parm; only entries tied
        /// to this destination are candidates in the PPP and GPRS lookups.
        /// </summary>
        public const string DESTINATION_BrimetoNet = "{188AA748-97AE-447A-9AE5-18182175B837}";

        /// <summary>
        /// Handle of the RAS link recorded by HaveAnActiveGPRSConnection; when non-zero,
        /// HangupActiveConnection hangs up this handle directly instead of searching live
        /// connections by name.
        /// </summary>
        public IntPtr RASConnectionHandle;
        /// <summary>
        /// Port handle that DeregisterBluetoothDevice releases and zeroes; when it is zero, that
        /// method falls back to the handle saved under ExtModems\bluetooth_dun.
        /// </summary>
        public IntPtr registeredDeviceHandle;

        /// <summary>
        /// Name of the entry being dialled or found active; when empty, Hangup chooses a
        /// model-specific route instead of hanging up by name.
        /// </summary>
        public string DUNConnectionName;
        /// <summary>
        /// Raised when the dialer exits on TCU models and also when Bluetooth port registration
        /// fails, so listeners see both as the end of a connect attempt.
        /// </summary>
        public event EventHandler<EventArgs> RNAappConnectExitedEvent;

        /// <summary>
        /// Reset at the start of each EstablishConnectionUsingRNAapp and set by OnRnaappExit. The
        /// sync wait loop stops early on it, but only TCU models set it, so on other models that
        /// loop ends only on success or timeout.
        /// </summary>
        public bool rnappProcessExited;	
        private Process rnaappProcess;
        public ActiveInternetConnection()
        {
			RASConnectionHandle = IntPtr.Zero;
            registeredDeviceHandle = IntPtr.Zero;

            DUNConnectionName = String.Empty;
			
			rnappProcessExited = false;
			// One Process object is reused for every dial. EnableRaisingEvents must be true for
			// Exited to fire, and the handler is attached once here, so repeated dials never add
			// duplicate handlers.
			rnaappProcess = new Process();
			rnaappProcess.EnableRaisingEvents = true;
            rnaappProcess.Exited += new EventHandler(OnRnaappExit);
        }

        /// <summary>
        /// Releases the Bluetooth COM port registration; it returns true or throws. With a non-zero
        /// field it tries that handle, then the handle saved in the registry, and throws
        /// CouldNotDeregisterBluetoothDevice only if both fail. With a zero field, the registry
        /// handle is released on a best-effort basis and the result is ignored.
        /// </summary>
        public bool DeregisterBluetoothDevice()
        {
            IntPtr registeredDeviceHandleFromRegy;
            
            if (registeredDeviceHandle != IntPtr.Zero)
            {
                NativeMethods.CloseHandle(registeredDeviceHandle);

                if (!NativeMethods.DeregisterDevice(registeredDeviceHandle))
                {
                    // The field is cleared before the fallback, so even the throw below leaves no
                    // stale handle in the object.
                    registeredDeviceHandle = IntPtr.Zero;

                    registeredDeviceHandleFromRegy = GetLastRegisteredBTDeviceHandle();
                    if (registeredDeviceHandleFromRegy != IntPtr.Zero)
                    {
                        if (NativeMethods.DeregisterDevice(registeredDeviceHandleFromRegy))
                        {
                            return true;
                        }
                    }

                    throw new InternetConnectionException
                        (
                            InternetConnectionException.ExceptionReason.CouldNotDeregisterBluetoothDevice
                        );
                }

                registeredDeviceHandle = IntPtr.Zero;
            }
            else
            {
                // A registration recorded in the registry may still hold COM7; releasing it here
                // leaves the port free for the next RegisterDevice call.
                registeredDeviceHandleFromRegy = GetLastRegisteredBTDeviceHandle();
                if (registeredDeviceHandleFromRegy != IntPtr.Zero)
                {
                    NativeMethods.DeregisterDevice(registeredDeviceHandleFromRegy);
                }
            }
            return true;
        }

        /// <summary>
        /// Finds the dialer window through FindRNAAppWindow and sends it a fixed message with
        /// wParam 2; Hangup relies on this to end the link on TCU models. It returns true
        /// unconditionally; if no window matched, hwnd stays 0 and the message goes to handle 0.
        /// </summary>
        public bool DeleteReferenceToHangupRASConnection()
        {
            int hwnd = 0;

            NativeMethods.EnumWindows(new NativeMethods.CallBackPtr(FindRNAAppWindow), ref hwnd);
            NativeMethods.SendMessage((IntPtr)hwnd, 0x0401, 2, 0);

            return true;
        }

        /// <summary>
        /// EnumWindows callback. A window matches when its class name is "Dialog" and the value at
        /// window-long offset 8 equals a fixed number. On a match, the handle is written through
        /// lparam and 0 is returned, which stops enumeration; returning 1 continues it, so the
        /// first match wins.
        /// </summary>
        public static int FindRNAAppWindow(int hwnd, ref int lparam)
        {
            StringBuilder sb = new StringBuilder(255);

            NativeMethods.GetClassName(hwnd, sb, 255);

            if ((sb.ToString().CompareTo("Dialog") == 0) && (NativeMethods.GetWindowLong(hwnd, 8) == 6974829))
            {
                lparam = hwnd;
                return 0;
            }

            return 1;
        }

        /// <summary>
        /// Reads the phonebook entry for connectionName and returns its szDeviceName. The return
        /// code is not checked; if the call fills nothing, szDeviceName stays empty and the result
        /// is an empty string.
        /// </summary>
        public static string GetDeviceName(string connectionName)
        {
            string deviceName = String.Empty;

            // create connection struct instance
            NativeMethods.RASENTRY lpRasEntry;
            // struct creation helpers
            lpRasEntry = new NativeMethods.RASENTRY();
            // set its size
            UInt32 cb = (UInt32)Marshal.SizeOf(lpRasEntry);
            // RAS uses dwSize to tell which RASENTRY layout the caller passes, so it must be set
            // before the call.
            lpRasEntry.dwSize = cb;

            UInt32 lpcb = 0;

            UInt32 ret = NativeMethods.RasGetEntryProperties(null, connectionName, ref lpRasEntry, ref lpRasEntry.dwSize, null, ref lpcb);

            if (!String.IsNullOrEmpty(lpRasEntry.szDeviceName))
            {
                deviceName = lpRasEntry.szDeviceName;
            }

            return deviceName;
        }
		
		/// <summary>
		/// Same RAS lookup as GetDeviceName; it returns szLocalPhoneNumber when the entry reports a
		/// device name, otherwise an empty string.
		/// </summary>
		public static string GetConnectionLocalPhoneNumber(string connectionName)
        {
            string deviceName = String.Empty;

            // create connection struct instance
            NativeMethods.RASENTRY lpRasEntry;
            // struct creation helpers
            lpRasEntry = new NativeMethods.RASENTRY();
            // set its size
            UInt32 cb = (UInt32)Marshal.SizeOf(lpRasEntry);
            lpRasEntry.dwSize = cb;

            UInt32 lpcb = 0;

            UInt32 ret = NativeMethods.RasGetEntryProperties(null, connectionName, ref lpRasEntry, ref lpRasEntry.dwSize, null, ref lpcb);

            if (!String.IsNullOrEmpty(lpRasEntry.szDeviceName))
            {
                deviceName = lpRasEntry.szLocalPhoneNumber;
            }

            return deviceName;
        }

        /// <summary>
        /// Only entries whose device name contains "Bluetooth" trigger a power-up, and only when
        /// BluetoothEnabledOnController reports it off. Models handled by neither method are left
        /// alone, because that check returns false and EnableBluetooth does nothing for them.
        /// </summary>
        public void EnableBluetoothIfNeeded(string selected)
        {
            if (GetDeviceName(selected).Contains("Bluetooth"))
            {
                if (!BluetoothEnabledOnController())
                {
                    EnableBluetooth();//controller only can enable the bluetooth
                }
            }
        }

        /// <summary>
        /// For an entry whose device contains "Cellular Line", switches the phone radio on if it is
        /// off, then waits for home-network service. The method returns whether or not service
        /// arrives.
        /// </summary>
        public void EnablePhoneIfNeeded(string selected)
        {
            if (GetDeviceName(selected).Contains("Cellular Line"))
            {
                if (!PhoneEnabledOnController())
                {
                    PhoneRadio phoneRadio = new PhoneRadio();
                    if (phoneRadio.SwitchOn())
                    {
                        // Up to 9 polls, 1000 ms apart, so the wait is at most about 9 seconds; it
                        // breaks as soon as PhoneHomeService is true.
                        for (int i = 0; i < 9; i++)
                        {
                            if (SystemState.PhoneHomeService)
                            {
                                break;
                            }
                            System.Threading.Thread.Sleep(1000);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// On TCU models, marks Bluetooth installed and on in the HCI registry key, opens the BTD0:
        /// stack device, asks it to start its service, then waits for the hardware. The listed
        /// non-TCU models set the radio to Connectable instead; other models are left unchanged.
        /// </summary>
        private void EnableBluetooth()
        {
            if (MobileDeviceProperties.IsTCUModel)
            {
                String key = "Software\\Microsoft\\Bluetooth\\HCI\\";
                RegistryKey bluetoothHciKey = Registry.LocalMachine.OpenSubKey(key, true);
                // A missing HCI key ends the method without touching the radio.
                if (bluetoothHciKey == null)
                {
                    return;
                }
                // Both values are written as DWORD 1 and flushed before the stack device is
                // opened.
                bluetoothHciKey.SetValue("HardwareInstalled", 1);
                bluetoothHciKey.SetValue("CPLBTState", 1);
                bluetoothHciKey.Flush();
                bluetoothHciKey.Close();

                IntPtr h = NativeMethods.CreateFile("BTD0:", (UInt32)0xC0000000, 0x00000003,
                IntPtr.Zero, 0x00000003, 0x00000000, IntPtr.Zero);

                // -1 is CreateFile's invalid-handle result; if the device can't be opened, the
                // registry changes stay but no start request or wait happens.
                if ((int)h != -1)
                {
                    // The service name is sent as UTF-16 with a trailing NUL. UnicodeEncoding
                    // gives 2 bytes per char, so "card" plus the terminator is a 10-byte buffer.
                    String s = "card\x0000";
                    System.Text.UnicodeEncoding encoding = new System.Text.UnicodeEncoding();
                    byte[] h_msg = encoding.GetBytes(s);
                    int OutLen = 0;


                    // Neither result is checked; the method's only wait for the radio is the
                    // status poll below.
                    bool ReturnValue1 = NativeMethods.DeviceIoControl(h,
                    (int)NativeMethods.IOCTL_SERVICE_START, h_msg, h_msg.Length,
                    null, 0, ref OutLen, IntPtr.Zero);

                    bool ReturnValue2 = NativeMethods.CloseHandle(h);

                    int hwStatus = 0;
                    // Polls up to 9 times, 1 s apart, until the status equals 3, the same value
                    // BluetoothEnabledOnController treats as on; the method returns either way.
                    for (int i = 0; i < 9; i++)
                    {
                        NativeMethods.BthGetHardwareStatus(ref hwStatus);
                        if (hwStatus == 3)
                        {
                            break;
                        }
                        System.Threading.Thread.Sleep(1000);
                    }
                }
            }
            else if (MobileDeviceProperties.DeviceModel == DeviceModel.TSC2 ||
                      MobileDeviceProperties.DeviceModel == DeviceModel.TSC3 ||
                      MobileDeviceProperties.DeviceModel == DeviceModel.GeoExplorer ||
                      MobileDeviceProperties.DeviceModel == DeviceModel.Slate41G ||
                      MobileDeviceProperties.DeviceModel == DeviceModel.Nomad)
            {
                using (BluetoothRadio br = new BluetoothRadio())
                {
                    br.BluetoothRadioMode = BluetoothRadioMode.Connectable;
                }
            }
        }

        /// <summary>
        /// The listed non-TCU models count any radio mode other than PowerOff as on, while TCU
        /// models require hardware status 3. Any other model reports false.
        /// </summary>
        private bool BluetoothEnabledOnController()
        {
            bool BTEnabledOnController = false;

            if (MobileDeviceProperties.DeviceModel == DeviceModel.TSC2 ||
                MobileDeviceProperties.DeviceModel == DeviceModel.TSC3 ||
                MobileDeviceProperties.DeviceModel == DeviceModel.GeoExplorer ||
                MobileDeviceProperties.DeviceModel == DeviceModel.Slate41G ||
                MobileDeviceProperties.DeviceModel == DeviceModel.Nomad)
            {
                using (BluetoothRadio br = new BluetoothRadio())
                {
                    BTEnabledOnController = br.BluetoothRadioMode != BluetoothRadioMode.PowerOff;
                }
            }
            else if (MobileDeviceProperties.IsTCUModel)
            {
                int hwStatus = 0;
                NativeMethods.BthGetHardwareStatus(ref hwStatus);
                BTEnabledOnController = hwStatus == 3;
            }
            
            return BTEnabledOnController;
        }

        private bool PhoneEnabledOnController()
        {
            return !SystemState.PhoneRadioOff;
        }

        /// <summary>
        /// Builds a Bluetooth serial-port description and registers it as COM7 through btd.dll. The
        /// channel comes from GetBTDeviceChannel and the address from GetBTAddress, both keyed by
        /// the RAS book entry. It returns false if the modem key can't be ensured or no port could
        /// be registered, and throws when no address is found.
        /// </summary>
        public static bool RegisterBluetoothDeviceForConnection(string connectionName, IntPtr registeredDeviceHandle)
        {
            // The ExtModems\bluetooth_dun entry names COM7:, matching the port registered below;
            // its key also holds the saved port handle.
            if (!EnsureBluetoothDUNExistsInRegistry())
                return false;

            NativeMethods.PORTEMUPORTPARAMS pp = new NativeMethods.PORTEMUPORTPARAMS();

            pp.channel = GetBTDeviceChannel(connectionName);
            pp.uiportflags = 0;

            Byte[] BTaddress = GetBTAddress(connectionName);
            if (BTaddress == null)
            {
                throw new InternetConnectionException
                    (
                       InternetConnectionException.ExceptionReason.CouldNotObtainBluetoothAddress
                    );
            }

            //Convert BTAddress to a 6 byte integer
            int BTAddressIndex = 0;
            // Folds the 12 ASCII hex digits into one 48-bit number, 4 bits per digit. Bytes from
            // 97 ('a') and from 65 ('A') map to 10–15, and anything lower is treated as '0'–'9'.
            // For example, "a1" gives 10, then 10*16+1 = 161. The array needs at least 12 bytes.
            for (; BTAddressIndex < 12; BTAddressIndex++)
            {
                int nASCIIValue = BTaddress[BTAddressIndex];

                if (nASCIIValue >= 97)
                {
                    nASCIIValue = (nASCIIValue - 97) + 10;
                }
                else if (nASCIIValue >= 65)
                {
                    nASCIIValue = (nASCIIValue - 65) + 10;
                }
                else
                {
                    nASCIIValue -= 48;
                }

                pp.device *= 16;
                pp.device += (UInt64)nASCIIValue;
            }

            // Any previous registration passed in is released first, so COM7 is free. Assignments
            // in this method change only the parameter copy; the new handle reaches later calls
            // through StoreRegisteredDeviceHandleToRegy.
            if (registeredDeviceHandle != IntPtr.Zero)
            {
                NativeMethods.DeregisterDevice(registeredDeviceHandle);
            }

            registeredDeviceHandle = IntPtr.Zero;

            BTAddressIndex = 0;

            // At most two attempts. If registering fails, the handle saved in the registry is
            // deregistered and the loop retries; with no saved handle it gives up at once. A
            // success is saved to the registry before the loop ends.
            for (; BTAddressIndex < 2; BTAddressIndex++)
            {
                registeredDeviceHandle = NativeMethods.RegisterDevice("COM", 7, "btd.dll", pp);

                if (registeredDeviceHandle == IntPtr.Zero)
                {
                    IntPtr lastRegisteredDeviceHandle = GetLastRegisteredBTDeviceHandle();

                    if (lastRegisteredDeviceHandle == IntPtr.Zero)
                    {
                        return false;
                    }

                    NativeMethods.DeregisterDevice(lastRegisteredDeviceHandle);
                }
                else
                {
                    StoreRegisteredDeviceHandleToRegy(registeredDeviceHandle);
                    break;
                }
            }

            return registeredDeviceHandle != IntPtr.Zero;
        }

        /// <summary>
        /// Creates ExtModems\bluetooth_dun with port COM7:, DeviceType 1 and a friendly name only
        /// when the key is missing; an existing key is left as it is. Any exception yields false.
        /// </summary>
        private static bool EnsureBluetoothDUNExistsInRegistry()
        {
            try
            {
                string key = @"\ExtModems\bluetooth_dun";
                RegistryKey regKey = Registry.LocalMachine.OpenSubKey(key);
                if (regKey == null)
                {
                    regKey = Registry.LocalMachine.CreateSubKey(key);
                    regKey.SetValue("port", "COM7:", RegistryValueKind.String);
                    regKey.SetValue("DeviceType", 1, RegistryValueKind.DWord);
                    regKey.SetValue("FriendlyName", "BluetoothDUN", RegistryValueKind.String);
                }

                regKey.Close();
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Rejects null, empty or quote-containing names, because the name is wrapped in double
        /// quotes on the dialer's command line. On a registration failure, it clears
        /// DUNConnectionName, raises RNAappConnectExitedEvent and throws. Otherwise it starts the
        /// dialer and returns true without waiting for the link.
        /// </summary>
        public bool EstablishConnectionUsingRNAapp(string connectionName)
        {
            if (connectionName == null || connectionName.Length <= 0 || connectionName.IndexOf('"') >= 0)
                return false;

            rnappProcessExited = false;

            if (!RegisterBluetoothDeviceForConnection(connectionName, registeredDeviceHandle))
            {
                DUNConnectionName = String.Empty;
                
                if (RNAappConnectExitedEvent != null)
                {
                    RNAappConnectExitedEvent(this, new EventArgs());
                }

                throw new InternetConnectionException
                    (
                         InternetConnectionException.ExceptionReason.CouldNotRegisterBluetoothDevice
                    );
            }

            DUNConnectionName = connectionName;
            rnaappProcess.StartInfo.FileName = @"\Windows\rnaapp.exe";
            // Example: for the entry My GPRS, the arguments become -p -m -e"My GPRS".
            rnaappProcess.StartInfo.Arguments = "-p -m -e\"" + connectionName + "\"";

            rnaappProcess.Start();

            return true;
        }

        /// <summary>
        /// Starts the dialer, then polls every 100 ms for up to secondsToWait*10 rounds. It returns
        /// true as soon as IsConnected succeeds, and false if the exit flag is set or time runs
        /// out. For 30 seconds that is 300 rounds; each includes a DNS lookup, so the real wait can
        /// be longer. Exceptions from EstablishConnectionUsingRNAapp pass through.
        /// </summary>
        public bool EstablishConnectionUsingRNAappSyncAndWait(string connectionName, int secondsToWait)
        {
            {
                if (EstablishConnectionUsingRNAapp(connectionName))
                {
                    for (int i = 0; i < (secondsToWait * 10); i++)
                    {
                        if (IsConnected())
                        {
                            return true;
                        }

                        if (rnappProcessExited)
                        {
                            return false;
                        }

                        System.Threading.Thread.Sleep(100);
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Reads the handle saved by StoreRegisteredDeviceHandleToRegy; a missing key or value
        /// gives IntPtr.Zero, which callers treat as nothing to release.
        /// </summary>
        public static IntPtr GetLastRegisteredBTDeviceHandle()
        {
            string key = @"ExtModems\bluetooth_dun";
            RegistryKey regKey = Registry.LocalMachine.OpenSubKey(key);
            if (regKey == null)
            {
                return IntPtr.Zero;
            }

            // The handle is stored as a DWORD, so it comes back as an int and is converted to
            // IntPtr.
            int registeredDeviceHandleInt = (int)regKey.GetValue("lastRegisteredDeviceHandle", 0);
            regKey.Close();

            return (IntPtr)registeredDeviceHandleInt;
        }

        /// <summary>
        /// Returns the LastUsedRASConnection value, or an empty string if the key or value is
        /// absent.
        /// </summary>
        public static string GetLastUsedTCUNetworkConnection()
        {
            RegistryKey regKey = Registry.LocalMachine.OpenSubKey(INTERNET_SETUP_REG_KEY);
            string s = String.Empty;
            if (regKey != null)
            {
                s = (string)regKey.GetValue("LastUsedRASConnection", String.Empty);
                regKey.Close();
            }
            return s;
        }

        /// <summary>
        /// TCU models read the name saved by SetLastUsedNetworkConnection; the other listed models
        /// take the enabled connection whose destination is DESTINATION_BrimetoNet. An unlisted
        /// model, or a failed configuration query, gives an empty string.
        /// </summary>
        public string GetLastUsedConnectionName()
        {
            string selected = string.Empty;

            if (MobileDeviceProperties.IsTCUModel)
            {
                selected = GetLastUsedTCUNetworkConnection();
            }
            else if (MobileDeviceProperties.DeviceModel == DeviceModel.TSC2)
            {
                // Same provisioning query as GetEnabledPPPConnection, written inline; only PPP
                // entries are searched here, with no GPRS fallback.
                StringBuilder sb = new StringBuilder();
                sb.Append("<wap-provisioningdoc>");
                sb.Append("<characteristic-query type='CM_PPPEntries' />");
                sb.Append("</wap-provisioningdoc>");
                XmlDocument sInQuery = new XmlDocument();
                sInQuery.LoadXml(sb.ToString());

                XmlDocument sOutResult;

                try
                {
                    sOutResult = ConfigurationManager.ProcessConfiguration(sInQuery, false);
                }
                catch (SystemException)
                {
                    // A failed configuration query ends the method with an empty string.
                    return "";
                }
                
                int enabledDialIn = 0;
                XmlElement elementFound;
                string gPRSConnection = String.Empty;

                XmlElement characteristic = (XmlElement)sOutResult.DocumentElement.SelectSingleNode
                                    (
                                        "characteristic[@type='CM_PPPEntries']"
                                    );

                if (characteristic != null)
                {
                    XmlNodeList nl = characteristic.SelectNodes("characteristic");

                    foreach (XmlElement e in nl)
                    {
                        elementFound = e.SelectSingleNode(
                            String.Format("parm[@name='DestId' and @value='{0}']", DESTINATION_BrimetoNet)) as XmlElement;
                        if (elementFound != null)
                        {
                            XmlElement s1 = e.SelectSingleNode("parm[@name='Enabled'and @value='1']") as XmlElement;
                            if (s1 != null)
                            {
                                enabledDialIn++;
                                // When several entries match, each later one overwrites the name,
                                // so the last match in document order is returned.
                                gPRSConnection = e.GetAttribute("type");
                            }
                        }
                    }
                }
                selected = gPRSConnection;
            }
            else if (MobileDeviceProperties.DeviceModel == DeviceModel.TSC3 ||
                     MobileDeviceProperties.DeviceModel == DeviceModel.GeoExplorer ||
                     MobileDeviceProperties.DeviceModel == DeviceModel.Slate41G ||
                     MobileDeviceProperties.DeviceModel == DeviceModel.Nomad)
            {
                // PPP entries are tried first; GPRS entries are searched only when no enabled PPP
                // entry points to the destination.
                selected = GetEnabledPPPConnection();
                if (String.IsNullOrEmpty(selected))
                {
                    selected = GetEnabledGPRSConnection();
                }
            }

            return selected;
        }

        /// <summary>
        /// Sends a WAP provisioning characteristic-query for CM_GPRSEntries to the configuration
        /// manager. It returns the type attribute of the last child entry whose DestId parm equals
        /// the destination constant and whose Enabled parm is 1. If none match or the query throws,
        /// it returns an empty string.
        /// </summary>
        private string GetEnabledGPRSConnection()
        {
            int enabledDialIn = 0;
            string gPRSConnection = string.Empty;

            StringBuilder sb = new StringBuilder();
            sb.Append("<wap-provisioningdoc>");
            sb.Append("<characteristic-query type='CM_GPRSEntries' />");
            sb.Append("</wap-provisioningdoc>");
            XmlDocument sInQuery = new XmlDocument();
            sInQuery.LoadXml(sb.ToString());

            XmlDocument sOutResult;

            try
            {
                sOutResult = ConfigurationManager.ProcessConfiguration(sInQuery, false);
            }
            catch (SystemException)
            {
                return "";
            }

            XmlElement elementFound;

            // The answer repeats the queried characteristic, and each child characteristic is one
            // entry; its type attribute is what this method returns as the connection name.
            XmlElement characteristic = (XmlElement)sOutResult.DocumentElement.SelectSingleNode
                                (
                                    "characteristic[@type='CM_GPRSEntries']"
                                );

            if (characteristic != null)
            {
                XmlNodeList nl = characteristic.SelectNodes("characteristic");

                foreach (XmlElement e in nl)
                {
                    elementFound = e.SelectSingleNode(
                        String.Format("parm[@name='DestId' and @value='{0}']", DESTINATION_BrimetoNet)) as XmlElement;
                    if (elementFound != null)
                    {
                        XmlElement s1 = e.SelectSingleNode("parm[@name='Enabled'and @value='1']") as XmlElement;
                        if (s1 != null)
                        {
                            enabledDialIn++;
                            gPRSConnection = e.GetAttribute("type");
                        }
                    }
                }
            }

            return gPRSConnection;
        }

        /// <summary>
        /// Same search as GetEnabledGPRSConnection, over CM_PPPEntries instead.
        /// </summary>
        private string GetEnabledPPPConnection()
        {
            int enabledDialIn = 0;
            string gPRSConnection = string.Empty;

            StringBuilder sb = new StringBuilder();
            sb.Append("<wap-provisioningdoc>");
            sb.Append("<characteristic-query type='CM_PPPEntries' />");
            sb.Append("</wap-provisioningdoc>");
            XmlDocument sInQuery = new XmlDocument();
            sInQuery.LoadXml(sb.ToString());

            XmlDocument sOutResult;

            try
            {
                sOutResult = ConfigurationManager.ProcessConfiguration(sInQuery, false);
            }
            catch (SystemException)
            {
                return "";
            }

            XmlElement elementFound;

            XmlElement characteristic = (XmlElement)sOutResult.DocumentElement.SelectSingleNode
                                (
                                    "characteristic[@type='CM_PPPEntries']"
                                );

            if (characteristic != null)
            {
                XmlNodeList nl = characteristic.SelectNodes("characteristic");

                foreach (XmlElement e in nl)
                {
                    elementFound = e.SelectSingleNode(
                        String.Format("parm[@name='DestId' and @value='{0}']", DESTINATION_BrimetoNet)) as XmlElement;
                    if (elementFound != null)
                    {
                        XmlElement s1 = e.SelectSingleNode("parm[@name='Enabled'and @value='1']") as XmlElement;
                        if (s1 != null)
                        {
                            enabledDialIn++;
                            gPRSConnection = e.GetAttribute("type");
                        }
                    }
                }
            }
            return gPRSConnection;
        }

        /// <summary>
        /// Writes only when the key exists and the name is non-empty; the key is never created, and
        /// Flush commits the value to the registry store.
        /// </summary>
        public void SetLastUsedNetworkConnection(string lastUsedConnection)
        {
            RegistryKey regKey = Registry.LocalMachine.OpenSubKey(INTERNET_SETUP_REG_KEY, true);
            if (regKey != null && !String.IsNullOrEmpty(lastUsedConnection))
            {
                regKey.SetValue("LastUsedRASConnection", lastUsedConnection);
                regKey.Flush();
                regKey.Close();
            }
        }

        /// <summary>
        /// Saves a port handle as a DWORD in the bluetooth_dun key, so DeregisterBluetoothDevice
        /// and RegisterBluetoothDeviceForConnection can release it later without the field. Returns
        /// false when the key does not exist.
        /// </summary>
        public static bool StoreRegisteredDeviceHandleToRegy(IntPtr registeredDeviceHandle)
        {
            string key = @"ExtModems\bluetooth_dun";
            RegistryKey regKey = Registry.LocalMachine.OpenSubKey(key, true);
            if (regKey == null)
            {
                return false;
            }

            regKey.SetValue("lastRegisteredDeviceHandle", (int)registeredDeviceHandle, RegistryValueKind.DWord);
            regKey.Flush();
            regKey.Close();
            return true;
        }

        /// <summary>
        /// Looks up HKCU\Comm\RasBook\&lt;name&gt;. TCU models return the raw DeviceAddress bytes.
        /// The listed other models take six bytes from the DevCfg blob and return them as 12
        /// uppercase hex characters in ASCII, the form the COM7 registration loop parses. Returns
        /// null when the entry or value is missing or the model matches neither branch.
        /// </summary>
        public static byte[] GetBTAddress(string connectionName)
        {
            string key = "Comm\\RasBook\\" + connectionName;
            RegistryKey regKey = Registry.CurrentUser.OpenSubKey(key); 
            Byte[] BTAddress = null;
            if (regKey != null)
            {
                if (MobileDeviceProperties.IsTCUModel)
                {
                    BTAddress = (Byte[])regKey.GetValue("DeviceAddress", null);
                }
                else if (MobileDeviceProperties.DeviceModel == DeviceModel.TSC2 ||
                    MobileDeviceProperties.DeviceModel == DeviceModel.TSC3 ||
                    MobileDeviceProperties.DeviceModel == DeviceModel.GeoExplorer ||
                    MobileDeviceProperties.DeviceModel == DeviceModel.Slate41G ||
                    MobileDeviceProperties.DeviceModel == DeviceModel.Nomad)
                {
                    byte[] DevCfgBTAddress = new byte[680];
                    DevCfgBTAddress = (Byte[])regKey.GetValue("DevCfg", null);
                    // The blob must be longer than 567 bytes to hold index 567; shorter blobs
                    // leave the result null.
                    if (DevCfgBTAddress != null && DevCfgBTAddress.Length > 567)
                    {
                        BTAddress = new byte[6];

                        // Bytes are taken in reverse, offset 567 first. For example, if offset 567
                        // holds 0x00 and 566 holds 0x1B, the string starts "001B".
                        BTAddress[0] = DevCfgBTAddress[567];
                        BTAddress[1] = DevCfgBTAddress[566];
                        BTAddress[2] = DevCfgBTAddress[565];
                        BTAddress[3] = DevCfgBTAddress[564];
                        BTAddress[4] = DevCfgBTAddress[563];
                        BTAddress[5] = DevCfgBTAddress[562];

                        StringBuilder sb = new StringBuilder();
                        foreach (byte b in BTAddress)
                        {
                            sb.AppendFormat("{0:X2}", b);
                        }

                        String s = sb.ToString();

                        ASCIIEncoding encoding = new ASCIIEncoding();
                        BTAddress = encoding.GetBytes(s);
                    }
                }

                regKey.Close();
            }

            return BTAddress;
        }

        public static int GetBTDeviceChannel(string connectionName)
        {
            int defaultChannel = 1;
            Byte[] BTAddress = GetBTAddress(connectionName);

            if (BTAddress == null)
            {
                throw new InternetConnectionException
                    (
                         InternetConnectionException.ExceptionReason.CouldNotObtainBluetoothAddress
                    );
            }

            // The ASCII form of the address is the subkey name to look for; an empty address falls
            // back to channel 1.
            string entityKey = new ASCIIEncoding().GetString(BTAddress, 0, BTAddress.Length);
            if (entityKey.Length <= 0)
            {
                return defaultChannel;
            }

            // Subkey names here are compared with the address string. A match supplies its channel
            // value, defaulting to 1 if that value is missing; a missing key or no match also
            // gives 1.
            string key = "Software\\Microsoft\\Bluetooth\\Device\\modem";
            RegistryKey regKey = Registry.LocalMachine.OpenSubKey(key);
            if (regKey != null)
            {
                List<string> subKeyNames = new List<string>(regKey.GetSubKeyNames());
                subKeyNames.Sort();

                foreach (string subKeyName in subKeyNames)
                {
                    if (subKeyName.CompareTo(entityKey) == 0)
                    {
                        RegistryKey regKeyEntityKey = regKey.OpenSubKey(subKeyName);
                        defaultChannel = (int)regKeyEntityKey.GetValue("channel", 1);
                        regKeyEntityKey.Close();
                        break;
                    }
                }
                regKey.Close();
            }

            return defaultChannel;
        }

        /// <summary>
        /// On TCU models only, hides the first window FindRNAAppWindow matches; if none matches,
        /// ShowWindow receives handle 0.
        /// </summary>
        public void HideRemoteNetworkingWindow()
        {
            if (MobileDeviceProperties.IsTCUModel)
            {
                int hwnd = 0;
                NativeMethods.EnumWindows(new NativeMethods.CallBackPtr(FindRNAAppWindow), ref hwnd);
                NativeMethods.ShowWindow(hwnd, 0);
            }
        }

        /// <summary>
        /// Runs on the process's Exited event. Only TCU models set the exit flag and raise
        /// RNAappConnectExitedEvent, so on other models a dialer exit goes unreported.
        /// </summary>
        private void OnRnaappExit(object sender, EventArgs e)
        {
            if (MobileDeviceProperties.IsTCUModel )
            {
                rnappProcessExited = true;
                if (RNAappConnectExitedEvent != null)
                {
                    RNAappConnectExitedEvent(this, new EventArgs());
                }
            }
        }

        /// <summary>
        /// Forgets the active link without hanging it up; Hangup calls it even when deregistration
        /// throws.
        /// </summary>
        public void ClearActiveConnectionData()
        {
            DUNConnectionName = String.Empty;
            RASConnectionHandle = IntPtr.Zero;
        }

        /// <summary>
        /// Enumerates active RAS connections, starting with a one-element buffer whose dwSize tells
        /// RAS the struct version. Any non-zero final code throws RasException, as does a count
        /// larger than the buffer. No connections gives an empty array, never null.
        /// </summary>
        public static NativeMethods.RASCONN[] GetAllConnections()
        {
            NativeMethods.RASCONN[] conns = new NativeMethods.RASCONN[1];
            NativeMethods.RASCONN[] result = conns;

            // zero or more RASCONN structs may be returned
            // lpRasConn[0] element has to have its dwSize set, so that
            // the RAS DLL can tell which version of RAS it's dealing with
            conns[0].dwSize = Marshal.SizeOf(typeof(NativeMethods.RASCONN));
            // size
            int size = conns[0].dwSize;
            // 0 connections returned
            int i = 0;
            // call RAS enumeration function
            UInt32 ret = NativeMethods.RasEnumConnections(conns, ref size, out i);

            // Besides the 632 format error, code 603 triggers one retry with a buffer sized from
            // the byte count RAS returned. For example, a size of three struct lengths gives a
            // three-element array, and the copied first element carries dwSize into the second
            // call.
            if (ret == 632)
            {
                throw new RasException("RAS: RASCONN data structure has invalid format");
            }

            // buffer was too small, and the required size was written into size
            if (ret == 603 && size != 0)
            {
                // create a properly sized connection array
                result = new NativeMethods.RASCONN[size / Marshal.SizeOf(typeof(NativeMethods.RASCONN))];

                // reinit struct size
                result[0] = conns[0];

                // call RAS enumeration function again
                ret = NativeMethods.RasEnumConnections(result, ref size, out i);
            }
            // at this point i should be > 0
            if (ret != 0)
            {
                throw new RasException("RAS returns error: " + ret);
            }
            // RAS must not report more connections than the buffer holds, since later loops index
            // by result.Length.
            if (i > result.Length)
            {
                throw new RasException("RAS: error retrieving correct connection count");
            }
            if (i == 0) //   no connections
            {
                result = new NativeMethods.RASCONN[0];
            }

            return result;
        }

        /// <summary>
        /// True when GetActiveDesktopOrWifiConnection finds any desktop, Wi-Fi or USB link.
        /// </summary>
        public bool WifiOrDesktopConnection()
        {
            return GetActiveDesktopOrWifiConnection() != string.Empty;
        }

        /// <summary>
        /// For the listed non-TCU models, a desktop connection wins and its description is
        /// returned, with a DTPT description replaced by a fixed label; otherwise the Wi-Fi state
        /// value is checked. TCU models look for an active RAS entry whose name contains "USB
        /// Connection". Other models, or no link found, give an empty string.
        /// </summary>
        public string GetActiveDesktopOrWifiConnection()
        {
            string activeConnection = string.Empty;

            if (MobileDeviceProperties.DeviceModel == DeviceModel.TSC2 || 
                MobileDeviceProperties.DeviceModel == DeviceModel.TSC3 ||
                MobileDeviceProperties.DeviceModel == DeviceModel.GeoExplorer ||
                MobileDeviceProperties.DeviceModel == DeviceModel.Slate41G ||
                MobileDeviceProperties.DeviceModel == DeviceModel.Nomad)
            {
                if (SystemState.ConnectionsDesktopCount > 0)
                {
                    activeConnection = SystemState.ConnectionsDesktopDescriptions;
                    if (activeConnection.Contains("DTPT"))//its a desktop pass through connection, so converting description for better language support.
                    {
                        activeConnection = "ActiveSync";
                    }
                }
                else
                {
                    const string wifiKey = @"System\State\Hardware";

                    RegistryKey wifiRegKey = Registry.LocalMachine.OpenSubKey(wifiKey);
                    if (wifiRegKey != null)
                    {
                        int val = (int)wifiRegKey.GetValue("Wifi", 0);
                        // Only the listed state values count as Wi-Fi active. Any other value,
                        // including the default 0 when the value is absent, leaves the result
                        // empty; the label is "WLAN" when the language setting starts with
                        // Deutsch, else "Wi-Fi".
                        switch (val)
                        {
                            case 8:		//WifiSystemPowerStates.D0:
                            case 11:	//WifiSystemPowerStates.D3Cold:
                            case 15:	//WifiSystemPowerStates.D4Cold:
                            case 19:	//WifiSystemPowerStates.D3Off:
                            case 23:	//WifiSystemPowerStates.D4Off:
                            case 16:	//WifiOsPowerStates.WiFiOn:
                                if (LanguageSetting.Language.StartsWith("Deutsch", StringComparison.InvariantCultureIgnoreCase))
                                {
                                    activeConnection = "WLAN";
                                }
                                else
                                {
                                    activeConnection = "Wi-Fi";
                                }
                                break;
                        }

                        wifiRegKey.Close();
                    }
                }
            }
            else if (MobileDeviceProperties.IsTCUModel)	//TCU
            {
                string entryName = string.Empty;
                // GetAllConnections can throw RasException, which is not caught here.
                NativeMethods.RASCONN[] connections = GetAllConnections();
                for (int i = 0; i < connections.Length; i++)
                {
                    entryName = connections[i].szEntryName;
                    if (entryName.Contains("USB Connection"))
                    {
                        activeConnection = entryName;
                        break;
                    }
                }
            }

            return activeConnection;
        }

        /// <summary>
        /// Counts RAS book entries under HKCU\Comm\RasBook that hold a non-empty DeviceAddress
        /// value; entries without one are skipped, and a missing book gives 0.
        /// </summary>
        public int GetNumberOfRASBookEntries()
        {
            string key = "Comm\\RasBook\\";
            RegistryKey regKey = Registry.CurrentUser.OpenSubKey(key);
            int numberOfEntries = 0;
            if (regKey != null)
            {
                List<string> subKeyNames = new List<string>(regKey.GetSubKeyNames());

                foreach (string s in subKeyNames)
                {
                    RegistryKey subRegKey = Registry.CurrentUser.OpenSubKey(key + s);
                    Byte[] value = (byte[])subRegKey.GetValue("DeviceAddress", new byte[0]);

                    if (value.Length != 0)
                    {
                        numberOfEntries++;
                    }

                    subRegKey.Close();
                }

                regKey.Close();
            }

            return numberOfEntries;
        }

        /// <summary>
        /// Looks for a RAS link that is neither USB nor DTPT and records its name and handle in the
        /// fields for Hangup. Only when RAS lists no connections at all do the listed non-TCU
        /// models fall back to SystemState's modem, then cellular, descriptions. If RAS lists only
        /// USB or DTPT links, the result is false.
        /// </summary>
        public bool HaveAnActiveGPRSConnection()
        {
            NativeMethods.RASCONN[] connections = GetAllConnections();

            if (connections.Length > 0)
            {
                for (int i = 0; i < connections.Length; i++)
                {
                    if ((!connections[i].szEntryName.Contains("USB Connection")) && (!connections[i].szEntryName.Contains("DTPT")))
                    {
                        this.DUNConnectionName = connections[i].szEntryName;
                        this.RASConnectionHandle = connections[i].hrasconn;
                        return true;
                    }
                }
            }

            else if (MobileDeviceProperties.DeviceModel == DeviceModel.TSC2 ||
                MobileDeviceProperties.DeviceModel == DeviceModel.TSC3 ||
                MobileDeviceProperties.DeviceModel == DeviceModel.GeoExplorer ||
                MobileDeviceProperties.DeviceModel == DeviceModel.Slate41G ||
                MobileDeviceProperties.DeviceModel == DeviceModel.Nomad)
            {
                string s = String.Empty;
                if (SystemState.ConnectionsModemCount > 0)
                {
                    s = SystemState.ConnectionsModemDescriptions;
                }
                else if (SystemState.ConnectionsCellularCount > 0)
                {
                    s = SystemState.ConnectionsCellularDescriptions;
                }

                // The name is overwritten even with an empty string, so a stale name is cleared
                // when no modem or cellular link is active.
                if (this.DUNConnectionName != s)
                {
                    this.DUNConnectionName = s;
                }

                return (s != string.Empty);
            }

            return false;
        }

        /// <summary>
        /// Hangs up the first RAS link that is neither USB nor DTPT; RasHangUp returning 0 means
        /// success. Returns false when there is no such link.
        /// </summary>
        public static bool CloseFirstActiveGPRSConnection()
        {
            NativeMethods.RASCONN[] connections = GetAllConnections();

            for (int i = 0; i < connections.Length; i++)
            {
                string connectionName = connections[i].szEntryName;
                if ((!connectionName.Contains("USB Connection")) && (!connectionName.Contains("DTPT")))
                {
                    return NativeMethods.RasHangUp(connections[i].hrasconn) == 0;
                }
            }

            return false;
        }

        /// <summary>
        /// With a known name, it hangs up by name. Without one, TCU models message the dialer
        /// window and the listed other models close the first non-USB, non-DTPT link; any other
        /// model stays unsuccessful.
        /// </summary>
        public bool Hangup()
        {
            bool hangupSuccessfull = false;

            if (DUNConnectionName.Length > 0)
            {
                hangupSuccessfull = HangupActiveConnection(DUNConnectionName);
            }
            else
            {
                if (MobileDeviceProperties.IsTCUModel)
                {
                    hangupSuccessfull = DeleteReferenceToHangupRASConnection();
                }
                else if (MobileDeviceProperties.DeviceModel == DeviceModel.TSC2 ||
                    MobileDeviceProperties.DeviceModel == DeviceModel.TSC3 ||
                    MobileDeviceProperties.DeviceModel == DeviceModel.GeoExplorer ||
                    MobileDeviceProperties.DeviceModel == DeviceModel.Slate41G ||
                    MobileDeviceProperties.DeviceModel == DeviceModel.Nomad)
                {
                    hangupSuccessfull = CloseFirstActiveGPRSConnection();
                }
            }

            // For this one model, a failed hangup with no Wi-Fi or desktop link opens the wireless
            // manager's connection menu, and that result becomes the return value.
            if (!hangupSuccessfull && MobileDeviceProperties.DeviceModel == DeviceModel.GeoExplorer && !WifiOrDesktopConnection())
            {
                hangupSuccessfull = ShowWirelessManagerConnectionsMenu();
            }

            // Deregistration always runs; if it throws, the finally block still clears the fields
            // and the exception reaches the caller.
            try
            {
                DeregisterBluetoothDevice();
            }
            finally
            {
                ClearActiveConnectionData();
            }

            return hangupSuccessfull;
        }

        /// <summary>
        /// Starts the wireless manager, waits up to five one-second rounds for its window class,
        /// pauses 500 ms once the window appears, then sends F2. F2 is sent even if the window
        /// never appeared; only an exception while starting returns false, and that exception is
        /// logged.
        /// </summary>
        private bool ShowWirelessManagerConnectionsMenu()
        {
            bool showMenu = true;

            Process wirelessManagerProcess = new Process();
            wirelessManagerProcess.StartInfo.FileName = @"\Windows\WRLSMGR.EXE";
            try
            {
                wirelessManagerProcess.Start();

                for (int i = 0; i < 5; i++)
                {
                    IntPtr hwndWin = NativeMethods.FindWindow("MSWrlsMgr", null);
                    if (hwndWin != IntPtr.Zero)
                    {
                        showMenu = true;
                        //Give the WirelessManager time to show the connection menu
                        System.Threading.Thread.Sleep(500);
                        break;
                    }
                    System.Threading.Thread.Sleep(1000);
                }

                // The key goes to whichever window has focus, which is why the wait above comes
                // first.
                NativeMethods.SendKey(Keys.F2);
            }
            catch (Exception exc)
            {
                showMenu = false;

                LoggingClient.Log(Severity.Error, "InternetConnection: Error starting the WirelessManager process. " + exc.Message);
            }

            return showMenu;
        }

        /// <summary>
        /// Treats the device as online when a DNS lookup of a fixed host returns at least one
        /// address and the first is IPv4 or IPv6. No connection to the host is opened, and any
        /// exception counts as offline.
        /// </summary>
        public static bool IsConnected()
        {
            bool connected = false;

            try
            {
                IPHostEntry ipHostEntry = Dns.GetHostEntry("brimeto.com");
                connected = (ipHostEntry != null) &&
                            (ipHostEntry.AddressList.Length > 0) &&
                            ((ipHostEntry.AddressList[0].AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork) ||
                             (ipHostEntry.AddressList[0].AddressFamily == System.Net.Sockets.AddressFamily.InterNetworkV6));
            }
            catch
            {
                connected = false;
            }

            return connected;
        }

        /// <summary>
        /// The guard reads the field DUNConnectionName, while the branches below use the parameter
        /// of the same name. Otherwise the stored RAS handle is hung up if set, else the first live
        /// connection whose entry name equals the parameter; RasHangUp returning 0 is success, and
        /// no match gives false.
        /// </summary>
        public bool HangupActiveConnection(string DUNConnectionName)
        {
            bool hangupReturn = false;

            if (this.DUNConnectionName.Length > 0)
            {
                if (MobileDeviceProperties.DeviceModel == DeviceModel.GeoExplorer)
                {
                    // For this one model, hangup is delegated to ConnectionManager by name,
                    // skipping the RAS handle and search.
                    return ConnectionManager.HangupActiveConnection(DUNConnectionName);
                }

                if (RASConnectionHandle != IntPtr.Zero)
                {
                    hangupReturn = (NativeMethods.RasHangUp(RASConnectionHandle) == 0);
                }
                else
                {
                    NativeMethods.RASCONN[] connections = GetAllConnections();
                    for (int i = 0; i < connections.Length; i++)
                    {
                        string s = connections[i].szEntryName;
                        if (DUNConnectionName.CompareTo(connections[i].szEntryName) == 0)
                        {
                            return (NativeMethods.RasHangUp(connections[i].hrasconn) == 0);
                        }
                    }
                }
            }
            return hangupReturn;
        }

        /// <summary>
        /// True when HKCU\Comm\RasBook has a subkey named exactly connectionName that carries a
        /// non-empty DeviceAddress; entries without an address never match, and a missing book
        /// gives false.
        /// </summary>
        public static bool RASConnectionStillExists(string connectionName)
        {
            string key = "Comm\\RasBook\\";
            RegistryKey regKey = Registry.CurrentUser.OpenSubKey(key);
            bool connectNameExists = false;
            
            if (regKey != null)
            {
                List<string> subKeyNames = new List<string>(regKey.GetSubKeyNames());

                foreach (string s in subKeyNames)
                {
                    RegistryKey subRegKey = Registry.CurrentUser.OpenSubKey(key + s);
                    Byte[] value = (byte[])subRegKey.GetValue("DeviceAddress", new byte[0]);

                    if (value.Length != 0)
                    {
                        if (s.CompareTo(connectionName) == 0)
                        {
                            connectNameExists = true;
                            subRegKey.Close();
                            break;
                        }
                    }
                    subRegKey.Close();
                }
                regKey.Close();
            }
            return connectNameExists;
        }
    }
}
