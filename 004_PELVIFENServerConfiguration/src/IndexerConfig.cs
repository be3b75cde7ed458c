namespace PELVIFEN.Server.Configuration
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Xml.Serialization;
    using System.Xml;
    using System.IO;
		
	/// <summary>
	/// Root of the settings XML; XmlSerializer needs the public parameterless constructor and
	/// writes every public field.
	/// </summary>
	public class IndexerConfig
	{ 
		public string IndexPath;
		
		[XmlElement]
		public License licenseDetails;

		// List of folders to index
		[XmlArray("Index")]
		[XmlArrayItem("Path",typeof(PathItem))]
		public List<PathItem> Items = new List<PathItem>();

        // List of folders to exclude
		[XmlArray("Exclude")]
		[XmlArrayItem("Path",typeof(string))]
		public ArrayList excludeItems = new ArrayList();
        
        // List of file extensions to exclude
		[XmlArray("ExcludeExtension")]
		[XmlArrayItem("Path",typeof(string))]
		public ArrayList excludeExtensions = new ArrayList();
        

		/// <summary>
		/// Default constructor
		/// </summary>
		public IndexerConfig()
		{}

		/// <summary>
		/// Loads an instance of the IndexerConfig class from the XML file specified by the location argument.
		/// </summary>
		/// <returns>An IndexerConfig object.</returns>
		public static IndexerConfig Load(string location)
		{
			// A missing file yields null rather than an empty config, so callers must check before
			// use.
			if (!File.Exists(location))
			  return null;
			XmlTextReader reader = new XmlTextReader(new StreamReader(location));
			// Setting XmlResolver to null stops external entities or DTDs in the file from being
			// fetched.
			reader.XmlResolver = null;
			XmlSerializer serializer = new XmlSerializer(typeof(IndexerConfig));
			object obj;
			try { obj = serializer.Deserialize(reader); }
			finally { reader.Close(); }
			return (IndexerConfig) obj;
		}

		/// <summary>
		/// Saves the current instance of the IndexerConfig class to the specified location.
		/// </summary>
		public void Save(string location)
		{
			XmlSerializer serializer = new XmlSerializer(typeof(IndexerConfig));
			// StreamWriter overwrites any existing file; an exception in Serialize leaves it open
			// and partly written.
			StreamWriter writer = new StreamWriter(location);
			serializer.Serialize(writer, this);
			writer.Close();
		}
	}
}
