/*
 * Distinguishes Unix and Windows FTP servers; Unknown is the zero default.
 */
namespace Evvelio.Net.Storage.Ftp
{
    internal enum FtpServerType
    {
        Unknown,
        Unix,
        Windows
    }
}
