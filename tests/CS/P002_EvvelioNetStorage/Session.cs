/*
 * Wraps an IStorageProvider for the storage tests so it is created and called as in a desktop
 * program: on one shared background thread that owns a hidden WinForms control and runs a message
 * loop. Run marshals calls onto that thread with Control.Invoke. The provider's complete, error
 * and canceled events are queued with their kind, and Next reads them in order with a timeout.
 * Server starts a Python server with a prepared folder and waits until its port accepts
 * connections.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;
using Evvelio.Net.Storage;
using Xunit;

namespace CSTests.P002_EvvelioNetStorage
{
    /// <summary>
    /// A provider as a program holds it: made on an interface thread with a message loop, its
    /// events collected in order.
    /// </summary>
    public class Session
    {
        /// <summary>
        /// One control for all sessions in the process, created by the first Run and never
        /// replaced.
        /// </summary>
        private static Control ui;
        private readonly BlockingCollection<Tuple<string, OperationEventArgs>> events = new BlockingCollection<Tuple<string, OperationEventArgs>>();

        public IStorageProvider Provider;
        public readonly List<long> Progress = new List<long>();
        public bool CancelOnProgress;

        public Session(StorageProviderType type)
        {
            Provider = Run(() => StorageProviderFactory.GetProvider(type));
            Provider.OperationComplete += (s, e) => events.Add(Tuple.Create("complete", e));
            Provider.OperationError += (s, e) => events.Add(Tuple.Create("error", e));
            Provider.OperationCanceled += (s, e) => events.Add(Tuple.Create("canceled", e));
            // Each progress event records its byte count and sets Cancel from CancelOnProgress, so
            // when that is true the first progress event asks to cancel.
            Provider.OperationProgress += (s, e) =>
            {
                Progress.Add(((OperationProgressEventArgs)e).Bytes);
                ((OperationProgressEventArgs)e).Cancel = CancelOnProgress;
            };
        }

        public static T Run<T>(Func<T> f)
        {
            // The lock makes sure only one interface thread starts, even if several sessions are
            // built at once.
            lock (typeof(Session))
            {
                if (ui == null)
                {
                    var ready = new ManualResetEvent(false);
                    // Reading Handle creates the window handle on this thread before ready is set.
                    // Invoke needs that handle, and it ties the control to this thread, whose
                    // Application.Run then runs the invoked calls.
                    var t = new Thread(() => { ui = new Control(); IntPtr h = ui.Handle; ready.Set(); Application.Run(); });
                    t.IsBackground = true;
                    t.Start();
                    ready.WaitOne();
                }
            }
            try
            {
                // Invoke blocks until f has run on the interface thread and returns its result as
                // object, hence the cast.
                return (T)ui.Invoke(f);
            }
            catch (System.Reflection.TargetInvocationException e)
            {
                // Invoke wraps exceptions thrown by f, so unwrapping lets tests see the provider's
                // own exception, such as InvalidOperationException after Disconnect.
                throw e.InnerException;
            }
        }

        public void Do(Action<IStorageProvider> a)
        {
            Run(() => { a(Provider); return 0; });
        }

        /// <summary>The next event, which must be of this kind (complete, error, canceled) and operation.</summary>
        public T Next<T>(string kind, Operation operation) where T : OperationEventArgs
        {
            Tuple<string, OperationEventArgs> e;
            Assert.True(events.TryTake(out e, 30000), "no event for " + operation);
            Assert.Equal(kind + " " + operation, e.Item1 + " " + e.Item2.Operation);
            return Assert.IsAssignableFrom<T>(e.Item2);
        }

        public OperationEntryEventArgs Done(Operation operation)
        {
            return Next<OperationEntryEventArgs>("complete", operation);
        }

        public OperationErrorEventArgs Failed(Operation operation)
        {
            return Next<OperationErrorEventArgs>("error", operation);
        }

        public static string[] Names(Entry folder)
        {
            return folder.Children.Select(c => c.ToString()).ToArray();
        }

        public static Entry Child(Entry folder, string name)
        {
            return folder.Children.First(c => c.ToString() == name);
        }
    }

    /// <summary>A server process on 127.0.0.1 with its own folder of files, ended at disposal.</summary>
    public class Server : IDisposable
    {
        /// <summary>
        /// A new GUID gives each server its own folder under the temp path, and Local sits beside
        /// it with "-local" appended.
        /// </summary>
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "p002-" + Guid.NewGuid().ToString("N"));
        public readonly string Local;
        private readonly Process process;

        public Server(int port, string arguments)
        {
            Local = Folder + "-local";
            Directory.CreateDirectory(Path.Combine(Folder, "docs"));
            Directory.CreateDirectory(Local);
            File.WriteAllText(Path.Combine(Folder, "docs", "a.txt"), "alpha");
            File.WriteAllText(Path.Combine(Folder, "letter.txt"), "Dear Sir");
            File.WriteAllBytes(Path.Combine(Folder, "big.bin"), new byte[16 << 20]);
            process = Process.Start(new ProcessStartInfo("/usr/bin/python3", string.Format(arguments, port, Folder))
            {
                UseShellExecute = false,
                RedirectStandardError = true,
                RedirectStandardOutput = true
            });
            // Both streams are redirected and read asynchronously so the process never blocks on a
            // full pipe; error lines are discarded.
            process.ErrorDataReceived += (s, e) => { };
            process.BeginErrorReadLine();
            process.BeginOutputReadLine();
            // Tries up to 100 connects, 100 ms apart, about ten seconds in all, before giving up.
            for (int i = 0; i < 100; i++)
            {
                try { new TcpClient("127.0.0.1", port).Close(); return; }
                catch (SocketException) { Thread.Sleep(100); }
            }
            throw new Exception("server on port " + port + " did not start");
        }

        public string Remote(string path)
        {
            return Path.Combine(Folder, path);
        }

        public void Dispose()
        {
            // Kill throws InvalidOperationException if the process has already exited; ignoring it
            // lets the folders still be deleted.
            try { process.Kill(); } catch (InvalidOperationException) { }
            Directory.Delete(Folder, true);
            Directory.Delete(Local, true);
        }
    }
}
