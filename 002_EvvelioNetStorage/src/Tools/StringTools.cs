/*
 * CleanFileName turns each run of \ / : " * ? < > | or line breaks into one underscore ("a::b"
 * gives "a_b"); ContainsUnicodeCharacter flags any character above 255.
 */
using System;
using System.Text.RegularExpressions;
using System.Linq;

namespace Evvelio.Net.Storage.Tools
{
    class StringTools
    {
        public static string CleanFileName(string filename)
        {
            return new Regex("[\\\\/:\"*?<>|\\r\\n]+").Replace(filename, "_");
        }

        public static bool ContainsUnicodeCharacter(string input)
        {
            return input.ToCharArray().Any(c => c > 255);
        }
    }
}
