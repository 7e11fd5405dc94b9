/*
 * Plain holder for what DropboxClient.Connect reads: token, app key and secret for its URI
 * builders, and the culture whose Name they receive.
 */
using Evvelio.Net.OAuth;
using System.Globalization;

namespace Evvelio.Net.Storage.Dropbox
{
    public class DropboxCredentials : IStorageProviderCredentials
    {
        public OAuthToken Token
        {
            get;
            set;
        }

        public string AppKey
        {
            get;
            set;
        }

        public string AppSecret
        {
            get;
            set;
        }
        
        public CultureInfo Culture
        {
            get;
            set;
        }

        public DropboxCredentials()
        {
        }
    }
}
