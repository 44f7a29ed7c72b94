/*
 * Derives a per-device string on Windows CE. It asks the native GetDeviceUniqueID for a 20-byte
 * value salted with an application name, then folds each byte into an uppercase letter, so the
 * result is 20 characters from A to Z.
 */
using System.Text;
using System.Runtime.InteropServices;

namespace Obraria.Licensing
{
    public class DeviceId
    {
        [DllImport("coredll.dll", EntryPoint = "GetDeviceUniqueID")]
        private static extern int GetDeviceUniqueID(
    [In, Out] byte[] appdata,
    int cbApplictionData,
    int dwDeviceIDVersion,
    [In, Out] byte[] deviceIDOuput,
    out uint pcbDeviceIDOutput);

        public static string GetDeviceID(string AppName)
        {
            // The salt is the UTF-16 bytes of AppName, so different names give different IDs on
            // the same device.
            byte[] appdata = System.Text.Encoding.Unicode.GetBytes(AppName);
            int cbApplictionData = appdata.Length;
            byte[] deviceOutput = new byte[20];
            uint pcbDeviceIDOutput = 20;
            GetDeviceUniqueID(appdata, cbApplictionData, 1, deviceOutput, out pcbDeviceIDOutput);

            byte[] newDeviceOutput = new byte[20];
            int index = 0;

            foreach (byte b in deviceOutput)
            {
                // b % 26 gives 0 to 25 and adding 65 lands on ASCII 'A' to 'Z'; for example, byte
                // 200 gives 200 % 26 = 18 and 18 + 65 = 83, which is 'S'.
                newDeviceOutput[index++] = (byte)(((int)b % 26) + 65);
            }

            ASCIIEncoding enc = new ASCIIEncoding();
            return enc.GetString(newDeviceOutput, 0, newDeviceOutput.Length);            
        }

        public static string GetDeviceID()
        {
            return GetDeviceID("Obraria Licensing");        
        }
    }
}
