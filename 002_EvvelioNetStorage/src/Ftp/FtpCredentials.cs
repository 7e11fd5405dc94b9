/*
 * Settable server address, port, user name and password for an FTP storage connection.
 */
namespace Evvelio.Net.Storage.Ftp
{
    public class FtpCredentials : IStorageProviderCredentials
    {
        public string ServerAddress { get; set; }
        public int Port { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }
    }
}
