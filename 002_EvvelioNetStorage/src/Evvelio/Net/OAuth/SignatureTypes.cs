/*
 * Lists the three OAuth signature methods: HMAC-SHA1, plaintext and RSA-SHA1.
 */
namespace Evvelio.Net.OAuth
{
    public enum SignatureTypes
    {
        HMACSHA1,
        PLAINTEXT,
        RSASHA1
    }
}
