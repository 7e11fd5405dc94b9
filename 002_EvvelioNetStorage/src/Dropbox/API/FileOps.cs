using System;
using Evvelio.Net.OAuth;

namespace Evvelio.Net.Storage.Dropbox.API
{
    class Fileops : BaseAPI
    {
        public Fileops(OAuthToken token, string appKey, string appSecret, string culture, bool sandbox) : base(token, appKey, appSecret, culture, sandbox) 
        {
            // Every fileops address is built on top of the base address with /fileops added.
            BaseUri = string.Format("{0}/fileops", BaseUri);
        }

        public enum Operation
        {
            Copy,
            CreateFolder,
            Delete,
            Move
        }

        public Uri GetCopyUri(string source, string destination)
        {
            // Paths are encoded but culture is inserted as given.
            return BuildPostUri(string.Format("{0}/copy?root={1}&from_path={2}&to_path={3}&locale={4}", BaseUri, root, OAuth.OAuthBase.UrlEncode(source), OAuth.OAuthBase.UrlEncode(destination), culture));
        }

        public Uri GetCreateFolderUri(string path)
        {
            return BuildPostUri(string.Format("{0}/create_folder?root={1}&path={2}&locale={3}", BaseUri, root, OAuth.OAuthBase.UrlEncode(path), culture));
        }

        public Uri GetDeleteUri(string path)
        {
            return BuildPostUri(string.Format("{0}/delete?root={1}&path={2}&locale={3}", BaseUri, root, OAuth.OAuthBase.UrlEncode(path), culture));
        }

        public Uri GetMoveUri(string source, string destination)
        {
            return BuildPostUri(string.Format("{0}/move?root={1}&from_path={2}&to_path={3}&locale={4}", BaseUri, root, OAuth.OAuthBase.UrlEncode(source), OAuth.OAuthBase.UrlEncode(destination), culture));
        }

        public override Error GetError(int code)
        {
            /*
            400	Bad input parameter. Error message should indicate which one and why.
            403	An error occured. Check error message for user feedback.
            404	Can’t find the source file or folder. Could be bad path or root param.
            415	The source folder’s contents do not match what was specified via the from_copy_ref parameter.
            507	User is over quota.
            */
            switch (code)
            {
                case 403:
                    // For file operations the service answers 403 when the target already exists,
                    // so 403 is mapped to AlreadyExists.
                    return Error.AlreadyExists;
                case 507:
                    return Error.UserOverQuota;
                default:
                    return base.GetError(code);
            }
            
        }
    }
}
