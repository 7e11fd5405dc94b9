/*
 * Tests for IPCControl.IPC run on one background STA thread that hosts a message loop, a plain
 * Control used to marshal calls onto that thread, and a MessageWindow that records the messages it
 * gets. Pair builds two connected controls, tests drive them through Run, and WaitFor polls for
 * asynchronous delivery. StartUi sets Keys before Ui is assigned, so both are ready before any
 * test runs.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Microsoft.WindowsCE.Forms;
using Xunit;
using Message = Microsoft.WindowsCE.Forms.Message;

namespace CSTests
{
    // The controls live on an interface thread of their own, as on a form of the host program.
    public class IPCTests
    {
        class KeyWindow : MessageWindow
        {
            public readonly List<string> Got = new List<string>();
            /// <summary>
            /// Each message is stored as its number in hex, a colon, then WParam, so "102:120" is
            /// message 0x102 with WParam 120, the code of 'x'.
            /// </summary>
            protected override void WndProc(ref Message m) { Got.Add(m.Msg.ToString("X") + ":" + m.WParam); }
        }

        static readonly Control Ui = StartUi();
        static KeyWindow Keys;

        static Control StartUi()
        {
            Control c = null;
            KeyWindow k = null;
            ManualResetEvent ready = new ManualResetEvent(false);
            // Both objects are created on the new thread so their handles belong to it; ready is
            // signalled only after both exist, then Application.Run pumps messages for the life of
            // the process.
            Thread t = new Thread(() => { c = new Control(); c.CreateControl(); k = new KeyWindow(); ready.Set(); Application.Run(); });
            t.IsBackground = true;
            t.SetApartmentState(ApartmentState.STA);
            t.Start();
            // Blocks until the thread has built c and k, so Keys and Ui are never read as null.
            ready.WaitOne();
            Keys = k;
            return c;
        }

        /// <summary>
        /// Invoke runs f on the interface thread and waits; the boxed result is cast back to T.
        /// </summary>
        static T Run<T>(Func<T> f) { return (T)Ui.Invoke(f); }

        // A and B joined by two queues named for the test; what B receives is listed with its thread.
        static IPCControl.IPC[] Pair(string name, List<string> gotByB)
        {
            return Run(() =>
            {
                IPCControl.IPC a = new IPCControl.IPC(), b = new IPCControl.IPC();
                a.CreateControl();
                b.CreateControl();
                // Each control sends on its first name and receives on the second, so the crossed
                // names carry A's sends to B; key messages go to the Keys window.
                Assert.True(a.Connect(name + "_A2B", name + "_B2A", Keys.Hwnd, m => { }));
                Assert.True(b.Connect(name + "_B2A", name + "_A2B", Keys.Hwnd, m => gotByB.Add(m + (Ui.InvokeRequired ? " elsewhere" : " on the interface thread"))));
                return new[] { a, b };
            });
        }

        static bool WaitFor(Func<bool> condition)
        {
            // Polls up to 100 times at 50 ms, about five seconds, checking on the interface thread
            // where the list is filled.
            for (int i = 0; i < 100 && !Run(condition); i++) Thread.Sleep(50);
            return Run(condition);
        }

        [Fact]
        public void TextSentByOneControlArrivesAtTheOther()
        {
            List<string> got = new List<string>();
            IPCControl.IPC[] p = Pair("IPCTests_Text", got);
            Assert.True(p[0].Send("hello"));
            Assert.True(p[0].Send("Grüße"));
            Assert.True(WaitFor(() => got.Count == 2));
            Assert.Equal(new[] { "hello on the interface thread", "Grüße on the interface thread" }, got);
            // 5001 characters must be refused.
            Assert.False(p[0].Send(new string('x', 5001)));
        }

        [Fact]
        public void KeysGoToTheKeyWindow()
        {
            IPCControl.IPC[] p = Pair("IPCTests_Keys", new List<string>());
            Run(() =>
            {
                Keys.Got.Clear();
                p[0].SendChar('x');
                // OnKeyDown and OnKeyUp are protected, so reflection calls them directly on the
                // control.
                typeof(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(p[0], new object[] { new KeyEventArgs(System.Windows.Forms.Keys.A) });
                typeof(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(p[0], new object[] { new KeyEventArgs(System.Windows.Forms.Keys.A) });
                return 0;
            });
            // The expected order is the character, then key down and key up, with WParam 120 for
            // 'x' and 65 for Keys.A.
            Assert.Equal(new[] { "102:120", "100:65", "101:65" }, Keys.Got);
        }

        [Fact]
        public void DisconnectEndsTheReceivingThread()
        {
            List<string> got = new List<string>();
            IPCControl.IPC[] p = Pair("IPCTests_Disconnect", got);
            // The receiving thread is read before Disconnect so it can still be joined afterwards.
            Thread rx = (Thread)typeof(IPCControl.IPC).GetField("RxerThread", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(p[1]);
            Run(() => { p[1].Disconnect(); return 0; });
            Assert.True(rx.Join(5000));
            Assert.False(p[1].Send("after"));
        }

        [Fact]
        public void NothingIsSentBeforeConnect()
        {
            IPCControl.IPC c = Run(() => new IPCControl.IPC());
            Assert.False(c.Send("too early"));
            // Connecting with a zero window handle must fail.
            Assert.False(Run(() => c.Connect("IPCTests_None_Tx", "IPCTests_None_Rx", IntPtr.Zero, m => { })));
            Assert.False(c.Send("still too early"));
        }
    }
}
