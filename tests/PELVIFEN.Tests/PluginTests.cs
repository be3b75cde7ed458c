/*
 * Loads the RTF and text parser plug-ins from out/ and checks what each reports and extracts, then
 * runs the example Indexer.exe under Mono over a small folder and reads the index it writes to
 * check the stored fields. Loading works as the host does: reflection finds the implementing type
 * and Activator builds it with its parameterless constructor.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Lucene.Net.Index;
using Lucene.Net.Search;
using Lucene.Net.Store;
using PELVIFEN.Plugin;
using Xunit;

namespace PELVIFEN.Tests
{
    /// <summary>
    /// The plug-ins as the indexer uses them: loaded from the install folder, called through
    /// IParserPlugin. RichTextBox needs a display (Xvfb).
    /// </summary>
    public class PluginTests
    {
        /// <summary>
        /// A minimal RTF document whose text, once the font table and control words are dropped,
        /// reads "Quarterly bold figures".
        /// </summary>
        private const string Rtf = @"{\rtf1\ansi{\fonttbl\f0\fswiss Helvetica;}\f0\pard Quarterly {\b bold} figures\par}";

        private static IParserPlugin Load(string assembly)
        {
            // Single throws unless exactly one type in the assembly is assignable to
            // IParserPlugin, so a plug-in DLL with two implementations fails here.
            Type type = Assembly.LoadFrom(Path.Combine(TestPaths.Out, assembly)).GetTypes().Single(t => typeof(IParserPlugin).IsAssignableFrom(t));
            return (IParserPlugin)Activator.CreateInstance(type);
        }

        private static string WriteFile(string folder, string name, string text)
        {
            string path = Path.Combine(folder, name);
            File.WriteAllText(path, text);
            return path;
        }

        [Fact]
        public void RtfPluginGivesPlainTextAndNothingForOtherFiles()
        {
            string folder = TestPaths.NewFolder();
            IParserPlugin rtf = Load("PELVIFEN.Plugin.RTF.dll");

            Assert.Equal(new[] { ".rtf" }, rtf.Extensions);
            Assert.Equal("Quarterly bold figures", rtf.Extract(WriteFile(folder, "report.rtf", Rtf)).Trim());
            // Text that is not RTF yields an empty string rather than an exception.
            Assert.Equal("", rtf.Extract(WriteFile(folder, "plain.rtf", "not rich text")));
        }

        [Fact]
        public void TextPluginHandlesTheExtensionsOfItsSettingsFile()
        {
            string folder = TestPaths.NewFolder();
            IParserPlugin text = Load("PELVIFEN.Plugin.Text.dll");

            Assert.Equal(new[] { ".txt", ".csv", ".log" }, text.Extensions);
            Assert.Equal("meeting notes\n", text.Extract(WriteFile(folder, "notes.txt", "meeting notes\n")));
            // A .log file with this content gives a single space, not its text.
            Assert.Equal(" ", text.Extract(WriteFile(folder, "server.log", "excluded")));
        }

        [Fact]
        public void ExampleHostIndexesAFolderThroughThePlugins()
        {
            string docs = TestPaths.NewFolder(), index = Path.Combine(TestPaths.NewFolder(), "index");
            WriteFile(docs, "report.rtf", Rtf);
            WriteFile(docs, "notes.txt", "meeting notes");
            WriteFile(docs, "image.bmp", "no plug-in");

            // Arguments follow Indexer's usage: index folder, folder to walk, then each plug-in
            // DLL; Run throws if the program exits non-zero.
            TestPaths.Run("mono", string.Join(" ", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Indexer.exe"), index, docs,
                Path.Combine(TestPaths.Out, "PELVIFEN.Plugin.RTF.dll"), Path.Combine(TestPaths.Out, "PELVIFEN.Plugin.Text.dll")));

            using (DirectoryReader reader = DirectoryReader.Open(FSDirectory.Open(index)))
            {
                IndexSearcher searcher = new IndexSearcher(reader);
                // Only two of the three files have a plug-in for their extension; image.bmp is
                // skipped.
                Assert.Equal(2, reader.NumDocs);
                // TermQuery skips analysis, so the term is given lower case as StandardAnalyzer
                // indexed it; "bold" occurs only in the RTF text.
                ScoreDoc hit = Assert.Single(searcher.Search(new TermQuery(new Term("fts", "bold")), 10).ScoreDocs);
                Lucene.Net.Documents.Document doc = searcher.Doc(hit.Doc);
                Assert.Equal("report", doc.Get("name"));
                Assert.Equal("rtf", doc.Get("extension"));
                Assert.Equal(Path.Combine(docs, "report.rtf"), doc.Get("fullname"));
                Assert.Equal("Quarterly bold figures", doc.Get("body").Trim());
                Assert.Equal("ALLOW", doc.Get("ACCESSRULE"));
                Assert.Single(searcher.Search(new TermQuery(new Term("fts", "notes")), 10).ScoreDocs);
            }
        }
    }
}
