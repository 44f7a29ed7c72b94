using System.Windows.Forms;
using System.IO;
using System;

namespace Brimeto.LandSurveyMobile.Common
{
    public static class Wildcard
    {
        // Match pattern against directory path by splitting into components and comparing individually
        public static bool PathMatch(string pattern, string path)
        {
            string[] p = pattern.Split(DirectorySeparatorChars);
            string[] s = path.Split(DirectorySeparatorChars);
            int j = 0;
            foreach (string i in p)
            {
                if (j >= s.Length)
                {
                    if (i != "")
                    {
                        return false;
                    }
                    continue;
                }

                if (!Match(i, s[j++]))
                {
                    return false;
                }
            }
            while (j < s.Length)
            {
                if (s[j++] != "")
                {
                    return false;
                }
            }

            return true;
        }

        // Wildcard comparison function, pattern is the match string with a '*' for any number of characters, '?' for a single character
        public static bool Match(string pattern, string str)
        {
            // compare without case
            string p = pattern.ToLower();
            string s = str.ToLower();

            int pi = 0;
            int si = 0;
            // skip forward until hit a wildcard, or failure
            while (true)
            {
                if (pi == p.Length && si == s.Length)
                    return true; // straight compare and match
                else if (pi >= p.Length)
                    return false; // nothing left to try
                else if (si >= s.Length || p[pi] == '*')
                    break; // end of str, or hit '*', can handle this below
                else if (p[pi] != s[si] && p[pi] != '?')
                    return false; // no compare failure, no wildcard
                else
                {
                    // matched one character
                    si++;
                    pi++;
                }
            }

            int closurePatternIndex = 0;
            int closureStringIndex = 0;
            while (si < s.Length)
            {
                if (pi < p.Length && p[pi] == '*')
                {// closure, anything matches '*', '*' may match nothing
                    pi++;
                    if (pi >= p.Length)
                        return true; // at end, there's a wildcard, and there's nothing left to compare
                    closurePatternIndex = pi;
                    closureStringIndex = si + 1;
                }
                else if (pi < p.Length && (p[pi] == s[si] || p[pi] == '?'))
                {
                    pi++;
                    si++;
                }
                else
                {
                    // mismatch
                    pi = closurePatternIndex;
                    si = closureStringIndex++;
                }
            }
            // string hit its end, consume closure symbols
            while (pi < p.Length && p[pi] == '*')
                pi++;
            return (pi >= p.Length);
        }

        public static readonly string DirectorySeparator = new string(Path.DirectorySeparatorChar, 1);
        public static readonly string AltDirectorySeparator = new string(Path.AltDirectorySeparatorChar, 1);
        public static readonly char[] DirectorySeparatorChars = new char[] { Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar };

        public static int SubdirectoryOfLength(string subDir, string parentDir)
        {
            int len = parentDir.Length;

            if (!subDir.EndsWith("\\"))
                subDir += "\\";

            if (!parentDir.EndsWith("\\"))
                parentDir += "\\";

            if (subDir.StartsWith(parentDir, StringComparison.OrdinalIgnoreCase))
                return len;
            else
                return 0;
        }

        public static bool IsSubdirectoryOf(string subDir, string parentDir)
        {
            return (SubdirectoryOfLength(subDir, parentDir) == parentDir.Length);
        }

        public static string RemoveTrailingDirectorySeparators(string name)
        {
            if (name.EndsWith(DirectorySeparator) || name.EndsWith(AltDirectorySeparator))
                return name.TrimEnd(DirectorySeparatorChars);
            else
                return name;
        }
    }
}
