using System;
using System.IO;
using System.Linq;
using Evvelio.Net.Storage;
using Evvelio.Net.Storage.Ftp;
using Xunit;

namespace CSTests.P002_EvvelioNetStorage
{
    public class FtpServer : Server
    {
        /// <summary>
        /// When Server formats the arguments, {0} becomes the port and {1} the served folder.
        /// </summary>
        public FtpServer() : base(10202, "-m pyftpdlib -i 127.0.0.1 -p {0} -r 10210-10249 -w -u user -P 12345 -d {1}") { }
    }

    /// <summary>The FTP provider against pyftpdlib on 127.0.0.1.</summary>
    public class FtpTests : IClassFixture<FtpServer>
    {
        private readonly FtpServer server;
        private readonly Session s = new Session(StorageProviderType.FTP);

        public FtpTests(FtpServer server)
        {
            this.server = server;
        }

        private Entry Connect(string password = "12345")
        {
            s.Do(p => p.Connect(new FtpCredentials { ServerAddress = "127.0.0.1", Port = 10202, Username = "user", Password = password }));
            return s.Done(Operation.Connect).Entry;
        }

        [Fact]
        public void Connect_lists_the_root_and_disconnect_ends_the_session()
        {
            Entry root = Connect();
            Assert.Equal("/", root.Path);
            Assert.Equal(new[] { "docs", "big.bin" }, Session.Names(root).Take(2));
            Assert.Equal(8, Session.Child(root, "letter.txt").Size);

            s.Do(p => p.Disconnect());
            // Disconnect returns the provider to Idle, and later calls throw
            // InvalidOperationException from Do.
            Assert.Equal(StorageProviderState.Idle, s.Provider.State);
            Assert.Throws<InvalidOperationException>(() => s.Do(p => p.Refresh()));
        }

        [Fact]
        public void Browses_into_a_folder_to_the_parent_and_to_the_root()
        {
            Entry root = Connect();
            s.Do(p => p.ChangeFolder(Session.Child(root, "docs")));
            Entry docs = s.Done(Operation.ChangeFolder).Entry;
            Assert.Equal("/docs", docs.Path);
            Assert.Equal(new[] { "a.txt" }, Session.Names(docs));

            s.Do(p => p.JumpToParent());
            Assert.Same(root, s.Done(Operation.ChangeFolder).Entry);
            s.Do(p => p.ChangeFolder(docs));
            // This event must be taken here, or the next Done would read it instead of the jump to
            // the root.
            s.Done(Operation.ChangeFolder);
            s.Do(p => p.JumpToRoot());
            Assert.Same(root, s.Done(Operation.ChangeFolder).Entry);
            // Refresh reports as RefreshFolder and lists the root again.
            s.Do(p => p.Refresh());
            Assert.Contains("letter.txt", Session.Names(s.Done(Operation.RefreshFolder).Entry));
        }

        [Fact]
        public void Creates_renames_and_deletes_a_folder()
        {
            Connect();
            s.Do(p => p.CreateFolder("Neu"));
            // CreateFolder completes with the parent folder, where the new entry is looked up by
            // name.
            Entry folder = Session.Child(s.Done(Operation.CreateFolder).Entry, "Neu");
            Assert.True(folder.IsFolder && Directory.Exists(server.Remote("Neu")));

            s.Do(p => p.RenameEntry(folder, "Alt"));
            // RenameEntry also completes with the parent, and the old name must be gone from
            // CurrentFolder.
            Entry renamed = Session.Child(s.Done(Operation.RenameEntry).Entry, "Alt");
            Assert.True(Directory.Exists(server.Remote("Alt")));
            Assert.DoesNotContain("Neu", Session.Names(s.Provider.CurrentFolder));

            s.Do(p => p.DeleteEntry(renamed));
            Assert.DoesNotContain("Alt", Session.Names(s.Done(Operation.DeleteEntry).Entry));
            Assert.False(Directory.Exists(server.Remote("Alt")));
        }

        [Fact]
        public void Uploads_and_downloads_a_file_with_progress()
        {
            string up = Path.Combine(server.Local, "up.txt");
            File.WriteAllText(up, new string('x', 3000));
            Entry root = Connect();
            s.Do(p => p.UploadFile(up));
            Assert.Contains("up.txt", Session.Names(s.Done(Operation.Upload).Entry));
            Assert.Equal(File.ReadAllText(up), File.ReadAllText(server.Remote("up.txt")));
            // A value of 2048 must be among the progress reports for the 3000-byte file.
            Assert.Contains(2048L, s.Progress);

            // Progress keeps its values across operations, so it is cleared before the download's
            // reports are checked.
            s.Progress.Clear();
            string dl = Path.Combine(server.Local, "dl");
            s.Do(p => p.DownloadFile(Session.Child(root, "letter.txt"), dl));
            s.Next<OperationEventArgs>("complete", Operation.Download);
            Assert.Equal("Dear Sir", File.ReadAllText(Path.Combine(dl, "letter.txt")));
            Assert.Contains(0L, s.Progress);
        }

        [Fact]
        public void A_cancelled_download_is_reported_as_cancelled()
        {
            Entry root = Connect();
            s.CancelOnProgress = true;
            s.Do(p => p.DownloadFile(Session.Child(root, "big.bin"), server.Local));
            s.Next<OperationErrorEventArgs>("canceled", Operation.Download);
            // The cancel must stop the transfer before all 16 << 20 bytes, 16 MiB, reach the local
            // file.
            Assert.True(new FileInfo(Path.Combine(server.Local, "big.bin")).Length < 16 << 20);
        }

        [Fact]
        public void A_bad_login_and_a_missing_file_are_errors()
        {
            // A separate Session keeps the failed connect away from the class's own provider.
            var e = new Session(StorageProviderType.FTP);
            e.Do(p => p.Connect(new FtpCredentials { ServerAddress = "127.0.0.1", Port = 10202, Username = "user", Password = "wrong" }));
            Assert.Equal(Error.NotLoggedIn, e.Failed(Operation.Connect).Error);

            File.WriteAllText(server.Remote("gone.txt"), "x");
            Entry root = Connect();
            File.Delete(server.Remote("gone.txt"));
            s.Do(p => p.DownloadFile(Session.Child(root, "gone.txt"), server.Local));
            // The file was removed after the listing, so both download and delete fail with
            // FileUnavailable.
            Assert.Equal(Error.FileUnavailable, s.Failed(Operation.Download).Error);
            s.Do(p => p.DeleteEntry(Session.Child(root, "gone.txt")));
            Assert.Equal(Error.FileUnavailable, s.Failed(Operation.DeleteEntry).Error);
        }
    }
}
