// Stand-in for Microsoft.WindowsCE.Forms MessageWindow.PostMessage / SendMessage: the surface only,
// so that ProntoLib compiles. Delivery of the messages is the MessageWindow stand-in's (branch h003).
namespace Microsoft.WindowsCE.Forms
{
    public partial class MessageWindow
    {
        public static void PostMessage(ref Message m) { }
        public static void SendMessage(ref Message m) { }
    }
}
