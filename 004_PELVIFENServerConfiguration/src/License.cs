/*
 * Holds license details as encrypted strings that XmlSerializer writes to and reads from an XML
 * file. Each get method decrypts its field with Crypto and each set method encrypts the value
 * before storing it, so the serialized file carries ciphertext rather than the plain values. Load
 * and Save map the whole object to and from a file path.
 */
using System.Xml.Serialization;
using System.Xml;
using System.IO;
using PELVIFEN.Utils.Text;

namespace PELVIFEN.Server.Configuration
{
    /// <summary>
    /// Summary description for License.
    /// </summary>
    public class License
    {
        /// <summary>
        /// These public fields are what XmlSerializer reads and writes, and they hold encrypted
        /// text; assign them through the set methods so the get methods can decrypt them.
        /// </summary>
        public string LicenseType = "";
        public string LicensedDocuments = "";
        public string LicenseExpires = "";
        public string PremiumSupport = "";
        public string SupportNumber = "";
        
        public string getLicenseType()
        {
            return Crypto.DecryptText(LicenseType);
        }
        public void setLicenseType( string value )
        {
            LicenseType = Crypto.EncryptText(value);
        }
        public string getLicensedDocuments()
        {
            return Crypto.DecryptText(LicensedDocuments);
        }
        public void setLicensedDocuments(string value)
        {
            LicensedDocuments = Crypto.EncryptText(value);
        }
        public string getLicenseExpires()
        {
            return Crypto.DecryptText(LicenseExpires);
        }
        public void setLicenseExpires(string value)
        {
            LicenseExpires = Crypto.EncryptText(value);
        }
        public string getPremiumSupport()
        {
            return Crypto.DecryptText(PremiumSupport);
        }
        public void setPremiumSupport(string value)
        {
            PremiumSupport = Crypto.EncryptText(value);
        }
        public string getSupportNumber()
        {
            return Crypto.DecryptText(SupportNumber);
        }
        public void setSupportNumber( string value )
        {
            SupportNumber = Crypto.EncryptText(value);
        }

        /// <summary>
        /// loads an instance of the Licence class from the XML file
        /// </summary>
        /// <returns>A License object.</returns>
        public static License Load(string location)
        {
            // A missing file yields null rather than an exception, so callers must check the
            // result.
            if (!File.Exists(location))
                return null;
            XmlTextReader reader = new XmlTextReader(new StreamReader(location));
            // With no resolver set, the reader loads no external entities or documents referenced
            // by the XML.
            reader.XmlResolver = null;
            XmlSerializer x = new XmlSerializer(typeof(License));
            object obj = x.Deserialize(reader);
            reader.Close();
            return (License)obj;
        }
        /// <summary>
        /// Saves the current instance of the Licence class to the specified location.
        /// </summary>
        public void Save(string location)
        {
            XmlSerializer x = new XmlSerializer(typeof(License));
            // StreamWriter overwrites any existing file at location.
            StreamWriter writer = new StreamWriter(location);
            x.Serialize(writer, this);
            writer.Close();
        }     
    }
}
