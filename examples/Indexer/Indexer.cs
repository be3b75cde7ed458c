using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using Lucene.Net.Analysis;
using Lucene.Net.Analysis.Standard;
using Lucene.Net.Documents;
using Lucene.Net.Index;
using Lucene.Net.Store;
using Lucene.Net.Util;
using PELVIFEN.Plugin;

namespace PELVIFEN.Examples
{
    /// <summary>
    /// Does the indexer's part for the parser plug-ins: loads them, walks a folder and adds a
    /// document with the fields the search page reads for each file that a plug-in handles.
    /// usage: Indexer.exe INDEX_FOLDER FOLDER PLUGIN.dll [PLUGIN.dll ...]
    /// </summary>
    public class Indexer
    {
        public static void Main(string[] args)
        {
            Dictionary<string, IParserPlugin> plugins = new Dictionary<string, IParserPlugin>();
            for (int i = 2; i < args.Length; i++)
                foreach (Type type in Assembly.LoadFrom(args[i]).GetTypes())
                    if (typeof(IParserPlugin).IsAssignableFrom(type) && !type.IsAbstract)
                    {
                        IParserPlugin plugin = (IParserPlugin)Activator.CreateInstance(type);
                        foreach (string extension in plugin.Extensions)
                            plugins[extension.ToLower()] = plugin;
                    }

            Analyzer standard = new StandardAnalyzer(LuceneVersion.LUCENE_48);
            IndexWriterConfig config = new IndexWriterConfig(LuceneVersion.LUCENE_48, standard);
            using (IndexWriter writer = new IndexWriter(FSDirectory.Open(args[0]), config))
            {
                foreach (string path in System.IO.Directory.GetFiles(args[1], "*", SearchOption.AllDirectories))
                {
                    FileInfo file = new FileInfo(path);
                    IParserPlugin plugin;
                    if (!plugins.TryGetValue(file.Extension.ToLower(), out plugin))
                        continue;
                    string name = Path.GetFileNameWithoutExtension(path);
                    string body = plugin.Extract(file.FullName);
                    Document doc = new Document();
                    doc.Add(new TextField("name", name, Field.Store.YES));
                    doc.Add(new StringField("extension", file.Extension.TrimStart('.').ToLower(), Field.Store.YES));
                    doc.Add(new StringField("fullname", file.FullName, Field.Store.YES));
                    doc.Add(new TextField("body", body, Field.Store.YES));
                    doc.Add(new TextField("fts", name + " " + body, Field.Store.NO));
                    // The page shows a document only to a user or group that an ALLOW rule names: this one
                    // names the anonymous user that serve.sh serves the page to, whose AUTH_USER is empty.
                    doc.Add(new StringField("ACCESSRULE", "ALLOW", Field.Store.YES));
                    // The plug-in's own analyzer, where it has one, else StandardAnalyzer.
                    writer.AddDocument(doc, plugin.Analyzer ?? standard);
                    Console.WriteLine("indexed " + file.FullName);
                }
            }
        }
    }
}
