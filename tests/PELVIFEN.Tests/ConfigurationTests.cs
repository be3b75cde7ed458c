/*
 * Tests that IndexerConfig keeps its settings through Save and Load: folders, exclusions and the
 * index path round-trip, a missing file loads as null, and licence fields come back unchanged
 * while the saved XML holds none of them in plain text. Each test writes into its own fresh
 * temporary folder from TestPaths, so no two tests share a file.
 */
using System;
using System.Globalization;
using System.IO;
using System.Threading;
using PELVIFEN.Server.Configuration;
using PELVIFEN.Utils.Text;
using Xunit;

namespace PELVIFEN.Tests
{
    public class ConfigurationTests
    {
        [Fact]
        public void IndexerConfigIsSavedAndLoadedBack()
        {
            string file = Path.Combine(TestPaths.NewFolder(), "config.xml");
            IndexerConfig config = new IndexerConfig();
            config.IndexPath = @"C:\Scout\index";
            PathItem folder = new PathItem();
            folder.unc = @"\\server\docs";
            folder.username = "reader";
            config.Items.Add(folder);
            config.excludeItems.Add(@"\\server\docs\private");
            config.excludeExtensions.Add(".tmp");
            config.Save(file);

            IndexerConfig loaded = IndexerConfig.Load(file);

            Assert.Equal(@"C:\Scout\index", loaded.IndexPath);
            Assert.Equal(@"\\server\docs", Assert.Single(loaded.Items).unc);
            Assert.Equal("reader", loaded.Items[0].username);
            Assert.Equal(new object[] { @"\\server\docs\private" }, loaded.excludeItems.ToArray());
            Assert.Equal(new object[] { ".tmp" }, loaded.excludeExtensions.ToArray());
            // No licence was set before Save, so none may appear after Load.
            Assert.Null(loaded.licenseDetails);
        }

        [Fact]
        public void LoadOfAMissingFileGivesNull()
        {
            // Load returns null rather than throwing when the file does not exist; NewFolder gives
            // an empty folder, so config.xml is absent.
            Assert.Null(IndexerConfig.Load(Path.Combine(TestPaths.NewFolder(), "config.xml")));
        }

        [Fact]
        public void LicenseFieldsReadBackWhileTheXmlHoldsNoneInPlainText()
        {
            string file = Path.Combine(TestPaths.NewFolder(), "config.xml");
            IndexerConfig config = new IndexerConfig();
            config.licenseDetails = new License();
            config.licenseDetails.setLicenseType("Eval");
            config.licenseDetails.setLicensedDocuments("5000");
            config.licenseDetails.setPremiumSupport("Gold");
            config.licenseDetails.setSupportNumber("SUP-4711");
            // Written in one culture, read in another, as the installer and the search page do.
            CultureInfo culture = Thread.CurrentThread.CurrentCulture;
            // The expiry string is made under a culture whose default calendar is not Gregorian
            // and saved under another; because DateTimeUtil formats with the invariant culture,
            // parseDate must still read back the same day.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("ar-SA");
            config.licenseDetails.setLicenseExpires(DateTimeUtil.toDateString(new DateTime(2027, 3, 9)));
            Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
            config.Save(file);

            License license = IndexerConfig.Load(file).licenseDetails;

            Assert.Equal("Eval", license.getLicenseType());
            Assert.Equal("5000", license.getLicensedDocuments());
            Assert.Equal("Gold", license.getPremiumSupport());
            Assert.Equal("SUP-4711", license.getSupportNumber());
            Assert.Equal(new DateTime(2027, 3, 9), DateTimeUtil.parseDate(license.getLicenseExpires()));
            Thread.CurrentThread.CurrentCulture = culture;
            string xml = File.ReadAllText(file);
            // The search strings include the expiry's year, so the date must not be stored
            // readable either.
            foreach (string plain in new string[] { "Eval", "5000", "Gold", "SUP-4711", "2027" })
                Assert.DoesNotContain(plain, xml);
        }

        [Fact]
        public void AnEmptyLicenseFieldReadsAsEmpty()
        {
            // A License with nothing set returns an empty string, not null.
            Assert.Equal("", new License().getLicenseType());
        }
    }
}
