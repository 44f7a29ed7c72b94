/*
 * Caches compiled case-insensitive, culture-invariant regular expressions by pattern text and
 * offers exact and partial match tests on them. The cache is created on first use.
 */
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace Norlanor.Util
{
    public class RegExUtil
    {
        private static Dictionary<string, Regex>
            s_RegExDictionary;
        private static bool s_isInitialized;

        private static void Initialize()
        {
            s_RegExDictionary = new Dictionary<string, Regex>(); 
            s_isInitialized = true;
        }

        public static Regex GetRegEx(string pattern)
        {
            if (!s_isInitialized) Initialize();
            Regex aRegEx;
            // Pattern strings are compared exactly, so patterns that differ only in letter case
            // get separate entries.
            if (!s_RegExDictionary.TryGetValue(pattern, out aRegEx))
            {
                aRegEx = new Regex(pattern, (RegexOptions.IgnoreCase | RegexOptions.CultureInvariant));
                s_RegExDictionary.Add(pattern, aRegEx);
            }
            return aRegEx;
        }

        public static Match GetRegExMatch(string pattern, string value)
        {
            Regex re = GetRegEx(pattern);

            return re.Match(value);
        }

        public static bool EvaluateRegExExactMatch(string pattern, string value)
        {
            Match m = GetRegExMatch(pattern, value);

            // Exact means the first match spans the whole value. For example, \d+ on "123" is
            // true, but on "a123" the match has length 3, not 4, so the result is false.
            return m.Success && m.Length == value.Length;
        }

        public static bool EvaluateRegExPartialMatch(string pattern, string value)
        {
            Match m = GetRegExMatch(pattern, value);

            return m.Success;
        }
    }
}
