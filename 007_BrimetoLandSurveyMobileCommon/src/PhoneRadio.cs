using System;
using System.Runtime.InteropServices;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// The class for accessing the Internal phone module
    /// </summary>
    public class PhoneRadio : IDisposable
    {
        /// <summary>
        /// Facility Control defines
        /// </summary>
        public const int SIM_LOCKFACILITY_CNTRL = (0x00000001);     // control key
        /// <summary>
        /// Each facility is a single bit. SimGetLockingStatus takes one of them at a time.
        /// </summary>
        public const int SIM_LOCKFACILITY_PH_SIM = (0x00000002);    // Phone-SIM
        public const int SIM_LOCKFACILITY_PH_FSIM = (0x00000004);   // Phone-First SIM
        public const int SIM_LOCKFACILITY_SIM = (0x00000008);       // SIM
        public const int SIM_LOCKFACILITY_SIM_PIN2 = (0x00000010);  // SIM PIN2
        public const int SIM_LOCKFACILITY_SIM_FIXEDIALING = (0x00000020); // Fixed Dialing
        public const int SIM_LOCKFACILITY_NETWORKPERS = (0x00000040); // Network Personalization
        public const int SIM_LOCKFACILITY_NETWORKSUBPERS = (0x00000080);// Network Subset Personalization
        public const int SIM_LOCKFACILITY_SERVICEPROVPERS = (0x00000100); // Service Provider Personalization
        public const int SIM_LOCKFACILITY_CORPPERS = (0x00000200);  // Corporate Personalization

        /// <summary>
        /// Phone locking state
        /// </summary>
        public const int SIM_LOCKEDSTATE_UNKNOWN = 0x00000000; // Unknown
        /// <summary>
        /// These are consecutive values returned by SimGetPhoneLockedState and passed on by
        /// GetSimStatus. Zero is also what GetSimStatus returns when it cannot read the state.
        /// </summary>
        public const int SIM_LOCKEDSTATE_READY = 0x00000001; // Phone is ready
        public const int SIM_LOCKEDSTATE_SIM_PIN = 0x00000002; // Waiting for SIM PIN to be supplied
        public const int SIM_LOCKEDSTATE_SIM_PUK = 0x00000003; // Waiting for SIM PUK to be supplied
        public const int SIM_LOCKEDSTATE_PH_SIM_PIN = 0x00000004; // Waiting for phone-to-SIM password to be supplied
        public const int SIM_LOCKEDSTATE_PH_FSIM_PIN = 0x00000005; // Waiting for phone-to-first SIM password to be supplied
        public const int SIM_LOCKEDSTATE_PH_FSIM_PUK = 0x00000006; // Waiting for phone-to-first SIM PUK to be supplied
        public const int SIM_LOCKEDSTATE_SIM_PIN2 = 0x00000007; // Waiting for SIM PIN2 to be supplied.  Need to open with SIM_PHONEREADYSTATUS_NOKEY to avoid this
        public const int SIM_LOCKEDSTATE_SIM_PUK2 = 0x00000008; // Waiting for SIM PUK2 to be supplied.  Need to open with SIM_PHONEREADYSTATUS_NOKEY to avoid this
        public const int SIM_LOCKEDSTATE_PH_NET_PIN = 0x00000009; // Waiting for network personalization password to be supplied
        public const int SIM_LOCKEDSTATE_PH_NET_PUK = 0x0000000a; // Waiting for network personalization PUK to be supplied
        public const int SIM_LOCKEDSTATE_PH_NETSUB_PIN = 0x0000000b; // Waiting for network subset personalization password to be supplied
        public const int SIM_LOCKEDSTATE_PH_NETSUB_PUK = 0x0000000c; // Waiting for network subset personalization PUK to be supplied
        public const int SIM_LOCKEDSTATE_PH_SP_PIN = 0x0000000d; // Waiting for service provider personalization password to be supplied
        public const int SIM_LOCKEDSTATE_PH_SP_PUK = 0x0000000e; // Waiting for service provider personalization PUK to be supplied
        public const int SIM_LOCKEDSTATE_PH_CORP_PIN = 0x0000000f; // Waiting for corporate personalization password to be supplied
        public const int SIM_LOCKEDSTATE_PH_CORP_PUK = 0x00000010; // Waiting for corporate personalization PUK to be supplied

        /// <summary>
        /// SIM error classes
        /// </summary>
        public const int SIM_ERRORCLASS_NONE = 0;
        /// <summary>
        /// The error classes end up in bits 8 to 15 of a SIM error, by way of MAKE_SIMERROR.
        /// </summary>
        public const int SIM_ERRORCLASS_PASSWORD = 1;
        public const int SIM_ERRORCLASS_SIM = 2;
        public const int SIM_ERRORCLASS_STORAGE = 3;

        /// <summary>
        /// Windows defines for SIM
        /// </summary>
        public const int FACILITY_SIM = 0x0800;
        /// <summary>
        /// Shifted into bit 31 by MAKE_HRESULT, this value makes every SIM error code negative.
        /// </summary>
        public static int SEVERITY_ERROR = 1;
        public const int S_OK = 0x00000000;

        /// <summary>
        /// Initializes the SIM module. Call this function first.
        /// </summary>
        /// <param name="dwFlags">0 = no flags.</param>
        /// <param name="lpfnCallBack">Callback function. OBSOLESCENT, always set this to zero.</param>
        /// <param name="dwParam">OBSOLESCENT, always set this to zero.</param>
        /// <param name="hSim">A pointer to a handle used by other functions to identify this instance.</param>
        /// <returns>In the device, returns 0 on success, or an error value on failure.</returns>
        [DllImport("cellcore.dll")]
        public static extern int SimInitialize(uint dwFlags,
                                                int lpfnCallBack,
                                                uint dwParam,
                                                ref int hSim);

        /// <summary>
        /// Shuts down the SIM module. Call this when finished with the SIM. On success, any services being provided
        /// to the current process are released
        /// </summary>
        /// <param name="hSim">A handle to the SIM module as returned by the SimInitialize function.</param>
        /// <returns>Returns 0 on success, or an error value on failure.</returns>
        [DllImport("cellcore.dll")]
        public static extern int SimDeinitialize(int hSim);

        /// <summary>
        /// Gets the locking status of one or more locking facilities on the phone.
        /// </summary>
        /// <param name="hSim">A handle to the SIM module as returned by the SimInitialize function.</param>
        /// <param name="dwLockingFacility">The number identifying a single locking facility.</param>
        /// <param name="lpszPassword">The password for the particular lock.</param>
        /// <param name="pfEnabled">A pointer to a BOOL indicating if the facility is enabled.</param>
        /// <returns>Returns 0 for success, or an error value.</returns>
        [DllImport("cellcore.dll")]
        public static extern int SimGetLockingStatus(int hSim,
                                                    uint dwLockingFacility,
                                                    string lpszPassword,
                                                    ref bool pfEnabled);
        /// <summary>
        /// Get's the phone's locked status.  Determine if a pin is needed.
        /// </summary>
        /// <param name="hSim">A handle to the SIM module as returned by the SimInitialize function.</param>
        /// <param name="lpdwLockedState">The number indicating the facility that is locked.</param>
        /// <returns>Returns 0 for success, or an error value.</returns>
        [DllImport("cellcore.dll")]
        public static extern int SimGetPhoneLockedState(int hSim, out uint lpdwLockedState);

        /// <summary>
        /// Unlocks the phone using the supplied password or PUK.
        /// </summary>
        /// <param name="hSim">A handle to the SIM module as returned by the SimInitialize function.</param>
        /// <param name="lpszPassword">The password for the lock in question or the unblocking key (PUK) supplied by the service provider.</param>
        /// <param name="lpszNewPin">The new password that replaces the previous one only if a PUK is supplied in lpszPassword.</param>
        /// <returns>
        /// If successful, returns 0. If the password or PUK is incorrect, the SIM_E_INCORRECTPASSWORD 
        /// will be converted to a Windows error code and returned.
        /// </returns>
        [DllImport("cellcore.dll")]
        public static extern int SimUnlockPhone(int hSim, string lpszPassword, string lpszNewPin);

        /// <summary>
        /// TAPI handle
        /// </summary>
        private IntPtr hLine = IntPtr.Zero;

        /// <summary>
        /// TAPI handle
        /// </summary>
        private IntPtr handleLineApp = IntPtr.Zero;

        /// <summary>
        /// Have we been disposed yet?
        /// </summary>
        private bool disposed = false;

        /// <summary>
        /// Initializes a new instance of the PhoneRadio class
        /// </summary>
        public PhoneRadio()
        {
            // Receives the number of line devices, but only device 0 is ever negotiated and
            // opened.
            uint linemax = 0;
            // On input this is the highest TAPI version the caller supports. lineInitializeEx
            // writes back the version it will use.
            uint ApiVersionPresent = 0x00020000;
            NativeMethods.LINEINITIALIZEEXPARAMS lineInitializeExParams = new NativeMethods.LINEINITIALIZEEXPARAMS();
            lineInitializeExParams.hEvent = IntPtr.Zero;
            // TAPI reads the size fields to check the structure. All three are set to the full
            // marshalled size so that it accepts the parameters.
            lineInitializeExParams.dwTotalSize = Marshal.SizeOf(lineInitializeExParams);
            lineInitializeExParams.dwNeededSize = lineInitializeExParams.dwTotalSize;
            lineInitializeExParams.dwUsedSize = lineInitializeExParams.dwTotalSize;
            lineInitializeExParams.hEvent = IntPtr.Zero;
            lineInitializeExParams.dwOptions = (int)NativeMethods.PRIV.LINEINITIALIZEEXOPTION_USEEVENT;

            NativeMethods.LineErrReturn results =
                NativeMethods.lineInitializeEx(
                                                out this.handleLineApp,
                                                IntPtr.Zero,
                                                IntPtr.Zero,
                                                null,
                                                out linemax,
                                                ref ApiVersionPresent,
                                                ref lineInitializeExParams);

            // no results mean success.
            if (results == NativeMethods.LineErrReturn.LINE_OK)
            {
                int pdwAPIVersion;
                NativeMethods.LINEEXTENSIONID dwExtensionID;

                // Negotiates a version for device 0 between 1.4 and 2.0, and lineOpen uses the
                // agreed version. If negotiation fails, nothing is logged and hLine stays zero.
                if (NativeMethods.lineNegotiateAPIVersion(
                                                        this.handleLineApp,
                                                        0,
                                                        0x00010004,
                                                        0x00020000,
                                                        out pdwAPIVersion,
                                                        out dwExtensionID) == 0)
                {
                    // Opens device 0 as owner in data modem media mode. The switch methods depend
                    // on a nonzero hLine from this call.
                    NativeMethods.lineOpen(
                                            this.handleLineApp,
                                            0,
                                            out this.hLine,
                                            pdwAPIVersion,
                                            0,
                                            0,
                                            (uint)NativeMethods.PRIV.LINECALLPRIVILEGE_OWNER,
                                            (uint)NativeMethods.PRIV.LINEMEDIAMODE_DATAMODEM,
                                            IntPtr.Zero);
                }
            }
            else
            {
                // Only a failure of lineInitializeEx is logged. The handles stay zero, so every
                // later switch-on logs its own error and returns false.
                LoggingClient.Log(Severity.Error, "ISW: Error trying to initialize the internal phone modem. Result code = " + results.ToString());
            }
        }

        /// <summary>
        /// Finalizes an instance of the PhoneRadio class. Cleans up the PhoneRadio object by removing
        /// the handles to TAPI.
        /// </summary>
        ~PhoneRadio()
        {
            // Dispose(bool) does not branch on its argument, so the finalizer makes the same
            // lineClose and lineShutdown calls as an explicit Dispose.
            this.Dispose(false);
        }

        /// <summary>
        /// Switches the internal phone on and sends a PIN to unlock the phone
        /// </summary>
        /// <param name="pinPassword">PIN or pass to word the unlock the phone</param>
        /// <returns>True if no error</returns>
        public bool SwitchOnAndSendPIN(string pinPassword)
        {
            // hLine is zero when construction did not open the line, or after Dispose or a
            // successful SwitchOff.
            if (this.hLine == IntPtr.Zero)
            {
                LoggingClient.Log(Severity.Error, "ISW: Handle to the internal phone is null and prevents the phone from being enabled.");
                return false;
            }

            // set the phone to full func
            NativeMethods.lineSetEquipmentState(this.hLine, NativeMethods.PRIV.LINEEQUIPSTATE_FULL);

            // send the PIN
            int hSim = 0;
            int res = PhoneRadio.SimInitialize(
                                                0, // No flags
                                                0, // No callback
                                                0, // No parameter
                                                ref hSim);
            // 0 is success!
            if (res != S_OK)
            {
                // Full power has already been requested at this point, so a false return can leave
                // the radio powered on but not registered.
                return false;
            }

            // The same string is passed as the password and as the new PIN. A new PIN only
            // replaces the old one when a PUK is supplied, so sending a PIN leaves it unchanged.
            // The unlock result does not change the return value.
            PhoneRadio.SimUnlockPhone(hSim, pinPassword, pinPassword);
            // The SIM handle is released before the registration steps, so no SIM handle stays
            // open while the line registers.
            PhoneRadio.SimDeinitialize(hSim);
            // set the phone to automatic use
            NativeMethods.lineSetEquipmentState(this.hLine, NativeMethods.PRIV.LINEEQUIPSTATE_FULL);
            // The value 1 asks for automatic network registration.
            NativeMethods.lineRegister(
                                        this.hLine,
                                        1, // means we want to auto connect
                                        null, // deviceclass
                                        0); // don't need this flag
            return true;
        }

        /// <summary>
        /// Switches the internal phone on
        /// </summary>
        /// <returns>True if no error</returns>
        public bool SwitchOn()
        {
            // This is the same guard as in SwitchOnAndSendPIN. Nothing is powered when the line is
            // not open.
            if (this.hLine == IntPtr.Zero)
            {
                LoggingClient.Log(Severity.Error, "ISW: Handle to the internal phone is null and prevents the phone from being enabled.");
                return false;
            }

            // set the phone to full func
            NativeMethods.lineSetEquipmentState(
                this.hLine,
                NativeMethods.PRIV.LINEEQUIPSTATE_FULL);

            // A locked state of 0 means unknown or not queryable. In that case full power is
            // requested again, at most twice more. The loop stops at the first nonzero state, even
            // if that state says a PIN or PUK is still needed.
            for (int i = 0; i < 2; i++)
            {
                if (GetSimStatus() == 0)
                {
                    NativeMethods.lineSetEquipmentState(this.hLine, NativeMethods.PRIV.LINEEQUIPSTATE_FULL);
                }
                else
                {
                    break;
                }
            }
            // set the phone to automatic use
            NativeMethods.lineRegister(
                                        this.hLine,
                                        1, // means we want to auto connect
                                        null, // deviceclass
                                        0); // don't need this flag
            // Returns true whenever a line handle is open. The results of the equipment-state and
            // register calls do not affect the return value.
            return true;
        }

        /// <summary>
        /// Switch the internal phone off
        /// </summary>
        /// <returns>True if no error</returns>
        public bool SwitchOff()
        {
            // set the phone to off
            if (NativeMethods.lineSetEquipmentState(this.hLine, NativeMethods.PRIV.LINEEQUIPSTATE_MINIMUM) < 0)
            {
                return false;
            }

            // Dispose closes and zeroes both TAPI handles. After a successful switch off, SwitchOn
            // on this object returns false, so a new PhoneRadio is needed to power the radio up
            // again. If setting the minimum state fails, the handles stay open.
            this.Dispose();
            return true;
        }

        #region IDisposable Members
        /// <summary>
        /// Disposes of the PhoneRadio object
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            // The handles are already closed, so the finalizer is no longer needed.
            GC.SuppressFinalize(this);
        }
        #endregion

        /// <summary>
        /// Disposes of the PhoneRadio object
        /// </summary>
        /// <param name="disposing">True if Dispose was called directly, false if from finalizer.</param>
        protected virtual void Dispose(bool disposing)
        {
            // The disposed flag makes repeat calls do nothing, so an explicit Dispose followed by
            // the finalizer closes the handles only once.
            if (!this.disposed)
            {
                NativeMethods.lineClose(this.hLine);
                this.hLine = IntPtr.Zero;

                // Shuts down the TAPI application handle after its line is closed, the reverse of
                // the order they were opened in.
                NativeMethods.lineShutdown(this.handleLineApp);
                this.handleLineApp = IntPtr.Zero;
                this.disposed = true;
            }
        }

        /// <summary>
        /// Puts the error class in bits 8 to 15 and the code in bits 0 to 7. For example, class 1
        /// (password) with code 37 gives (1 &lt;&lt; 8) | 37 = 0x125. A code of 256 or more would
        /// spill into the class bits, and a class of 256 or more would reach the facility bits of
        /// MAKE_HRESULT.
        /// </summary>
        public static uint MAKE_SIMERROR(uint errclass, uint code)
        {
           return (uint)((errclass << 8) | code);
        }

        /// <summary>
        /// Recovers the class from bits 8 to 15. It works on a bare SIM error or on a full HRESULT,
        /// because the mask drops the facility and severity bits. For example, 0x88000125 &gt;&gt;
        /// 8 is 0x880001, and masking with 0xff leaves class 1.
        /// </summary>
        public static uint SIMERRORCLASS(uint simError)
        {
            return (uint)(simError >> 8) & 0xff;
        }

        /// <summary>
        /// Builds a Windows HRESULT with the severity in bit 31, the facility in bits 16 and up,
        /// and the code in the low bits. For example, severity 1, facility 0x0800 and code 0x125
        /// give 0x88000125. Because 1 &lt;&lt; 31 sets the sign bit of an int, every SIM error
        /// built here is negative.
        /// </summary>
        public static int MAKE_HRESULT(int sev, int fac, int code)
        {
           return (int)((sev<<31) | (fac<<16) | code);
        }

        /// <summary>
        /// These are methods rather than constants because MAKE_HRESULT is computed at run time.
        /// Each one returns the negative int that the cellcore functions return for that condition,
        /// so it can be compared directly against their result.
        /// </summary>
        public static int SIM_E_SIMFAILURE() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_SIM, 1)); }
        public static int SIM_E_SIMBUSY() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_SIM, 2)); }
        public static int SIM_E_SIMWRONG() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_SIM, 3)); }
        public static int SIM_E_NOSIMMSGSTORAGE() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_SIM, 4)); }
        public static int SIM_E_SIMTOOLKITBUSY() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_SIM, 5)); }
        public static int SIM_E_SIMDOWNLOADERROR() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_SIM, 6)); }
        public static int SIM_E_SIMNOTINSERTED() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_SIM, 7)); }
        public static int SIM_E_PHSIMPINREQUIRED() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_PASSWORD, 32)); }
        public static int SIM_E_PHFSIMPINREQUIRED() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_PASSWORD, 33)); }
        public static int SIM_E_PHFSIMPUKREQUIRED() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_PASSWORD, 34)); }
        public static int SIM_E_SIMPINREQUIRED() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_PASSWORD, 35)); }
        public static int SIM_E_SIMPUKREQUIRED() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_PASSWORD, 36)); }
        public static int SIM_E_INCORRECTPASSWORD() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_PASSWORD, 37)); }
        public static int SIM_E_SIMPIN2REQUIRED() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_PASSWORD, 38)); }
        public static int SIM_E_SIMPUK2REQUIRED() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_PASSWORD, 39)); }
        public static int SIM_E_NOTREADY() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_NONE, 96)); }
        public static int SIM_E_SECURITYFAILURE() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_NONE, 97)); }
        public static int SIM_E_BUFFERTOOSMALL() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_NONE, 98)); }
        public static int SIM_E_NOSIM() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_NONE, 100)); }
        public static int SIM_E_NETWORKERROR() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_NONE, 101)); }
        public static int SIM_E_MOBILEERROR() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_NONE, 102)); }
        public static int SIM_E_UNSUPPORTED() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_NONE, 103)); }
        public static int SIM_E_BADPARAM() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_NONE, 104)); }
        public static int SIM_E_UNDETERMINED() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_NONE, 105)); }
        public static int SIM_E_RADIONOTPRESENT() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_NONE, 106)); }
        public static int SIM_E_RADIOOFF() { return MAKE_HRESULT(SEVERITY_ERROR, FACILITY_SIM, (int)MAKE_SIMERROR(SIM_ERRORCLASS_NONE, 107)); }

        /// <summary>
        /// These are plain ordinals starting at SIM_E_SUCCESS = 0, not the HRESULT values of the
        /// matching SIM_E_ methods. A native result must be mapped through the comparisons in
        /// SendSIMPin or SendSIMPUK, never cast.
        /// </summary>
        public enum SIMStatus
        {
            SIM_E_SUCCESS,
            SIM_E_SIMFAILURE,
            SIM_E_SIMBUSY,
            SIM_E_SIMWRONG,
            SIM_E_SIMPINREQUIRED,
            SIM_E_SIMPUKREQUIRED,
            SIM_E_INCORRECTPASSWORD,
            SIM_E_NOTREADY,
            SIM_E_UNKNOWN
        };

        public static PhoneRadio.SIMStatus SendSIMPin(string password)
        {
            PhoneRadio.SIMStatus retValue = PhoneRadio.SIMStatus.SIM_E_UNKNOWN;

            int res = 0;
            int hSim = 0;

            // send the PIN
            res = PhoneRadio.SimInitialize(
                                            0, // No flags
                                            0, // No callback
                                            0, // No parameter
                                            ref hSim);

            if (res != S_OK)
            {
                return retValue;
            }
            else
            {
                // Passing the password twice keeps the current PIN, because a new PIN only applies
                // when a PUK is supplied. Results other than the seven listed codes come back as
                // SIM_E_UNKNOWN.
                res = PhoneRadio.SimUnlockPhone(hSim, password, password);
                if (res == S_OK)
                {
                    retValue = PhoneRadio.SIMStatus.SIM_E_SUCCESS;
                }
                else
                {
                    if (res == PhoneRadio.SIM_E_SIMFAILURE())
                    {
                        retValue = PhoneRadio.SIMStatus.SIM_E_SIMFAILURE;
                    }
                    else if (res == PhoneRadio.SIM_E_SIMBUSY())
                    {
                        retValue = PhoneRadio.SIMStatus.SIM_E_SIMBUSY;
                    }
                    else if (res == PhoneRadio.SIM_E_SIMWRONG())
                    {
                        retValue = PhoneRadio.SIMStatus.SIM_E_SIMWRONG;
                    }
                    else if (res == PhoneRadio.SIM_E_SIMPINREQUIRED())
                    {
                        retValue = PhoneRadio.SIMStatus.SIM_E_SIMPINREQUIRED;
                    }
                    else if (res == PhoneRadio.SIM_E_SIMPUKREQUIRED())
                    {
                        retValue = PhoneRadio.SIMStatus.SIM_E_SIMPUKREQUIRED;
                    }
                    else if (res == PhoneRadio.SIM_E_INCORRECTPASSWORD())
                    {
                        retValue = PhoneRadio.SIMStatus.SIM_E_INCORRECTPASSWORD;
                    }
                    else if (res == PhoneRadio.SIM_E_NOTREADY())
                    {
                        retValue = PhoneRadio.SIMStatus.SIM_E_NOTREADY;
                    }
                }

                // The SIM handle is released on every path that got one, before any status is
                // returned.
                SimDeinitialize(hSim);

                return retValue;
            }
        } 

        public static PhoneRadio.SIMStatus SendSIMPUK(string puk, string newPassword)
        {
            int res = 0;
            PhoneRadio.SIMStatus retValue = PhoneRadio.SIMStatus.SIM_E_UNKNOWN;

            int hSim = 0;

            // send the PUK
            res = PhoneRadio.SimInitialize(
                                            0, // No flags
                                            0, // No callback
                                            0, // No parameter
                                            ref hSim);

            // 0 is success!
            if (res != S_OK)
            {
                return retValue;
            }
            else
            {
                // On success the SIM takes newPassword as its PIN. Results other than the seven
                // listed codes come back as SIM_E_UNKNOWN.
                res = PhoneRadio.SimUnlockPhone(hSim, puk, newPassword);
                if (res == S_OK)
                {
                    retValue = PhoneRadio.SIMStatus.SIM_E_SUCCESS;
                }
                else
                {
                    if (res == PhoneRadio.SIM_E_SIMFAILURE())
                    {
                        retValue = PhoneRadio.SIMStatus.SIM_E_SIMFAILURE;
                    }
                    else if (res == PhoneRadio.SIM_E_SIMBUSY())
                    {
                        retValue = PhoneRadio.SIMStatus.SIM_E_SIMBUSY;
                    }
                    else if (res == PhoneRadio.SIM_E_SIMWRONG())
                    {
                        retValue = PhoneRadio.SIMStatus.SIM_E_SIMWRONG;
                    }
                    else if (res == PhoneRadio.SIM_E_SIMPINREQUIRED())
                    {
                        retValue = PhoneRadio.SIMStatus.SIM_E_SIMPINREQUIRED;
                    }
                    else if (res == PhoneRadio.SIM_E_SIMPUKREQUIRED())
                    {
                        retValue = PhoneRadio.SIMStatus.SIM_E_SIMPUKREQUIRED;
                    }
                    else if (res == PhoneRadio.SIM_E_INCORRECTPASSWORD())
                    {
                        retValue = PhoneRadio.SIMStatus.SIM_E_INCORRECTPASSWORD;
                    }
                    else if (res == PhoneRadio.SIM_E_NOTREADY())
                    {
                        retValue = PhoneRadio.SIMStatus.SIM_E_NOTREADY;
                    }
                }

                SimDeinitialize(hSim);

                return retValue;
            }
        }

        /// <summary>
        /// Opens and closes its own SIM handle on every call, so it needs no PhoneRadio instance.
        /// The result is one of the SIM_LOCKEDSTATE values. It is 0 when SimInitialize or the query
        /// fails, so a failure cannot be told apart from SIM_LOCKEDSTATE_UNKNOWN.
        /// </summary>
        public static int GetSimStatus()
        {
            int retValue = 0;

            int hSim = 0;

            int res = PhoneRadio.SimInitialize(
                                                0, // No flags
                                                0, // No callback
                                                0, // No parameter
                                                ref hSim);
            if (res != S_OK)
            {
                // SimInitialize failed, so there is no handle to release.
                return 0;
            }

            uint lpdwLockedState;
            res = PhoneRadio.SimGetPhoneLockedState(hSim, out lpdwLockedState);
            if (res == S_OK)
            {
                retValue = (int)lpdwLockedState;
            }
            else
            {
                retValue = 0;
            }

            SimDeinitialize(hSim);

            return retValue;
        }
    }
}
