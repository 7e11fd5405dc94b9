using System;
using Evvelio.Net.OAuth;

namespace Evvelio.Net.Storage.Dropbox.API
{
    class Metadata : BaseAPI
    {
        public Metadata(OAuthToken token, string appKey, string appSecret, string culture, bool sandbox) : base(token, appKey, appSecret, culture, sandbox)
        {
        }

        /// <summary>
        /// The metadata of the path with the folder's contents; null is the root.
        /// </summary>
        public Uri GetMetadataUri(string path)
        {
            return BuildGetUri(string.Format("{0}/metadata/{1}{2}?list=true&locale={3}", BaseUri, root, OAuthBase.UrlEncode(path ?? "/"), culture));
        }

        /// <summary>
        /// A link that serves the file directly, with its expiry date.
        /// </summary>
        public Uri GetMediaUri(string path)
        {
            return BuildPostUri(string.Format("{0}/media/{1}{2}?locale={3}", BaseUri, root, OAuthBase.UrlEncode(path), culture));
        }

        public override Error GetError(int code)
        {
            switch (code)
            {
                case 304:
                    return Error.DirectoryNotChanged;
                case 404:
                    return Error.PathNotFound;
                case 406:
                    // more entries than the service lists
                    return Error.ToManyFiles;
                default:
                    return base.GetError(code);
            }
        }
    }
}
