// The README's example for 005: two IPC controls joined by their queue names. A sends a text to B, B
// answers, a key typed on A reaches the key window; then both disconnect, which ends their receiving
// threads (else the program would not end).
using System;
using System.Windows.Forms;
using Microsoft.WindowsCE.Forms;
using Message = Microsoft.WindowsCE.Forms.Message;

class KeyWindow : MessageWindow
{
    protected override void WndProc(ref Message m)
    {
        Console.WriteLine("key window: message 0x{0:X} with {1}", m.Msg, m.WParam);
    }
}

static class IPCExample
{
    [STAThread]
    static void Main()
    {
        Form form = new Form();
        IPCControl.IPC a = new IPCControl.IPC(), b = new IPCControl.IPC();
        form.Controls.Add(a);
        form.Controls.Add(b);
        KeyWindow keys = new KeyWindow();
        form.Shown += delegate
        {
            a.Connect("IPCExample_A2B", "IPCExample_B2A", keys.Hwnd, delegate(string msg)
            {
                Console.WriteLine("A received: " + msg);
                a.Disconnect();
                b.Disconnect();
                form.Close();
            });
            b.Connect("IPCExample_B2A", "IPCExample_A2B", keys.Hwnd, delegate(string msg)
            {
                Console.WriteLine("B received: " + msg);
                b.Send("hello back from B");
            });
            a.SendChar('x');
            Console.WriteLine("A sends: " + a.Send("hello from A"));
        };
        Application.Run(form);
        Console.WriteLine("disconnected, the receiving threads have ended");
    }
}
