/*
 * Data for each Path element in IndexerConfig's Index list; XmlSerializer needs the parameterless
 * constructor.
 */
namespace PELVIFEN.Server.Configuration
{
    /// <summary>
    /// Summary description for PathItem.
    /// </summary>
    public class PathItem
    {
        public string domain;
        public string username;
        public string password;
        public string driveletter;
        public string unc;
        public PathItem()
        {}
    }
}
