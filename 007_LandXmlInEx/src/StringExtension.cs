using System;

namespace LandXmlInEx
{
    /// <summary>
    /// string.Split(char, StringSplitOptions), which net48 lacks.
    /// </summary>
    internal static class StringExtension
    {
        public static string[] Split(this string s, char separator, StringSplitOptions options)
        {
            return s.Split(new[] { separator }, options);
        }
    }
}
