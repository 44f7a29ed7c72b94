namespace Brimeto.LandSurveyMobile.Common
{
  using System;
  using System.IO;
  using Microsoft.Win32;
  using Brimeto.Framework.Common;

  public class GeneralSurveyPaths
  {
    public static string GeneralSurveyDataDirectory
    {
      get
      {
        // Plain concatenation relies on the root ending in a backslash, as the default does; an
        // empty user yields the root itself.
        return BrimetoAccessRootFolder + BrimetoAccessUser;
      }
    }

    public static string SystemFilesDirectory
    {
      get
      {
        return System.IO.Path.Combine(BrimetoAccessRootFolder, @"System files\");
      }
    }

    public static string UpgradedFromBrimetoSurveyControllerDefaultUserDirectory
    {
      get
      {
        return System.IO.Path.Combine(BrimetoAccessRootFolder, @"UpgradedFromBrimetoSurveyController");
      }
    }

    public static string BaseLocalePath()
    {
      // Check where is the helpfile
      // Check if theres a new correct location defined
      string resourcePath = (string)(Registry.GetValue(@"HKEY_LOCAL_MACHINE\" + VersionRegistry.VersionSpecific_BrimetoGeneralSurveyKey(), "Locale Folder", ""));
      if (string.IsNullOrEmpty(resourcePath))
      { // If the installation is "new", still use "languages" (lowercase) since storage card might be case sensitive
        resourcePath = @"Languages";
      }

      return Path.Combine(CoreExeProgramDirectory, resourcePath);
    }

    /// <summary>
    /// Validate if specified help file (chm) and locale (trl) exists.
    /// If not select English.
    /// </summary>
    public static string LocalePath(string layer, string filename)
    {
      string basePath = BaseLocalePath();

      string language = LanguageSetting.Language;  // for example "Portugese"
      if (string.IsNullOrEmpty(layer))
        layer = BrandingConfig.DefaultHelpLayer;

      // Throws for language names shorter than three characters.
      string languageAbbreviation = language.Substring(0, 3);
      if (language.StartsWith("Chinese"))
      {
        if (language.Contains("Simplified"))
          languageAbbreviation = "SCh";
        else
          languageAbbreviation = "TCh";
      }

      // For example "Portugese" with layer "GS" and file ".chm" gives "Portugese\Por_GS.chm".
      String localePath = Path.Combine(basePath, language + "\\" + languageAbbreviation + "_" + layer + filename);

      if (File.Exists(localePath))
        return localePath;
      else
      {
        if (language != "English")  // Check if resource exist in english
        {
          // Try with English
          string englPath = Path.Combine(basePath, "English\\Eng_" + layer + filename);
          if (File.Exists(englPath))
            return englPath;
        }
      }

      // Null means neither the chosen language nor English has the file.
      return null;
    }

    public static string CoreExeProgramDirectory
    {
      get
      {
        string filePath;
        try
        {
          filePath = (string)(Registry.GetValue(@"HKEY_LOCAL_MACHINE\" + VersionRegistry.VersionSpecific_BrimetoGeneralSurveyKey(), "Application Folder", ""));
        }
        catch
        {
          filePath = "";
        }

        if (string.IsNullOrEmpty(filePath))
        {
          // Falls back to the Program Files folder, with a trailing backslash so later joins work.
          filePath = NativeMethods.SHGetSpecialFolderPath(NativeMethods.FolderID.CSIDL_PROGRAM_FILES);
          filePath += "\\General Survey\\";
        }

        return filePath;
      }
    }

    public static string CoreExeProgramPath
    {
      get { return System.IO.Path.Combine(CoreExeProgramDirectory, "survey.exe"); }
    }

    /// <summary>
    /// Moves data only when a user is set, that user has no folder yet, and upgraded data exists.
    /// </summary>
    public static void CheckForAndRenameUpgradedSurveyControllerBrimetoData()
    {
      // if there is no Brimeto Access data and there is some upgraded Survey Controller data then rename the upgraded data directory
      // ie the upgrade to Brimeto Access 2011 does not copy files until TA is run
      if (!string.IsNullOrEmpty(BrimetoAccessUser))  // there is a default TA user
        if (!Directory.Exists(GeneralSurveyDataDirectory))
          // there is not any TA data for this user
          if (Directory.Exists(UpgradedFromBrimetoSurveyControllerDefaultUserDirectory))
          {
            // there is some upgraded data
            Directory.Move(UpgradedFromBrimetoSurveyControllerDefaultUserDirectory, GeneralSurveyDataDirectory);
          }
    }

    public static void SetGeneralSurveyDataDirectory(string userName)
    {
      RegistryKey key;
      // CE needs to write to local machine as apps run in separate contexts
      if (MobileDeviceProperties.IsCEDevice)
      {
        key = Registry.LocalMachine.CreateSubKey(VersionRegistry.VersionSpecific_BrimetoAccessKey());
        if (key != null)
        {
          key.SetValue("User", userName, RegistryValueKind.String);
          key.Close();
        }
      }
      else
      {
        // On desktop use HKEY_CURRENT_USER for locality of use - Local Machine not need and needs admin rights
        key = Registry.CurrentUser.CreateSubKey(VersionRegistry.VersionSpecific_BrimetoAccessKey());
        if (key != null)
        {
          key.SetValue("User", userName, RegistryValueKind.String);
          key.Close();
        }

      }

      // if there is no Brimeto Access data and there is some upgraded Survey Controller data then rename the upgraded data directory
      // ie the upgrade to Brimeto Access 2011 does not copy files until TA is run
      CheckForAndRenameUpgradedSurveyControllerBrimetoData();
    }

    public static string BrimetoAccessRootFolder
    {
      get
      {
        // This must not be localised.  It is an existing indentifier already in the field on many devices.
        string defaultRoot = @"\Brimeto Data\";
        try
        {
          string TargetFolder = Registry.GetValue(@"HKEY_LOCAL_MACHINE\" + VersionRegistry.VersionSpecific_BrimetoAccessKey(), "Root Folder", "") as string;
          if (string.IsNullOrEmpty(TargetFolder))
          {
            TargetFolder = defaultRoot;
            // Writes the default back so later reads and other processes agree; a failed write
            // falls through to the default.
            Registry.SetValue(@"HKEY_LOCAL_MACHINE\" + VersionRegistry.VersionSpecific_BrimetoAccessKey(), "Root Folder", defaultRoot);
          }
          return TargetFolder;
        }
        catch
        {}
        return defaultRoot;
      }
    }

    public static string BrimetoAccessUser
    {
      get
      {
        string user;
        try
        {
          if (MobileDeviceProperties.IsCEDevice)
            user = (string)(Registry.GetValue(@"HKEY_LOCAL_MACHINE\" + VersionRegistry.VersionSpecific_BrimetoAccessKey(), "User", ""));
          else
            user = (string)(Registry.GetValue(@"HKEY_CURRENT_USER\" + VersionRegistry.VersionSpecific_BrimetoAccessKey(), "User", ""));
        }
        catch
        {
          user = string.Empty;
        }
        // Normalises a null registry value to empty so callers never see null.
        if (string.IsNullOrEmpty(user))
        {
          user = string.Empty;
        }
        return user;
      }
    }
  }
}
