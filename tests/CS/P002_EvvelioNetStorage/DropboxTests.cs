/*
 * Runs the Dropbox storage provider through a Session against a local Python server on port 10200,
 * which serves the files Server creates. Each default connect first gets an access token through
 * Allow, which walks the OAuth flow as a user would: it gets a request token and an authorize
 * page, posts the allow form, then exchanges the token. Tests issue each provider call through
 * Session.Do and then take the matching event in order. xUnit shares one DropboxServer across the
 * class but builds a new DropboxTests, and so a new Session, for every test, so server files
 * changed by one test remain for the next.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using Evvelio.Net.OAuth;
using Evvelio.Net.Storage;
using Evvelio.Net.Storage.Dropbox;
using Xunit;

namespace CSTests.P002_EvvelioNetStorage
{
    public class DropboxServer : Server
    {
        public DropboxServer() : base(10200, "../stubs/servers/dropbox/dropbox.py --port {0} --folder {1} --app appkey appsecret") { }

        /// <summary>The app's access token, allowed on the authorize page as the user does.</summary>
        public OAuthToken Allow()
        {
            var auth = new DropboxAuthorization("appkey", "appsecret", "de-DE");
            OAuthToken token = null;
            // The request token comes back through the ref parameter and is used by every later
            // step.
            Uri page = auth.BuildAuthorizeUri(ref token);
            // Exchanging the token before the allow form is posted must fail with WebException.
            Assert.Throws<WebException>(() => auth.RequestAccessToken(token));
            // GetLeftPart drops the query string, so the form goes to the page's path with the
            // token and the allow value in the body.
            new WebClient().UploadString(page.GetLeftPart(UriPartial.Path), "oauth_token=" + token.Token + "&allow_access=Allow");
            return auth.RequestAccessToken(token);
        }
    }

    /// <summary>The Dropbox provider against the stand-in stubs/servers/dropbox.</summary>
    public class DropboxTests : IClassFixture<DropboxServer>
    {
        private readonly DropboxServer server;
        private readonly Session s = new Session(StorageProviderType.Dropbox);

        public DropboxTests(DropboxServer server)
        {
            this.server = server;
        }

        private Entry Connect(OAuthToken token = null)
        {
            s.Do(p => p.Connect(new DropboxCredentials { Token = token ?? server.Allow(), AppKey = "appkey", AppSecret = "appsecret", Culture = new CultureInfo("de-DE") }));
            // Only a connect that used Allow waits for the completion and returns the root. A
            // caller passing its own token must take the event itself, as the bad-token test does
            // with Failed.
            return token == null ? s.Done(Operation.Connect).Entry : null;
        }

        [Fact]
        public void Connect_lists_the_root_and_disconnect_ends_the_session()
        {
            Entry root = Connect();
            // Only the first two names are checked, because other tests add files to the shared
            // folder.
            Assert.Equal(new[] { "docs", "big.bin" }, Session.Names(root).Take(2));
            Assert.Equal(8, Session.Child(root, "letter.txt").Size);
            Assert.Equal(DateTime.UtcNow.Date, Session.Child(root, "letter.txt").Date.Value.Date);

            s.Do(p => p.Disconnect());
            // After Disconnect, a call throws InvalidOperationException right out of Do instead of
            // raising an error event.
            Assert.Throws<InvalidOperationException>(() => s.Do(p => p.Refresh()));
        }

        [Fact]
        public void Browses_into_a_folder_to_the_parent_and_to_the_root()
        {
            Entry root = Connect();
            s.Do(p => p.ChangeFolder(Session.Child(root, "docs")));
            // Here ChangeFolder completes as a RefreshFolder event carrying the listed folder.
            Entry docs = s.Done(Operation.RefreshFolder).Entry;
            Assert.Equal(new[] { "a.txt" }, Session.Names(docs));

            s.Do(p => p.JumpToParent());
            Assert.Same(root, s.Done(Operation.ChangeFolder).Entry);
            s.Do(p => p.ChangeFolder(docs));
            s.Do(p => p.JumpToRoot());
            // Events queue in order, so the change into docs is taken first and the jump to the
            // root second.
            Assert.Same(docs, s.Done(Operation.ChangeFolder).Entry);
            Assert.Same(root, s.Done(Operation.ChangeFolder).Entry);
        }

        [Fact]
        public void Creates_renames_copies_moves_and_deletes()
        {
            File.WriteAllText(server.Remote("m.txt"), "moved");
            Entry root = Connect();
            s.Do(p => p.CreateFolder("Neu"));
            Entry folder = s.Done(Operation.CreateFolder).Entry;
            Assert.True(Directory.Exists(server.Remote("Neu")));

            s.Do(p => p.RenameEntry(folder, "Alt"));
            // A rename completes as a MoveEntry event here, not as RenameEntry.
            s.Next<OperationEventArgs>("complete", Operation.MoveEntry);
            Assert.True(Directory.Exists(server.Remote("Alt")));
            s.Do(p => p.ChangeFolder(Session.Child(root, "Alt")));
            Entry alt = s.Done(Operation.RefreshFolder).Entry;

            s.Do(p => p.CopyEntry(Session.Child(root, "letter.txt"), alt));
            Assert.Equal(new[] { "letter.txt" }, Session.Names(s.Done(Operation.CopyEntry).Entry));
            s.Do(p => p.MoveEntry(Session.Child(root, "m.txt"), alt));
            Assert.Equal(new[] { "letter.txt", "m.txt" }, Session.Names(s.Done(Operation.MoveEntry).Entry));
            Assert.Equal("moved", File.ReadAllText(server.Remote("Alt/m.txt")));
            Assert.Equal("Dear Sir", File.ReadAllText(server.Remote("letter.txt")));
            Assert.DoesNotContain("m.txt", Session.Names(root));

            s.Do(p => p.DeleteEntry(alt));
            Assert.DoesNotContain("Alt", Session.Names(s.Done(Operation.DeleteEntry).Entry));
            Assert.False(Directory.Exists(server.Remote("Alt")));
        }

        [Fact]
        public void Uploads_downloads_and_shares_a_file()
        {
            string up = Path.Combine(server.Local, "up.txt");
            File.WriteAllText(up, new string('x', 5000));
            Entry root = Connect();
            s.Do(p => p.UploadFile(up));
            Assert.Contains("up.txt", Session.Names(s.Done(Operation.Upload).Entry));
            Assert.Equal(File.ReadAllText(up), File.ReadAllText(server.Remote("up.txt")));
            Assert.Equal(5000L, s.Progress.Last());

            string dl = Path.Combine(server.Local, "dl");
            s.Do(p => p.DownloadFile(Session.Child(root, "letter.txt"), dl));
            // A download completes with plain OperationEventArgs rather than an entry event, so
            // Next is used directly.
            s.Next<OperationEventArgs>("complete", Operation.Download);
            Assert.Equal("Dear Sir", File.ReadAllText(Path.Combine(dl, "letter.txt")));

            s.Do(p => p.ShareLink(Session.Child(root, "letter.txt")));
            var link = s.Next<OperationUrlEventArgs>("complete", Operation.Share);
            Assert.Equal("Dear Sir", new WebClient().DownloadString(link.Url));
            Assert.NotNull(link.ExpiryDate);
        }

        [Fact]
        public void A_cancelled_download_is_reported_as_cancelled()
        {
            Entry root = Connect();
            // Setting Cancel on progress stops the 16 MiB download, which must then raise a
            // canceled event.
            s.CancelOnProgress = true;
            s.Do(p => p.DownloadFile(Session.Child(root, "big.bin"), server.Local));
            s.Next<OperationErrorEventArgs>("canceled", Operation.Download);
        }

        [Fact]
        public void A_bad_token_an_existing_folder_and_a_missing_file_are_errors()
        {
            Connect(new OAuthToken { Token = "x", Secret = "y" });
            Assert.Equal(Error.Unauthorized, s.Failed(Operation.Connect).Error);

            // The same provider connects again after the failed connect.
            File.WriteAllText(server.Remote("gone.txt"), "x");
            Entry root = Connect();
            // The file is deleted after the listing, so the provider still holds an Entry for it,
            // and the download fails with NotFound.
            File.Delete(server.Remote("gone.txt"));
            s.Do(p => p.DownloadFile(Session.Child(root, "gone.txt"), server.Local));
            Assert.Equal(Error.NotFound, s.Failed(Operation.Download).Error);
            s.Do(p => p.CreateFolder("docs"));
            // Server created "docs" at startup, so creating it again fails with AlreadyExists.
            Assert.Equal(Error.AlreadyExists, s.Failed(Operation.CreateFolder).Error);
        }
    }
}
