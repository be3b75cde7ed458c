/*
 * Builds a private copy of the search site for the test collection: copies out/Web into a fresh
 * folder, points its web.config at a new 19-document index, writes an evaluation licence, and
 * starts serve.sh on a free port, waiting until Default.aspx answers. Tests then fetch pages
 * through Get and may rewrite the licence through WriteLicense; Dispose stops the server and
 * deletes the folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading;
using Lucene.Net.Analysis.Standard;
using Lucene.Net.Documents;
using Lucene.Net.Index;
using Lucene.Net.Store;
using Lucene.Net.Util;
using PELVIFEN.Server.Configuration;
using PELVIFEN.Utils.Text;
using Xunit;

namespace PELVIFEN.Tests
{
    /// <summary>
    /// A copy of the install folder's Web/ with its index and config.xml, served by the README's
    /// command (005_PELVIFENWeb/src/serve.sh: nginx and Mono's FastCGI server).
    /// </summary>
    public class SearchSite : IDisposable
    {
        public readonly string Folder = TestPaths.NewFolder();
        public readonly string IndexPath;
        public readonly string Url;
        private readonly Process server;

        public SearchSite()
        {
            // Folder already exists, so cp -r puts the copy at Folder/Web.
            TestPaths.Run("cp", "-r " + Path.Combine(TestPaths.Out, "Web") + " " + Folder);
            IndexPath = Path.Combine(Folder, "index");
            string webConfig = Path.Combine(Folder, "Web", "web.config");
            // Rewrites only the indexPath setting's value to this copy's index, leaving the rest
            // of web.config as it was.
            File.WriteAllText(webConfig, Regex.Replace(File.ReadAllText(webConfig), "key=\"indexPath\" value=\"[^\"]*\"", "key=\"indexPath\" value=\"" + IndexPath + "\""));
            WriteIndex();
            WriteLicense("5000", DateTime.Today.AddDays(15));

            // Binding to port 0 lets the OS pick a free port, which is read and released for
            // serve.sh to take.
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            server = Process.Start(new ProcessStartInfo("sh", Path.Combine(TestPaths.Root, "005_PELVIFENWeb", "src", "serve.sh") + " " + Path.Combine(Folder, "Web") + " " + port) { UseShellExecute = false });
            Url = "http://127.0.0.1:" + port + "/";
            // Retries every 500 ms until Get succeeds, Get throwing on a failed connection or a
            // non-200 status; the 121st failure, after about a minute, is rethrown.
            for (int i = 0; ; i++)
                try { Get("Default.aspx"); break; }
                catch (Exception) { if (i == 120) throw; Thread.Sleep(500); }
        }

        private void WriteIndex()
        {
            using (IndexWriter writer = new IndexWriter(FSDirectory.Open(IndexPath), new IndexWriterConfig(LuceneVersion.LUCENE_48, new StandardAnalyzer(LuceneVersion.LUCENE_48))))
            {
                // The rules name the user who searches: anonymous here, whose AUTH_USER is empty.
                for (int i = 1; i <= 12; i++)
                    Add(writer, "report" + i, "txt", "alpha quarterly figures", "ALLOW");
                Add(writer, "budget", "rtf", "beta budget plan", "ALLOW");
                Add(writer, "minutes", "txt", "beta meeting minutes", "ALLOW");
                Add(writer, "memo", "txt", "beta memo", "ALLOW");
                Add(writer, "R&D budget", "txt", "beta research", "ALLOW");
                Add(writer, "notice", "txt", "gamma public notice", "ALLOW");
                // Each rule becomes its own ACCESSRULE value, so this document holds both ALLOW
                // and DENY.
                Add(writer, "secret", "txt", "gamma private notice", "ALLOW", "DENY");
                // StringField is not analysed, so this stays one term that is not the plain ALLOW.
                Add(writer, "draft", "txt", "gamma draft notice", "ALLOWsomeone");
            }
        }

        private static void Add(IndexWriter writer, string name, string extension, string body, params string[] accessRules)
        {
            Document doc = new Document();
            doc.Add(new TextField("name", name, Field.Store.YES));
            doc.Add(new StringField("extension", extension, Field.Store.YES));
            // The stored path is /docs/NAME.EXT, which the result page shows and links.
            doc.Add(new StringField("fullname", "/docs/" + name + "." + extension, Field.Store.YES));
            doc.Add(new TextField("body", body, Field.Store.YES));
            doc.Add(new TextField("fts", name + " " + body, Field.Store.NO));
            foreach (string accessRule in accessRules)
                doc.Add(new StringField("ACCESSRULE", accessRule, Field.Store.YES));
            // Without an analyzer argument the writer's StandardAnalyzer is used.
            writer.AddDocument(doc);
        }

        /// <summary>
        /// Writes config.xml beside Web/ with an evaluation licence, as the installer does.
        /// </summary>
        public void WriteLicense(string documents, DateTime expires)
        {
            IndexerConfig config = new IndexerConfig();
            config.licenseDetails = new License();
            config.licenseDetails.setLicenseType("Eval");
            config.licenseDetails.setLicensedDocuments(documents);
            config.licenseDetails.setLicenseExpires(DateTimeUtil.toDateString(expires));
            // Each call overwrites the whole file, with only the licence set.
            config.Save(Path.Combine(Folder, "config.xml"));
        }

        public string Get(string pathAndQuery)
        {
            using (HttpClient client = new HttpClient())
            {
                HttpResponseMessage response = client.GetAsync(Url + pathAndQuery).Result;
                Assert.Equal(HttpStatusCode.OK, response.StatusCode);
                return response.Content.ReadAsStringAsync().Result;
            }
        }

        public void Dispose()
        {
            // Sends SIGTERM to the sh process started above, waits for it, then deletes the copy
            // with its index and config.xml.
            TestPaths.Run("kill", "-TERM " + server.Id);
            server.WaitForExit();
            System.IO.Directory.Delete(Folder, true);
        }
    }

    /// <summary>
    /// Ties the collection name to SearchSite, so xUnit builds one site for all its tests and
    /// disposes it after the last one.
    /// </summary>
    [CollectionDefinition("search site")]
    public class SearchSiteCollection : ICollectionFixture<SearchSite> { }
}
