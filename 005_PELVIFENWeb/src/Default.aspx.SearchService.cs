/*
 * Decides on each load which notice panels the search page shows, runs a search when the button is
 * clicked, and supplies the indexing status text. Page_Load shows the license-exception panel when
 * the installation is not compliant and, through a chain of trial-file and expiry-date checks,
 * either hides the evaluation-expired panel or shows it and hides the results repeater.
 * ButtonSearch_Click configures searchService from the "PELVIFEN" configuration section and the
 * hidden format field, runs the query text and stores the hits in Results, which Repeater1 binds
 * as its data source. indexMessage feeds the results header with text read from Status/Status.txt.
 */
using System;
using System.Configuration;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Data.SqlClient;
using System.IO;
using PELVIFEN.Utils.Licensing;
using PELVIFEN.Search;
using PELVIFEN.Configuration;


namespace PELVIFEN.Web
{
    /// <summary>
    /// Search.
    /// </summary>
    public partial class WebForm1 : System.Web.UI.Page
    {
        /// <summary>
        /// Handles the Page_Load event of the Page control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void Page_Load(object sender, EventArgs e)
        {
            #region Licensing
            // This check is independent of the trial checks below, so both notice panels can be
            // visible at once.
            if (!LicenseComplianceManager.Instance.IsCompliant)
            {
                pnlLicenseException.Visible = true;
            }
            #endregion

            #region Trial
            // The do/while(false) lets break jump to the end of the block, while return leaves
            // Page_Load; reaching the bottom of the block means no check passed.
            do
            {
                // If any of these three trial-file checks succeeds, Page_Load ends with the
                // expired panel hidden, before any expiry date is read.
                if (LicenseComplianceManager.Instance.TrialAppDataFileExists())
                {
                    pnlEvalEXP.Visible = false;
                    return;
                }

                if (LicenseComplianceManager.Instance.CreateTrialAppDataFile())
                {
                    pnlEvalEXP.Visible = false;
                    return;
                }

                if (LicenseComplianceManager.Instance.CreateTrialAssemblyDataFile())
                {
                    pnlEvalEXP.Visible = false;
                    return;
                }

                DateTime expDate;

                // The assembly data file is only consulted when the app data file is absent; an
                // app data file with a past date goes straight to the expired state.
                if (LicenseComplianceManager.Instance.AppDataFileExists(out expDate))
                {
                    // The comparison is inclusive, so an expiry equal to the current time still
                    // counts as valid.
                    if (DateTime.Now <= expDate)
                    {
                        pnlEvalEXP.Visible = false;
                        break;
                    }
                }
                else
                {
                    if (LicenseComplianceManager.Instance.AssemblyDataFileExists(out expDate))
                    {
                        if (DateTime.Now <= expDate)
                        {
                            pnlEvalEXP.Visible = false;
                            break;
                        }
                    }
                }


                // Page_Load runs before click handlers, so results stored later in the same
                // request remain hidden.
                Repeater1.Visible = false;
                pnlEvalEXP.Visible = true;

            } while (false);
            #endregion
        }

        /// <summary>
        /// Handles the Click event of the ButtonSearch control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        protected void ButtonSearch_Click(object sender, EventArgs e)
        {
            // Without a search service, Results keeps its previous value.
            if (searchService != null)
            {
                // The as cast yields null when the section is missing or of another type, and that
                // null is passed on to ConstructOptions.
                PELVIFENQuery query = ConfigurationManager.GetSection("PELVIFEN") as PELVIFENQuery;

                searchService.ConstructOptions(query);

                // "Any" clears the extension filter; any other value becomes a one-element filter,
                // e.g. "pdf" gives { "pdf" }.
                if (advSearchFormat.Value == "Any")
                    searchService.IncludeExtensions = null;
                else
                    searchService.IncludeExtensions = new string[] { advSearchFormat.Value };

                searchService.SearchIndex(TextBoxQuery.Text);

                Results = searchService.Results;
            }
        }

        /// <summary>
        /// Indexes the message.
        /// </summary>
        /// <returns>The current status of indexing.</returns>
        protected string indexMessage()
        {
            // This default is returned whenever the status file is missing or cannot be read.
            string message = "Indexing in progress. Your documents will be available in few minutes.";
            string filePath = Server.MapPath("Status/Status.txt");

            do
            {
                if (File.Exists(filePath) == false)
                    break;

                // Read errors are swallowed, leaving the default message in place.
                try
                {
                    message = File.ReadAllText(filePath);
                }
                catch
                {

                }

            } while (false);

            return message;
        }
    }
}
