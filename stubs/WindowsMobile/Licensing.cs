// Stand-in for Brimeto.LandSurvey.Licensing, the survey platform's device licensing: this machine
// is not a Brimeto tablet and has no device serial number.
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
            throw new LicensingException("This machine has no device serial number.");
        }

        public static bool IsBrimetoTablet(out int tabletType)
        {
            tabletType = 0;
            return false;
        }
    }
}
