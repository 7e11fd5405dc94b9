using System;
using System.Configuration;
using Evvelio.Net.OAuth;

namespace Evvelio.Net.Storage.Dropbox.API
{
    /// <summary>
    /// Base of the Dropbox API calls: the service addresses, the root ("dropbox" or "sandbox"),
    /// the locale and the OAuth signing of each request's URI.
    /// </summary>
    class BaseAPI
    {
        // The service addresses are settings (appSettings of the program's .config file), so a
        // run can point them at another server; without them the service's own are used.
        internal static readonly string API = Setting("DropboxApi", "https://api.dropbox.com");
        internal static readonly string API_CONTENT = Setting("DropboxApiContent", "https://api-content.dropbox.com");
        internal static readonly string WWW = Setting("DropboxWww", "https://www.dropbox.com");

        private OAuthToken token;
        private string appKey;
        private string appSecret;

        protected string root;
        protected string culture;

        public BaseAPI(OAuthToken token, string appKey, string appSecret, string culture, bool sandbox)
        {
            this.token = token;
            this.appKey = appKey;
            this.appSecret = appSecret;
            this.culture = culture;
            root = sandbox ? "sandbox" : "dropbox";
            BaseUri = API + "/1";
        }

        protected string BaseUri { get; set; }

        protected Uri BuildGetUri(string url)
        {
            return OAuthBase.SignUri("GET", url, appKey, appSecret, token);
        }

        protected Uri BuildPostUri(string url)
        {
            return OAuthBase.SignUri("POST", url, appKey, appSecret, token);
        }

        protected Uri BuildPutUri(string url)
        {
            return OAuthBase.SignUri("PUT", url, appKey, appSecret, token);
        }

        /// <summary>
        /// Maps the HTTP status of a failed call to an Error; the APIs add their own meanings.
        /// </summary>
        public virtual Error GetError(int code)
        {
            switch (code)
            {
                case 400: return Error.BadRequest;
                case 401: return Error.Unauthorized;
                case 403: return Error.Forbidden;
                case 404: return Error.NotFound;
                case 405: return Error.MethodNotAllowed;
                case 407: return Error.ProxyAuthenticationRequired;
                case 408: return Error.Timeout;
                case 414: return Error.RequestUriTooLong;
                case 507: return Error.UserOverQuota;
                default: return Error.InternalError;
            }
        }

        private static string Setting(string name, string value)
        {
            return ConfigurationManager.AppSettings[name] ?? value;
        }
    }
}
