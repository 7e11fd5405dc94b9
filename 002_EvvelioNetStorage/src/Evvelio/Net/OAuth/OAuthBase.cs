/*
 * Signs OAuth 1.0 requests with HMAC-SHA1. SignUri gathers the URL's own query parameters and the
 * oauth ones, encodes and sorts them into the base string, and keys the HMAC with the secrets. It
 * then appends the oauth parameters and the signature to the URL. Every piece goes through the
 * same UrlEncode, so the signed text and the sent query match.
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;

namespace Evvelio.Net.OAuth
{
    /// <summary>
    /// OAuth 1.0 request signing (HMAC-SHA1): the oauth parameters and the signature go into the
    /// query of the request's URI.
    /// </summary>
    internal static class OAuthBase
    {
        /// <summary>
        /// The characters UrlEncode leaves as they are; every other byte becomes %XX.
        /// </summary>
        private const string UNRESERVED = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789-_.~";

        private static readonly Random random = new Random();

        /// <summary>
        /// Percent-encodes every character but the unreserved ones, as UTF-8 (RFC 3986).
        /// </summary>
        public static string UrlEncode(string value)
        {
            var result = new StringBuilder();
            foreach (byte b in Encoding.UTF8.GetBytes(value))
            {
                // Each byte is tested as a char, so every byte of a multi-byte character is
                // encoded: "a é" gives "a%20%C3%A9".
                if (UNRESERVED.IndexOf((char)b) >= 0)
                    result.Append((char)b);
                else
                    result.AppendFormat("%{0:X2}", b);
            }
            return result.ToString();
        }

        /// <summary>
        /// Returns the URI signed for the method with the consumer's key and secret and, where
        /// given, the token.
        /// </summary>
        public static Uri SignUri(string method, string url, string consumerKey, string consumerSecret, OAuthToken token)
        {
            var uri = new Uri(url);
            var parameters = new List<KeyValuePair<string, string>>();
            // Parameters already in the URL are unescaped here and re-encoded below, so they are
            // signed too; a pair without '=' gets an empty value.
            foreach (string pair in uri.Query.TrimStart('?').Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string[] nv = pair.Split(new[] { '=' }, 2);
                parameters.Add(new KeyValuePair<string, string>(Uri.UnescapeDataString(nv[0]),
                    nv.Length > 1 ? Uri.UnescapeDataString(nv[1]) : ""));
            }

            var oauth = new List<KeyValuePair<string, string>>();
            oauth.Add(new KeyValuePair<string, string>("oauth_consumer_key", consumerKey));
            // The nonce is a random number from 123400 to 9999998. The timestamp is whole seconds
            // since 1970 in UTC.
            oauth.Add(new KeyValuePair<string, string>("oauth_nonce", random.Next(123400, 9999999).ToString()));
            oauth.Add(new KeyValuePair<string, string>("oauth_signature_method", "HMAC-SHA1"));
            oauth.Add(new KeyValuePair<string, string>("oauth_timestamp",
                ((long)(DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalSeconds).ToString()));
            if (token != null)
                oauth.Add(new KeyValuePair<string, string>("oauth_token", token.Token));
            oauth.Add(new KeyValuePair<string, string>("oauth_version", "1.0"));
            parameters.AddRange(oauth);

            var encoded = new List<string>();
            foreach (var p in parameters)
                encoded.Add(UrlEncode(p.Key) + "=" + UrlEncode(p.Value));
            // The whole encoded "name=value" strings are sorted ordinally, which sets the
            // parameter order of the base string.
            encoded.Sort(string.CompareOrdinal);

            // The query is dropped and the host lower-cased. The base string is the method, the
            // address and the sorted parameters, each encoded and joined by '&'.
            string normalizedUrl = uri.Scheme + "://" + uri.Authority.ToLowerInvariant() + uri.AbsolutePath;
            string baseString = string.Format("{0}&{1}&{2}", method.ToUpperInvariant(), UrlEncode(normalizedUrl),
                UrlEncode(string.Join("&", encoded.ToArray())));
            // Without a token the key ends in a bare '&', e.g. "secret&".
            string key = UrlEncode(consumerSecret) + "&" + (token != null ? UrlEncode(token.Secret) : "");

            string signature;
            using (var hmac = new HMACSHA1(Encoding.ASCII.GetBytes(key)))
                signature = Convert.ToBase64String(hmac.ComputeHash(Encoding.ASCII.GetBytes(baseString)));

            // The URL is kept as given. The first oauth parameter takes '?' only if the URL has no
            // query yet, and the signature always goes last.
            var query = new StringBuilder(url);
            foreach (var p in oauth)
                query.Append(query.ToString().IndexOf('?') < 0 ? '?' : '&').Append(p.Key).Append('=').Append(UrlEncode(p.Value));
            query.Append("&oauth_signature=").Append(UrlEncode(signature));
            return new Uri(query.ToString());
        }
    }
}
