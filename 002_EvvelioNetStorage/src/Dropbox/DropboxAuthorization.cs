using System;
using System.IO;
using System.Net;
using Evvelio.Net.OAuth;
using Evvelio.Net.Storage.Dropbox.API;

namespace Evvelio.Net.Storage.Dropbox
{
    /// <summary>
    /// Gets an access token for an app (OAuth 1.0): a request token, the page where the user
    /// allows the app, then the access token.
    /// </summary>
    public class DropboxAuthorization
    {
        private string appKey;
        private string appSecret;
        private string culture;

        public DropboxAuthorization(string appKey, string appSecret, string cultureName)
        {
            this.appKey = appKey;
            this.appSecret = appSecret;
            this.culture = cultureName;
        }

        /// <summary>
        /// Gets a request token into token and returns the address of the page where the user
        /// allows the app to use it.
        /// </summary>
        public Uri BuildAuthorizeUri(ref OAuthToken token)
        {
            token = new OAuthToken(Post(BaseAPI.API + "/1/oauth/request_token", null));
            return new Uri(string.Format("{0}/1/oauth/authorize?oauth_token={1}&locale={2}",
                BaseAPI.WWW, OAuthBase.UrlEncode(token.Token), culture));
        }

        /// <summary>
        /// Trades the allowed request token for an access token; throws a WebException while the
        /// user has not allowed it.
        /// </summary>
        public OAuthToken RequestAccessToken(OAuthToken token)
        {
            return new OAuthToken(Post(BaseAPI.API + "/1/oauth/access_token", token));
        }

        private string Post(string url, OAuthToken token)
        {
            var request = (HttpWebRequest)WebRequest.Create(OAuthBase.SignUri("POST", url, appKey, appSecret, token));
            request.Method = "POST";
            request.ContentLength = 0;
            using (var response = request.GetResponse())
            using (var reader = new StreamReader(response.GetResponseStream()))
                return reader.ReadToEnd();
        }
    }
}
