// Stand-in for nsoftware IPWorks' Netcode component, of which the mail client only uses
// quoted-printable encoding (DecodedData -> EncodedData), handing on to MimeKit's encoder. The
// characters of DecodedData are taken as bytes of the default code page.
using System.Text;
using MimeKit.Encodings;

namespace nsoftware.IPWorks
{
    public enum NetcodeFormats { fmtQP }

    public class Netcode
    {
        public Netcode(string runtimeLicense) { }

        public string DecodedData { get; set; }
        public string EncodedData { get; private set; }
        public NetcodeFormats Format { get; set; }

        public void EncodeToString()
        {
            byte[] data = Encoding.Default.GetBytes(DecodedData ?? "");
            var encoder = new QuotedPrintableEncoder();
            var output = new byte[encoder.EstimateOutputLength(data.Length)];
            int n = encoder.Flush(data, 0, data.Length, output);
            EncodedData = Encoding.ASCII.GetString(output, 0, n).TrimEnd('\r', '\n');
        }
    }
}
