/*
 * Extracts plain text from an RTF file by loading it into a RichTextBox and reading back its Text,
 * and registers for the .rtf extension with no analyzer.
 */
using System;
using PELVIFEN.Plugin;
using Lucene.Net.Analysis;
using System.Windows.Forms;

namespace PELVIFEN.Plugin.RTF
{
	public class RTFParser : IParserPlugin
	{
		/// <summary>
		/// Constructor
		/// </summary>
		public RTFParser()
		{
			
		}

		#region IParserPlugin Members

		//-----------------------------
		// IParserPlugin.Extract
		//-----------------------------
        public string Extract(string path)
		{
            // The using block disposes the control on every return path, including both early
            // empty-string returns.
            using (RichTextBox c_rtf = new RichTextBox())
            {
                try
                {
                    // Mono's RichTextBox loads any content as RTF, where Windows' refuses what is not RTF.
                    if (!System.IO.File.ReadAllText(path).StartsWith(@"{\rtf")) return "";
                    c_rtf.LoadFile(path);
                }
                catch (Exception)
                {
                    // Any failure while reading or loading, such as a missing file or malformed
                    // RTF, yields an empty string instead of propagating.
                    return ""; 
                }

				return c_rtf.Text;
            }
		}
		
		//-----------------------------
		// IParserPlugin.Analyzer
		//-----------------------------
        public Analyzer Analyzer
        {
            get { return null; }
		}
		
		//-----------------------------
		// IParserPlugin.Extensions
		//-----------------------------
		public string[] Extensions
		{
			get
			{
				// Extensions are given with their leading dot.
				return new string[] { ".rtf" };
			}
		}


		#endregion
	}
}
