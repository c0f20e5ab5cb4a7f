/*
 * End-to-end tests drive a running site over HTTP and then check both its pages and the files it
 * writes on disk. Browser wraps one HttpClient with its own cookie jar and no redirect following,
 * so each instance is one session and tests can assert on 302 responses and their Location
 * headers. Every request passes through Send, which waits out the trial reminder page and retries.
 * Home starts a session and finds that session's folder, so tests call it before making folders
 * inside it. All test classes share the Site collection, so UploadDirCleanup snapshots the upload
 * folder before them and deletes everything new afterwards.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using Xunit;

namespace VB.Tests
{
    // A browser with a session of its own, against the site that host/start.sh runs.
    public class Browser
    {
        /// <summary>
        /// SITE_URL overrides the base address; the static field reads it once per process.
        /// </summary>
        public static readonly string Url = Environment.GetEnvironmentVariable("SITE_URL") ?? "http://127.0.0.1:8080";
        /// <summary>
        /// The path is resolved from the test binaries' folder, so the tests must run from inside
        /// the repository tree.
        /// </summary>
        static readonly string Repo = FindRepo(AppDomain.CurrentDomain.BaseDirectory);
        public static readonly string UploadDir = Path.Combine(Repo, "002_VB", "src", "uploadDir");
        public static readonly string Briefcase = Path.Combine(Repo, "run", "c:", "Briefcase");

        /// <summary>
        /// Turning off redirects lets tests see Found responses. The per-instance cookie container
        /// keeps each Browser's session separate.
        /// </summary>
        readonly HttpClient client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer(), AllowAutoRedirect = false }) { BaseAddress = new Uri(Url) };

        /// <summary>
        /// Walks up one parent at a time until a folder contains 002_VB. TrimEnd('/') drops a
        /// trailing slash so that GetDirectoryName yields the parent and not the same folder. If no
        /// ancestor matches, the parent becomes null and Path.Combine throws.
        /// </summary>
        static string FindRepo(string dir) => Directory.Exists(Path.Combine(dir, "002_VB")) ? dir : FindRepo(Path.GetDirectoryName(dir.TrimEnd('/')));

        // A page that shows the trial reminder is refreshed once its minute has passed, as the reminder asks.
        HttpResponseMessage Send(Func<HttpRequestMessage> request)
        {
            while (true)
            {
                // Send takes a factory because an HttpRequestMessage can be sent only once, so
                // each retry builds a fresh one.
                var response = client.SendAsync(request()).Result;
                // SendAsync buffers the body by default, so callers can still read the returned
                // response after this check.
                if (!response.Content.ReadAsStringAsync().Result.Contains("Trial Edition Reminder")) return response;
                // Sleeps until one second past the next minute. For example, at 12:00:45 it waits
                // (61 - 45) * 1000 = 16000 ms, which is 12:01:01.
                Thread.Sleep((61 - DateTime.Now.Second) * 1000);
            }
        }

        public HttpResponseMessage Get(string path) => Send(() => new HttpRequestMessage(HttpMethod.Get, path));

        public string Text(string path)
        {
            var response = Get(path);
            // Because redirects are not followed, a redirect also fails this assertion.
            Assert.Equal(HttpStatusCode.OK, response.StatusCode);
            return response.Content.ReadAsStringAsync().Result;
        }

        public HttpResponseMessage PostFile(string path, string name, byte[] bytes) => Send(() =>
        {
            var file = new ByteArrayContent(bytes);
            // The form field is named FILE, and both names are wrapped in quotes as a browser's
            // multipart header has them.
            file.Headers.ContentDisposition = new ContentDispositionHeaderValue("form-data") { Name = "\"FILE\"", FileName = "\"" + name + "\"" };
            var form = new MultipartFormDataContent { file };
            return new HttpRequestMessage(HttpMethod.Post, path) { Content = form };
        });

        // The session's own folder, where MultiAFForm starts a new visitor: found by a file uploaded there.
        public string Home()
        {
            Text("/MultiAFForm.aspx");
            // A fresh GUID keeps the search below from matching another test's file. Single throws
            // if the upload landed nowhere or in more than one place.
            string marker = "home-" + Guid.NewGuid().ToString("N") + ".txt";
            PostFile("/Upload.aspx", marker, new byte[0]);
            string saved = Directory.GetFiles(UploadDir, marker, SearchOption.AllDirectories).Single();
            // Removing the marker leaves the folder holding only what the test adds.
            File.Delete(saved);
            return Path.GetDirectoryName(saved);
        }

        // A new folder in the parent holding the given files, each with its name as content.
        public static string NewFolder(string parent, params string[] files)
        {
            // Eight hex digits from a GUID keep names distinct among tests that share the upload
            // folder. Only the bare name is returned, since pages show it between > and <.
            string name = "t" + Guid.NewGuid().ToString("N").Substring(0, 8);
            string folder = Path.Combine(parent, name);
            Directory.CreateDirectory(folder);
            foreach (var f in files) File.WriteAllText(Path.Combine(folder, f), f);
            return name;
        }
    }

    // Removes what the page tests made in the upload folder: their folders and the sessions' own.
    public class UploadDirCleanup : IDisposable
    {
        /// <summary>
        /// The snapshot is taken when xUnit builds the fixture, before the first test in the
        /// collection runs.
        /// </summary>
        readonly string[] before = Directory.GetFileSystemEntries(Browser.UploadDir);

        public void Dispose()
        {
            // Any entry not in the snapshot is removed, and folders are removed recursively.
            foreach (var made in Directory.GetFileSystemEntries(Browser.UploadDir).Except(before))
                if (Directory.Exists(made)) Directory.Delete(made, true); else File.Delete(made);
        }
    }

    /// <summary>
    /// Sharing one collection puts every page test under a single cleanup. As xUnit does within a
    /// collection, it also runs them one after another.
    /// </summary>
    [CollectionDefinition("Site")]
    public class SiteCollection : ICollectionFixture<UploadDirCleanup> { }

    [Collection("Site")]
    public class MultiAFFormTests
    {
        [Fact]
        public void ListsTheSessionsOwnFolderAndNotAnotherVisitors()
        {
            // This folder is made at the upload root, outside the session's folder, so the page
            // must not list it.
            string other = Browser.NewFolder(Browser.UploadDir);
            var b = new Browser();
            string name = Browser.NewFolder(b.Home());
            string page = b.Text("/MultiAFForm.aspx");
            Assert.Contains(">" + name + "<", page);
            Assert.DoesNotContain(">" + other + "<", page);
        }

        [Fact]
        public void StepsIntoAFolderAndDownloadsAFile()
        {
            var b = new Browser();
            string name = Browser.NewFolder(b.Home(), "in.txt");
            // The action names an item and its kind after "::". Stepping into the folder lets the
            // next request address in.txt by its bare name.
            Assert.Contains(">in.txt<", b.Text("/MultiAFForm.aspx?action=" + name + "::Directory"));
            var download = b.Get("/MultiAFForm.aspx?action=in.txt::File");
            Assert.Equal("in.txt", download.Content.ReadAsStringAsync().Result);
            Assert.Equal("text/plain", download.Content.Headers.ContentType.MediaType);
        }

        [Fact]
        public void ADownloadOutsideTheUploadRootIsRefused()
        {
            var b = new Browser();
            b.Text("/MultiAFForm.aspx");
            // "../web.config" climbs above the upload root. The page should show the root listing
            // instead of the file's contents.
            string page = b.Text("/MultiAFForm.aspx?action=../web.config::File");
            Assert.DoesNotContain("<configuration>", page);
            Assert.Contains("Root folder", page);
        }

        [Fact]
        public void TheRootActionListsTheSessionsOwnFolder()
        {
            var b = new Browser();
            string home = b.Home();
            // Session folders sit directly inside the upload folder.
            Assert.Equal(Browser.UploadDir, Path.GetDirectoryName(home));
            string name = Browser.NewFolder(home);
            b.Text("/MultiAFForm.aspx?action=" + name + "::Directory");
            Assert.Contains(">" + name + "<", b.Text("/MultiAFForm.aspx?action=uploadDir::root"));
        }

        [Fact]
        public void ZipArchivesTheCurrentFolder()
        {
            var b = new Browser();
            string home = b.Home();
            string name = Browser.NewFolder(home, "a.txt", "b.txt");
            b.Text("/MultiAFForm.aspx?action=" + name + "::Directory");
            // Zip acts on the folder chosen by the previous request and answers with a redirect
            // back to the page.
            var response = b.Get("/MultiAFForm.aspx?action=zip::root");
            Assert.Equal(HttpStatusCode.Found, response.StatusCode);
            Assert.EndsWith("/MultiAFForm.aspx", response.Headers.Location.OriginalString);
            using (var zip = ZipFile.OpenRead(Path.Combine(home, name, "myzip.zip")))
                Assert.Equal(new[] { "a.txt", "b.txt" }, zip.Entries.Select(e => e.FullName).OrderBy(n => n));
        }

        [Fact]
        public void UploadSavesIntoTheCurrentFolderAndReturns()
        {
            var b = new Browser();
            string home = b.Home();
            string name = Browser.NewFolder(home);
            b.Text("/MultiAFForm.aspx?action=" + name + "::Directory");
            var response = b.PostFile("/Upload.aspx", "up.txt", Encoding.ASCII.GetBytes("uploaded"));
            Assert.Equal(HttpStatusCode.Found, response.StatusCode);
            // The Location is compared exactly, including its relative form.
            Assert.Equal("MultiAFForm.aspx?action=uploadDir::root", response.Headers.Location.OriginalString);
            Assert.Equal("uploaded", File.ReadAllText(Path.Combine(home, name, "up.txt")));
        }
    }

    [Collection("Site")]
    public class OtherPageTests
    {
        [Fact]
        public void MultiAFFormJVMListsTheUploadRoot()
        {
            // The folder is made at the upload root, which this page lists instead of a session
            // folder.
            string name = Browser.NewFolder(Browser.UploadDir);
            var b = new Browser();
            b.Text("/MultiAFFormJVM.aspx");
            Assert.Contains(">" + name + "<", b.Text("/MultiAFFormJVM.aspx?action=uploadDir::root"));
        }

        [Fact]
        public void UploadArchiveAddsTheFileToTheUsersZip()
        {
            string name = "z" + Guid.NewGuid().ToString("N").Substring(0, 8) + ".txt";
            var response = new Browser().PostFile("/UploadArchive.aspx?ACTION=post", name, Encoding.ASCII.GetBytes("zipped"));
            Assert.Equal(HttpStatusCode.Found, response.StatusCode);
            Assert.EndsWith("/AFArchive.aspx", response.Headers.Location.OriginalString);
            using (var zip = ZipFile.OpenRead(Path.Combine(Browser.Briefcase, "asft.zip")))
                Assert.Equal(6, zip.GetEntry(name).Length);
        }

        [Fact]
        public void UploadDBWithoutAnActionReturnsToAFDBase()
        {
            var response = new Browser().Get("/UploadDB.aspx");
            Assert.Equal(HttpStatusCode.Found, response.StatusCode);
            Assert.EndsWith("/AFDBase.aspx", response.Headers.Location.OriginalString);
            // A second Browser, with a fresh session, checks that AFDBase links to the upload
            // action.
            Assert.Contains("UploadDB.aspx?ACTION=POST", new Browser().Text("/AFDBase.aspx"));
        }

        [Fact]
        public void WebForm1Renders()
        {
            Assert.Contains("<form", new Browser().Text("/WebForm1.aspx"));
        }
    }
}
