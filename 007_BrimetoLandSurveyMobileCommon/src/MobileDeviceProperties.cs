namespace Brimeto.LandSurveyMobile.Common
{
  using System;
  using System.Runtime.InteropServices;
  using System.Text;
  using System.Windows.Forms;
  using Microsoft.Win32;
  using PreEmptive.Dotfuscator.ObfuscationAttributes;
  using Brimeto.LandSurvey;

  /// <summary>
  /// Provides information about the mobile space device.
  /// </summary>
  public class MobileDeviceProperties
  {
    const int FILE_DEVICE_HAL = 0x00000101;
    const int METHOD_BUFFERED = 0;
    const int FILE_ANY_ACCESS = 0x00000000;

    [DllImport("Coredll.dll")]
    public static extern bool ImmDisableIME(uint idThread);
    
    [DllImport("awclib.dll", EntryPoint="GetModelNumber", SetLastError=true)] 
    static extern int GetModelNumberAwc();  
  
    [DllImport("coredll.dll", SetLastError=true)]
    internal static extern int KernelIoControl(
      int dwIoControlCode,
      [In] byte[] lpInBuffer,
      int nInBufferSize,
      [Out] byte[] lpOutBuffer,
      int nOutBufferSize,
      out int lpBytesReturned
    );


    /// <summary>
    /// Excluded from renaming so enum names survive in logs and reflection.
    /// </summary>
    [ObfuscationAttribute(Exclude=true)]
    public enum TCUBase
    {
      Unknown = -1,
      DesktopHolder = 0,
      SSeriesInstrument = 1,
      AdvancedHolder = 2
    }

    // Version of pda operating system.
    public static string SystemVersion
    {
      get
      {
        string version = string.Empty;
        try
        {
          // try to get System Version from registry
          version = Registry.GetValue(@"HKEY_LOCAL_MACHINE\" + VersionRegistry.VersionSpecific_BrimetoMobileKey() + @"\Package", "SystemVersion", string.Empty) as string;
        }
        catch (Exception) // library missing
        {}
        // Null or empty registry values, and a missing library, all report "0.0.0".
        if (string.IsNullOrEmpty(version))
          return "0.0.0";
        else
          return version;
      }
    }

    private static string serialNumber = null;

    public static string SerialNumber
    {
      get
      {
        // Cached after the first read; a licensing failure caches an empty string, so it is not
        // retried.
        if (serialNumber != null)
          return serialNumber;
        try
        {
          serialNumber = Licensing.GetSerialNumber();
        }
        catch (Licensing.LicensingException le)
        {
          LoggingClient.Log(Severity.Error, le.Message);
          serialNumber = string.Empty;
        }
        return serialNumber;
      }
    }

    private static int deviceModelNumber = -1;
    private static DeviceModel deviceModel = DeviceModel.Undetermined;
    private static ScreenSize screenSize = ScreenSize.NotSet;

    public static ScreenSize ScreenSize
    {
      get
      {
        // Until a size is set explicitly, the value is derived from the model on each read and is
        // not stored.
        if (screenSize == ScreenSize.NotSet)
        {
          switch (DeviceModel)
          {
            case DeviceModel.YumaTablet:
            case DeviceModel.Tablet71G:
            case DeviceModel.Desktop:
              return ScreenSize._1024x600;
            case DeviceModel.TSC3:
            return ScreenSize._640x480;
            case DeviceModel.Slate41G:
            return ScreenSize._480x800;
            default:
              return ScreenSize._320x240;
          }
        }
        return screenSize;
      }
      set{screenSize = value;}
    }

    /// <summary>
    /// Returns DeviceModel enumeration of the device that the program is running on.
    /// </summary>
    public static DeviceModel DeviceModel
    {
      get
      {
        // Detection runs once; the result, including fallbacks, is cached for the process
        // lifetime.
        if (deviceModel == DeviceModel.Undetermined )
        {
          try
          {
            deviceModelNumber = GetModelNumber();
            switch (deviceModelNumber)
            {
              case 4: deviceModel = DeviceModel.Recon; break;
              case 5: deviceModel = DeviceModel.TCU; break;
              case 13: deviceModel = DeviceModel.TCU3; break;
              case 6: deviceModel = DeviceModel.TSC2; break;
              case 8: deviceModel = DeviceModel.Nomad; break;
              case 9: deviceModel = DeviceModel.M3; break;
              case 11:
                deviceModel = DeviceModel.TSC3;
                {  // Disable Chinese Pinyin.
                  // http://msdn.microsoft.com/en-us/library/aa912044.aspx
                  uint ptable = 0;
                  bool ret = ImmDisableIME(ptable);
                }
                break;
              case 12: deviceModel = DeviceModel.S3CU; break;
              case 14: deviceModel = DeviceModel.Slate41G; break;
              case 103:
                deviceModel = DeviceModel.GeoExplorer;
                // The IME is left enabled for Asian languages that need it for text entry.
                if ((LanguageSetting.Language != "Chinese (Simplified)") &&
                    (LanguageSetting.Language != "Chinese (Traditional)") &&
                    (LanguageSetting.Language != "Japanese") &&
                    (LanguageSetting.Language != "Korean"))
                { // Disable Chinese Pinyin.
                  // http://msdn.microsoft.com/en-us/library/aa912044.aspx
                  uint ptable = 0;
                  bool ret = ImmDisableIME(ptable);
                }
                break;
              default: deviceModel = DeviceModel.Other; break;
            }
          }
          catch (System.MissingMethodException)
          {
            // MissingMethodException means the native entry point exists but failed, which is
            // treated as the emulator.
            deviceModel = DeviceModel.MobileEmulator;
          }
          catch (System.DllNotFoundException) // Desktop mode
          {
            int tabletType;
            if (Licensing.IsBrimetoTablet(out tabletType))
            {
              switch (tabletType)
              {
                case 1 : deviceModel = DeviceModel.YumaTablet;
                  break;
                default: deviceModel = DeviceModel.Tablet71G;
                  break;
              }
            }
            else
              deviceModel = DeviceModel.Desktop;
          }
        }
        return deviceModel;
      }
    }

    /// <summary>
    /// The device is Windows CE (handheld)
    /// </summary>
    public static bool IsCEDevice
    {
      get
      {
        switch(DeviceModel)
        {
          case DeviceModel.YumaTablet:
          case DeviceModel.Tablet71G:
          case DeviceModel.Desktop:
            return false;
          default:
            return true;
        }
      }
    }
    /// <summary>
    /// The device is a tablet PC
    /// </summary>
    public static bool IsTabletDevice
    {
      get
      {
        return (DeviceModel == DeviceModel.YumaTablet) || (DeviceModel == DeviceModel.Tablet71G);
      }
    }

    /// <summary>
    /// The device requires a SIP button.
    /// </summary>
    public static bool RequiresSip
    {
      get
      {
        switch(DeviceModel)
        {
          case DeviceModel.Nomad:
          case DeviceModel.GeoExplorer:
          case DeviceModel.Slate41G:
            return true;
          default:
            return false;
        }
      }
    }
    /// <summary>
    /// The device requires a start menu.
    /// </summary>
    public static bool RequiresStartMenu
    {
      get
      {
        switch (DeviceModel)
        {
          case DeviceModel.GeoExplorer:
          case DeviceModel.YumaTablet:
          case DeviceModel.Tablet71G:
            return true;
          default:
            return false;
        }
      }
    }
    /// <summary>
    /// The device supports internet connections.
    /// </summary>
    public static bool InternetCapable
    {
      get
      {
        switch (DeviceModel)
        {
          case DeviceModel.S3CU:
            return false;
          default:
            return true;
        }
      }
    }

    /// <summary>
    /// The device is a Brimeto TCU.
    /// </summary>
    public static bool IsTCUModel
    {
      get
      {
        // Reads the cached field, not the property, so it is false until DeviceModel has been read
        // once.
        return (deviceModel == DeviceModel.TCU) || (deviceModel == DeviceModel.TCU3) || (deviceModel == DeviceModel.S3CU) || (deviceModel == DeviceModel.M3);
      }
    }
       
    /// <summary>
    /// On desktop size, we use a different dynamic icon layout
    /// </summary>
    ///
    public static bool OnDesktopSizedScreen
    {
      get { return ((Screen.PrimaryScreen.Bounds.Width > 850) || (Screen.PrimaryScreen.Bounds.Height > 500)); }
    }

    public static TCUBase GetTCUBase()
    {
      // Also uses the cached field; call DeviceModel first or S3CU is not recognised.
      if (deviceModel == DeviceModel.S3CU)
        return TCUBase.SSeriesInstrument;
      else
      {
        TCUBase tcuBase = TCUBase.Unknown;
        int iBase = -1;

        if (IsTCUModel)
        {
          string regPath = @"HKEY_CURRENT_USER\ControlPanel\AWC\Platform";
          if (deviceModel == DeviceModel.TCU3)
            regPath = @"HKEY_CURRENT_USER\ControlPanel\Platform";
          try
          {
            object base_ = Registry.GetValue(regPath, "Base", string.Empty);
            if (base_ != null)
              iBase = (int)base_;
            tcuBase = (TCUBase)iBase;
          }
          catch (InvalidCastException)
          {}
          LoggingClient.Log(Severity.Information, string.Format("{0} base: {1}({2})", deviceModel.ToString(), tcuBase.ToString(), iBase));
        }

        return tcuBase;
      }
    }

    private static int GetModelNumber()
    {
      try
      {
        return GetModelNumberAwc();
      }
      catch (MissingMethodException)
      {
        // On a Juno SC (and maybe others), the API in awclib fails and throws a System.MissingMethodException
        // because of a missing GetModelNumber.  Prior to release 3.0, we can't modify awclib because it's a
        // thirdparty library (and hence we can't field-upgrade it), so we'll go directly to the hardware to
        // retreive the model number, which is really all that awclib was doing anyway.
        byte[] outbuf = new byte[200];
        int byteCount = 0;
        bool ret;
        // Builds the HAL control code; with function 2064 this is (0x101 << 16) + (2064 << 2) =
        // 0x01012040.
        int command = ctlCode(FILE_DEVICE_HAL, 2064, METHOD_BUFFERED, FILE_ANY_ACCESS);

        ret = ( 1 == MobileDeviceProperties.KernelIoControl(command, null, 0, outbuf, outbuf.Length, out byteCount) );
        if (ret)
        {
          // The hardware returns UTF-16 text, so the byte count is decoded as Unicode.
          string modelCodeString = Encoding.Unicode.GetString(outbuf, 0, byteCount);
          if (modelCodeString.StartsWith("89100-80") || modelCodeString.StartsWith("89100-86") || modelCodeString.StartsWith("89100-88"))
          { // This will be a GeoExplorer 6000
            return 103;
          }
        }

        // Rethrows the original MissingMethodException, which the caller maps to the emulator.
        throw;  // If we can't determine model from awclib or direct from hardware, pass the exception back to the caller
      }
    }

    private static int ctlCode(int DevType, int Function, int Method, int Access)
    {
      // Packs device type, access, function and method into their fixed bit positions of an IOCTL
      // code.
      return (DevType << 16) + (Access << 14) + (Function << 2) + Method;
    }
  }
}
