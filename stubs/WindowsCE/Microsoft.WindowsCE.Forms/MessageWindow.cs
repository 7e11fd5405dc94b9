// Stand-in for the device library Microsoft.WindowsCE.Forms: MessageWindow and Message.
using System;

namespace Microsoft.WindowsCE.Forms
{
    public struct Message
    {
        public IntPtr HWnd;
        public int Msg;
        public IntPtr WParam;
        public IntPtr LParam;
        public IntPtr Result;

        public static Message Create(IntPtr hWnd, int msg, IntPtr wparam, IntPtr lparam)
        {
            Message m = new Message();
            m.HWnd = hWnd; m.Msg = msg; m.WParam = wparam; m.LParam = lparam;
            return m;
        }
    }

    public partial class MessageWindow : IDisposable
    {
        public IntPtr Hwnd { get; private set; }

        protected virtual void WndProc(ref Message m) { }

        public void Dispose() { }
    }
}
