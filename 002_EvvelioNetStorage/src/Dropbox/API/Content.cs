/*
 * Builds signed Dropbox content-server URIs. The constructor rejects a null token and fixes
 * BaseUri. Download URIs append the URL-encoded path to BaseUri, and upload URIs use the separate
 * files_put route.
 */
using Evvelio.Net.OAuth;
using System;

namespace Evvelio.Net.Storage.Dropbox.API
{
    class Content : BaseAPI
    {
        public Content(OAuthToken token, string appKey, string appSecret, string culture, bool sandbox) : base(token, appKey, appSecret, culture, sandbox) 
        {
            if (token == null) 
            { 
                throw new ArgumentNullException("token is null");
            }

            // BaseUri ends with the root segment, so the encoded path is appended directly after
            // it.
            BaseUri = string.Format("{0}/{1}/files/{2}", API_CONTENT, '1', root);
        }

        public Uri GetDownloadUri(string path)
        {
            return BuildGetUri(string.Format("{0}{1}", BaseUri, OAuth.OAuthBase.UrlEncode(path)));
        }

        public Uri GetPutUri(string path)
        {
            return BuildPutUri(string.Format("{0}/{1}/files_put/{2}{3}", API_CONTENT, '1', root, OAuthBase.UrlEncode(path)));
        }
    }
}
