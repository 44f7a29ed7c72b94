// Stand-in for Brimeto.LandSurvey.Licensing, the survey platform's device licensing: this machine
// is not a Brimeto tablet; its device serial number is the machine's id (/etc/machine-id), none
// without one.
using System;

namespace Brimeto.LandSurvey
{
    public static class Licensing
    {
        public class LicensingException : Exception
        {
            public LicensingException(string message)
                : base(message)
            {
            }
        }

        public static string GetSerialNumber()
        {
            if (!System.IO.File.Exists("/etc/machine-id"))
                throw new LicensingException("This machine has no device serial number.");
            return System.IO.File.ReadAllText("/etc/machine-id").Trim().ToUpperInvariant();
        }

        public static bool IsBrimetoTablet(out int tabletType)
        {
            tabletType = 0;
            return false;
        }
    }
}
