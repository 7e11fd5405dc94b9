// Stand-in for the device library Microsoft.WindowsCE.Forms: MessageWindow and Message. Messages are
// really delivered by the coredll stand-in (stubs/native/coredll/window.c), also between processes:
// WndProc runs on the thread that created the window, from its WinForms message loop
// (Application.Run or DoEvents) or from a native GetMessage/DispatchMessage loop.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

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
        private delegate IntPtr WndProcFn(IntPtr hwnd, int msg, IntPtr wparam, IntPtr lparam);
        private delegate void PumpFn();

        private struct MSG
        {
            public IntPtr hwnd;
            public int message;
            public IntPtr wparam, lparam;
            public int time, x, y;
        }

        [DllImport("coredll")] private static extern IntPtr CreateMessageWindow(WndProcFn proc, int notice);
        [DllImport("coredll")] private static extern IntPtr WaitMessageNotice();
        [DllImport("coredll")] private static extern int DestroyWindow(IntPtr hwnd);
        [DllImport("coredll")] private static extern void SetMessagePump(PumpFn pump);
        [DllImport("coredll", EntryPoint = "PostMessage")] private static extern int Post(IntPtr hwnd, int msg, IntPtr wparam, IntPtr lparam);
        [DllImport("coredll", EntryPoint = "SendMessage")] private static extern IntPtr Send(IntPtr hwnd, int msg, IntPtr wparam, IntPtr lparam);
        [DllImport("coredll")] private static extern int PeekMessage(out MSG msg, IntPtr hwnd, int min, int max, int remove);
        [DllImport("coredll")] private static extern IntPtr DispatchMessage(ref MSG msg);

        private static readonly WndProcFn Proc = Dispatch;
        private static readonly PumpFn Pump = Application.DoEvents;
        private static readonly Dictionary<IntPtr, MessageWindow> Windows = new Dictionary<IntPtr, MessageWindow>();

        // created on the window's thread: messages queued for the window are handled there through it
        private readonly Control Loop = new Control();

        static MessageWindow()
        {
            SetMessagePump(Pump);
            Thread notices = new Thread(Notify);
            notices.IsBackground = true;
            notices.Start();
        }

        public MessageWindow()
        {
            Loop.CreateControl();
            IntPtr unused = Loop.Handle;
            lock (Windows)
            {
                Hwnd = CreateMessageWindow(Proc, 1);
                Windows[Hwnd] = this;
            }
        }

        public IntPtr Hwnd { get; private set; }

        protected virtual void WndProc(ref Message m) { }

        public static void PostMessage(ref Message m)
        {
            Post(m.HWnd, m.Msg, m.WParam, m.LParam);
        }

        public static void SendMessage(ref Message m)
        {
            m.Result = Send(m.HWnd, m.Msg, m.WParam, m.LParam);
        }

        public void Dispose()
        {
            lock (Windows) Windows.Remove(Hwnd);
            DestroyWindow(Hwnd);
            Loop.Dispose();
        }

        private static MessageWindow Find(IntPtr hwnd)
        {
            MessageWindow w;
            lock (Windows) Windows.TryGetValue(hwnd, out w);
            return w;
        }

        private static IntPtr Dispatch(IntPtr hwnd, int msg, IntPtr wparam, IntPtr lparam)
        {
            MessageWindow w = Find(hwnd);
            if (w == null) return IntPtr.Zero;
            Message m = Message.Create(hwnd, msg, wparam, lparam);
            try
            {
                w.WndProc(ref m);
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine("MessageWindow: " + ex);
            }
            return m.Result;
        }

        // a message was queued for a window: its thread handles what is queued when it next pumps
        private static void Notify()
        {
            for (;;)
            {
                MessageWindow w = Find(WaitMessageNotice());
                try
                {
                    if (w != null) w.Loop.BeginInvoke(new MethodInvoker(Drain));
                }
                catch (Exception)
                {
                }
            }
        }

        private static void Drain()
        {
            MSG msg;
            while (PeekMessage(out msg, IntPtr.Zero, 0, 0, 1) != 0) DispatchMessage(ref msg);
        }
    }
}
