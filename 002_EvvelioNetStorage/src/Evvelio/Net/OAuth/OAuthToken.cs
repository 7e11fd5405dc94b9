/*
 * Holds an OAuth token and its secret; the internal constructor extracts both from a response body
 * with one regex and throws ArgumentException when either is missing.
 */
using System;
using System.Text.RegularExpressions;
namespace Evvelio.Net.OAuth
{
    [Serializable]
    public class OAuthToken
    {
        public string Token { get; set; }
        public string Secret { get; set; }

        public OAuthToken()
        {
            Token = null;
            Secret = null;
        }

        internal OAuthToken(string webResponse)
        {
            Match m = rgx.Match(webResponse);
            if (!m.Success || !m.Groups["token"].Success || !m.Groups["token_secret"].Success)
            {
                throw new ArgumentException("webResponse not valid");
            }

            Token = m.Groups["token"].Value;
            Secret = m.Groups["token_secret"].Value;
        }

        /// <summary>
        /// Expects oauth_token_secret before oauth_token, joined by '&amp;', in any letter case;
        /// e.g. "oauth_token_secret=s1&amp;oauth_token=t1" gives Secret "s1" and Token "t1".
        /// </summary>
        private static Regex rgx = new Regex(@"(?:oauth_token_secret=(?<token_secret>(?:[^&]+))&oauth_token=(?<token>(?:[^&\r\n]+)))", RegexOptions.Compiled | RegexOptions.IgnoreCase);   
    }
}
