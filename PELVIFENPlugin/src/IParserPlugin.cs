using Lucene.Net.Analysis;

namespace PELVIFEN.Plugin
{
    /// <summary>
    /// A parser plug-in: the indexer loads it, asks which file extensions it handles and has it
    /// extract the plain text of each such file.
    /// </summary>
    public interface IParserPlugin
    {
        /// <summary>
        /// Returns the plain text of the file at path.
        /// </summary>
        string Extract(string path);

        /// <summary>
        /// The analyzer for the extracted text; null leaves the choice to the host.
        /// </summary>
        Analyzer Analyzer { get; }

        /// <summary>
        /// The file extensions handled, lower case with the leading dot.
        /// </summary>
        string[] Extensions { get; }
    }
}
