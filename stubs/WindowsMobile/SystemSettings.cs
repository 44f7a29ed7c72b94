// Stand-in for Microsoft.WindowsCE.Forms.SystemSettings (.NET Compact Framework): the platform
// and the screen orientation of a Windows CE device. This machine is not one: it answers as a
// generic CE platform and keeps the orientation in memory.
namespace Microsoft.WindowsCE.Forms
{
    public enum WinCEPlatform
    {
        WinCEGeneric,
        PocketPC,
        Smartphone
    }

    public enum ScreenOrientation
    {
        Angle0,
        Angle90,
        Angle180,
        Angle270
    }

    public static class SystemSettings
    {
        private static ScreenOrientation s_orientation = ScreenOrientation.Angle0;

        public static WinCEPlatform Platform
        {
            get { return WinCEPlatform.WinCEGeneric; }
        }

        public static ScreenOrientation ScreenOrientation
        {
            get { return s_orientation; }
            set { s_orientation = value; }
        }
    }
}
