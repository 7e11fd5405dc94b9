namespace Evvelio.Net.Storage
{
    /// <summary>
    /// What a provider needs to connect; each provider takes its own kind (FtpCredentials,
    /// DropboxCredentials).
    /// </summary>
    public interface IStorageProviderCredentials
    {
    }
}
