// Stand-in for OpenNETCF.WindowsCE.Messaging (P2PMessageQueue, Message, ReadWriteResult): the CE
// point-to-point message queue. A queue is a folder named after the queue in the shared folder
// $P2PMQ_ROOT (default <temp>/p2pmq); each message is one file in it, so writers and readers in
// different processes meet by the queue's name. Unnamed queues get a folder of their own.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;

namespace OpenNETCF.WindowsCE.Messaging
{
    public enum ReadWriteResult
    {
        Success = 0,
        BufferFail = 1,
        InvalidHandle = 2,
        Timeout = 3,
        Disconnected = 4,
        Aborted = 5,
    }

    public class Message
    {
        public Message() : this(new byte[0], false) { }
        public Message(byte[] bytes) : this(bytes, false) { }
        public Message(byte[] bytes, bool isAlert) { MessageBytes = bytes; IsAlert = isAlert; }

        public byte[] MessageBytes { get; set; }
        public bool IsAlert { get; set; }
    }

    public class P2PMessageQueue
    {
        public const int InfiniteTimeout = -1;
        const int PollMs = 10;

        static int nextHandle = 0x4000;
        static readonly Dictionary<int, string> handleNames = new Dictionary<int, string>();

        readonly string dir;
        readonly string readerMark;
        readonly bool readAccess;
        readonly int maxMessageLength, maxMessages;
        volatile bool closed;
        Thread watcher;
        EventHandler dataOnQueueChanged;

        public static string Root
        {
            get
            {
                string r = Environment.GetEnvironmentVariable("P2PMQ_ROOT");
                return string.IsNullOrEmpty(r) ? Path.Combine(Path.GetTempPath(), "p2pmq") : r;
            }
        }

        public P2PMessageQueue(bool readAccess, string name, int maxMessageLength, int maxMessages)
        {
            bool created;
            this.readAccess = readAccess;
            this.maxMessageLength = maxMessageLength;
            this.maxMessages = maxMessages;
            lock (handleNames) Handle = new IntPtr(nextHandle += 4);
            QueueName = string.IsNullOrEmpty(name) ? "unnamed-" + System.Diagnostics.Process.GetCurrentProcess().Id + "-" + Handle : name;
            lock (handleNames) handleNames[Handle.ToInt32()] = QueueName;
            dir = Path.Combine(Root, string.Concat(QueueName.Select(c => char.IsLetterOrDigit(c) || c == '-' || c == '_' ? c : '_')));
            created = !Directory.Exists(dir);
            Directory.CreateDirectory(Path.Combine(dir, "readers"));
            CreatedNew = created;
            if (readAccess)
            {
                readerMark = Path.Combine(dir, "readers", System.Diagnostics.Process.GetCurrentProcess().Id + "-" + Handle);
                File.WriteAllText(readerMark, "");
            }
        }
        public P2PMessageQueue(bool readAccess, string name, int maxMessageLength, int maxMessages, ref bool createdNew)
            : this(readAccess, name, maxMessageLength, maxMessages)
        {
            createdNew = CreatedNew;
        }

        /// Opens the queue that another P2PMessageQueue of this machine handed out by its Handle.
        public static P2PMessageQueue OpenExisting(bool readAccess, IntPtr processHandle, IntPtr queueHandle)
        {
            string name;
            lock (handleNames)
                if (!handleNames.TryGetValue(queueHandle.ToInt32(), out name)) name = "handle-" + queueHandle;
            return new P2PMessageQueue(readAccess, name, 4096, 0);
        }

        public string QueueName { get; private set; }
        public IntPtr Handle { get; private set; }
        public bool CreatedNew { get; private set; }

        string[] Pending()
        {
            try { return Directory.GetFiles(dir, "*.msg").OrderBy(f => f, StringComparer.Ordinal).ToArray(); }
            catch (IOException) { return new string[0]; }
        }

        public int MessagesInQueueNow { get { return Pending().Length; } }

