// Stand-in for nsoftware IPWorks' Htmlmailer component, of which the mail client only uses the
// conversion of an HTML text to plain text (MessageHTML -> MessageText). Entities are left as they are.
using System.Text.RegularExpressions;

namespace nsoftware.IPWorks
{
    public class Htmlmailer
    {
        public Htmlmailer(string runtimeLicense) { }

        public string MessageHTML { get; set; }

        public string MessageText
        {
            get
            {
                string s = MessageHTML ?? "";
                s = Regex.Replace(s, @"<(script|style|head)\b.*?</\1\s*>", "", RegexOptions.Singleline | RegexOptions.IgnoreCase);
                s = Regex.Replace(s, @"\s+", " ");
                s = Regex.Replace(s, @"<br\s*/?>|</(p|div|tr|li|h\d)\s*>", "\r\n", RegexOptions.IgnoreCase);
                s = Regex.Replace(s, @"<[^>]*>", "");
                return Regex.Replace(s, @"[ \t]*\r\n[ \t]*", "\r\n").Trim();
            }
        }
    }
}
