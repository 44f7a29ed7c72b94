/*
 * Builds an XML string of supported file versions from the per-application values under a "File
 * compatibility" registry subkey of the local machine. Each value's data is a semicolon-separated
 * list of "wildcard=version" specs. Each wildcard becomes a regular expression anchored at both
 * ends and is written as one element named after the application.
 */
using System;
using System.Linq;
using System.Text;
using Microsoft.Win32;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// file compatibility control for LMT apps
    /// </summary>
    public class ApplicationFileCompatibility
    {
        public static string Xml
        {
            get
            {
                StringBuilder sb = new StringBuilder("<SupportedVersions>", 150);
                char[] semicolonSeparator = { ';' };
                char[] equalSeparator = { '=' };
                // When the subkey is absent, settings is null and the result is just the empty
                // root element "<SupportedVersions></SupportedVersions>".
                using (RegistryKey settings = Registry.LocalMachine.OpenSubKey(VersionRegistry.VersionSpecific_BrimetoMobileKey() + @"\File compatibility"))
                {
                    if (settings != null)
                    {
                        string[] appKeys = settings.GetValueNames();
                        foreach (string appName in appKeys)
                        {
                            string entry = (string)settings.GetValue(appName, "");
                            string[] filespecs = entry.Split(semicolonSeparator);
                            foreach (string spec in filespecs)
                            {
                                string[] file_versionNo = spec.Split(equalSeparator);
                                // Specs without exactly one '=' (including the lone empty string
                                // that an empty value splits into) are skipped.
                                if (file_versionNo.Length == 2)
                                {
                                    StringBuilder filespec = new StringBuilder(file_versionNo[0].Length * 2);
                                    foreach (char c in file_versionNo[0])
                                    {
                                        // '*' and '?' are not escaped here so that the two Replace
                                        // calls below can still find them.
                                        if ("^$()<>[{|+.".Contains(c))
                                        {
                                            filespec.Append('\\');
                                        }
                                        filespec.Append(c);
                                    }
                                    // Escaping runs first so the dots introduced here are not
                                    // escaped; for example "*.job=2" becomes "*\.job" and then
                                    // ".*\.job", written as files="^.*\.job$" version="2".
                                    filespec.Replace("*", ".*");
                                    filespec.Replace('?', '.');
                                    // to match a whole line:
                                    sb.AppendFormat("<{0} files=\"^{1}$\" version=\"{2}\" />", appName, filespec, file_versionNo[1]);
                                }
                            }
                        }
                        settings.Close();
                    }
                }
                sb.Append("</SupportedVersions>");
                return sb.ToString();
            }
        }
    }
}