        public int CurrentReaders
        {
            get { try { return Directory.GetFiles(Path.Combine(dir, "readers")).Length; } catch (IOException) { return 0; } }
        }

        /// Raised on a background thread while a reader's queue holds messages.
        public event EventHandler DataOnQueueChanged
        {
            add
            {
                dataOnQueueChanged += value;
                if (watcher == null && readAccess)
                {
                    watcher = new Thread(Watch) { IsBackground = true, Name = "P2PMessageQueue " + QueueName };
                    watcher.Start();
                }
            }
            remove { dataOnQueueChanged -= value; }
        }

        void Watch()
        {
            while (!closed)
            {
                if (MessagesInQueueNow > 0)
                {
                    var h = dataOnQueueChanged;
                    if (h != null) h(this, EventArgs.Empty);
                }
                Thread.Sleep(PollMs * 5);
            }
        }

        static bool Wait(int timeoutMs, Func<bool> ready, Func<bool> stop)
        {
            DateTime end = timeoutMs < 0 ? DateTime.MaxValue : DateTime.UtcNow.AddMilliseconds(timeoutMs);
            while (true)
            {
                if (ready()) return true;
                if (stop() || DateTime.UtcNow >= end) return false;
                Thread.Sleep(PollMs);
            }
        }

        static long seq;

        public ReadWriteResult Send(Message msg) { return Send(msg, InfiniteTimeout); }
        /// <summary>
        /// Neither Send nor Receive checks readAccess in this stub, so either kind of handle can
        /// write and read; a CE queue handle is either a reader or a writer and cannot do the
        /// other.
        /// </summary>
        public ReadWriteResult Send(Message msg, int timeoutMs)
        {
            if (closed) return ReadWriteResult.InvalidHandle;
            byte[] bytes = msg.MessageBytes ?? new byte[0];
            if (maxMessageLength > 0 && bytes.Length > maxMessageLength) return ReadWriteResult.BufferFail;
            if (!Wait(timeoutMs, () => maxMessages <= 0 || MessagesInQueueNow < maxMessages, () => closed))
                return closed ? ReadWriteResult.Aborted : ReadWriteResult.Timeout;
            string stem = string.Format("{0:D20}-{1}-{2:D10}", DateTime.UtcNow.Ticks,
                System.Diagnostics.Process.GetCurrentProcess().Id, Interlocked.Increment(ref seq));
            string tmp = Path.Combine(dir, stem + ".tmp");
            File.WriteAllBytes(tmp, bytes);
            File.Move(tmp, Path.Combine(dir, stem + (msg.IsAlert ? ".alert" : "") + ".msg"));
            return ReadWriteResult.Success;
        }

        public ReadWriteResult Receive(Message msg) { return Receive(msg, InfiniteTimeout); }
        public ReadWriteResult Receive(Message msg, TimeSpan timeout) { return Receive(msg, (int)timeout.TotalMilliseconds); }
        public ReadWriteResult Receive(Message msg, int timeoutMs)
        {
            if (closed) return ReadWriteResult.InvalidHandle;
            byte[] got = null;
            bool alert = false;
            Func<bool> take = () =>
            {
                foreach (string f in Pending())
                {
                    string claimed = f + "." + System.Diagnostics.Process.GetCurrentProcess().Id + ".taken";
                    try { File.Move(f, claimed); }
                    catch (IOException) { continue; }
                    got = File.ReadAllBytes(claimed);
                    alert = f.EndsWith(".alert.msg");
                    File.Delete(claimed);
                    return true;
                }
                return false;
            };
            if (!Wait(timeoutMs, take, () => closed))
                return closed ? ReadWriteResult.Aborted : ReadWriteResult.Timeout;
            msg.MessageBytes = got;
            msg.IsAlert = alert;
            return ReadWriteResult.Success;
        }

        public void Purge()
        {
            foreach (string f in Pending()) try { File.Delete(f); } catch (IOException) { }
        }

        public void Close()
        {
            if (closed) return;
            closed = true;
            if (readerMark != null) try { File.Delete(readerMark); } catch (IOException) { }
        }
    }
}
