/*
 * Supplies a parser plugin that returns a file's whole contents as text, taking the extensions it
 * handles and skips from Plugin.Text.xml beside the executing assembly. The config class reads and
 * writes that XML with XmlSerializer. The parser loads it lazily from its Extensions property, so
 * Extensions must be read before Extract for exclusions to apply.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using System.Reflection;

namespace PELVIFEN.Plugin.Text
{
    public class TextPluginConfig
    {
        [XmlArray("Include")]
        [XmlArrayItem("Extension", typeof(string))]
        public List<string> IncludedItems = new List<string>();

        [XmlArray("Exclude")]
        [XmlArrayItem("Extension", typeof(string))]
        public List<string> excludeItems = new List<string>();

        public TextPluginConfig()
        {
        }

        public static TextPluginConfig Load(string location)
        {
            if (!File.Exists(location))
            {
                return null;
            }

            System.Xml.XmlTextReader textReader = new System.Xml.XmlTextReader(new System.IO.StreamReader(location));
            // With a null resolver the reader does not fetch external entities or DTDs while
            // parsing.
            textReader.XmlResolver = null;
            XmlSerializer deserializer = new XmlSerializer(typeof(TextPluginConfig));
            object obj;
            try { obj = deserializer.Deserialize(textReader); }
            finally { textReader.Close(); }
            return (TextPluginConfig)obj;
        }

        public void Save(string location)
        {
            XmlSerializer serializer = new XmlSerializer(typeof(TextPluginConfig));
            StreamWriter writer = new StreamWriter(location);
            serializer.Serialize(writer, this);
            writer.Close();
        }
    }

    public class TextParser : IParserPlugin
    {
        private List<string> extensions = new List<string>();
        private IList<string> exclusions = new List<string>();

        #region IParserPlugin Members

        string[] IParserPlugin.Extensions
        {
            get
            {
                // An empty list triggers loading, so if the file is missing or includes nothing,
                // the load repeats on every read.
                if (extensions.Count == 0)
                {
                    TextPluginConfig config = TextPluginConfig.Load(Directory.GetParent(Assembly.GetExecutingAssembly().Location) + "/Plugin.Text.xml");
                    if (config != null)
                    {
                        extensions = config.IncludedItems;
                        exclusions = config.excludeItems;
                    }
                }

                return extensions.ToArray();
            }
        }

        #endregion

        string IParserPlugin.Extract(string path)
        {
            // FileInfo.Extension keeps the leading dot, so "Notes.TXT" becomes ".txt"; exclude
            // entries match only in that lowercase dotted form.
            if (exclusions.Contains(new FileInfo(path).Extension.ToLower()))
            {
                // An excluded file yields a single space instead of its contents.
                return " ";
            }
            TextReader reader = File.OpenText(path);
            string text = reader.ReadToEnd();

            reader.Close();
            return text;
        }

        Lucene.Net.Analysis.Analyzer IParserPlugin.Analyzer
        {
            get { return null; }
        }
    }
}
