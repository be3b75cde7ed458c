/*
 * Drives the served search and index status pages over HTTP against the shared SearchSite index of
 * 19 documents. Tests that change the site, by moving index files or rewriting config.xml, put it
 * back in a finally block, because every test in the collection sees the same site.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using Xunit;

namespace PELVIFEN.Tests
{
    /// <summary>
    /// The search page (005) and the index status page (006), through HTTP.
    /// </summary>
    [Collection("search site")]
    public class SearchPageTests
    {
        /// <summary>
        /// One instance built by xUnit for the whole "search site" collection and handed to each
        /// test through the constructor.
        /// </summary>
        private readonly SearchSite site;

        public SearchPageTests(SearchSite site)
        {
            this.site = site;
        }

        private static string Text(string html)
        {
            // Strips tags, then collapses each run of whitespace to one space, so summaries split
            // by markup and line breaks match as plain text: "a <b>1</b>\r\n - 4" becomes "a 1 -
            // 4".
            return Regex.Replace(Regex.Replace(html, "<[^>]+>", ""), @"\s+", " ");
        }

        [Fact]
        public void QueryListsItsHitsWithHighlightedSamplesAndSummary()
        {
            string page = site.Get("Default.aspx?q=beta+budget");

            // Each hit's name sits on its own line with this exact indentation; matched query
            // words are wrapped in <B> and & is HTML-encoded.
            foreach (string hit in new[] { "<B>budget</B>.rtf", "R&amp;D <B>budget</B>.txt", "minutes.txt", "memo.txt" })
                Assert.Contains(">\r\n                            " + hit + "\r\n", page);
            foreach (string path in new[] { "/docs/budget.rtf", "/docs/minutes.txt", "/docs/memo.txt", "/docs/R&amp;D budget.txt" })
            {
                Assert.Contains("href='" + path + "'", page);
                Assert.Contains("<span class=\"path\">\r\n                            " + path + "\r\n", page);
            }
            Assert.Contains("<B>beta</B> <B>budget</B> plan", page);
            // Four documents contain "beta": budget, minutes, memo and R&D budget.
            Assert.Contains("Results 1 - 4 of 4 for beta budget.", Text(page));
        }

        [Fact]
        public void MoreThanTenHitsArePagedThroughStart()
        {
            string first = site.Get("Default.aspx?q=alpha");
            string second = site.Get("Default.aspx?q=alpha&start=10");

            // Twelve documents contain "alpha" and a page holds ten, so the first page shows 1 to
            // 10, with page 1 in bold and page 2 linked through start=10.
            Assert.Contains("Results 1 - 10 of 12 for alpha.", Text(first));
            Assert.Contains("<b>1</b>&nbsp;", first);
            Assert.Contains("<a href=\"Default.aspx?q=alpha&start=10\">2</a>", first);
            Assert.Contains("start=10\">Next</a>", first);
            // start=10 skips ten hits, leaving 11 and 12; page 1 is now the link, at start=0.
            Assert.Contains("Results 11 - 12 of 12 for alpha.", Text(second));
            Assert.Contains("<a href=\"Default.aspx?q=alpha&start=0\">1</a>", second);
        }

        [Fact]
        public void FormatFilterKeepsOneExtension()
        {
            string page = site.Get("Default.aspx?q=beta&FormatFilter=rtf");

            Assert.Contains("budget.rtf", page);
            Assert.DoesNotContain("minutes.txt", page);
            Assert.Contains("Results 1 - 1 of 1 for beta.", Text(page));
        }

        [Fact]
        public void DocumentDeniedOrNotAllowedToTheUserIsLeftOut()
        {
            string page = site.Get("Default.aspx?q=gamma");

            // notice carries only ALLOW; secret carries ALLOW and DENY yet is left out, so DENY
            // outweighs ALLOW; draft's rule names another user, not the anonymous one.
            Assert.Contains("notice.txt", page);
            Assert.DoesNotContain("secret.txt", page);
            Assert.DoesNotContain("draft.txt", page);
        }

        [Fact]
        public void SearchOverAnIndexWithAMissingFileSaysItFailed()
        {
            // Moving the compound .cfs files away leaves the index unreadable, which the page must
            // report as an error; finally moves them back.
            string[] files = Directory.GetFiles(site.IndexPath, "*.cfs");
            foreach (string file in files)
                File.Move(file, file + ".moved");
            try
            {
                Assert.Contains("An Exception occured while searching", site.Get("Default.aspx?q=beta"));
            }
            finally
            {
                foreach (string file in files)
                    File.Move(file + ".moved", file);
            }
        }

        [Fact]
        public void QueryWithoutHitsSaysSo()
        {
            Assert.Contains("No results found", site.Get("Default.aspx?q=omega"));
        }

        [Fact]
        public void LicenceRulesShowTheirPanels()
        {
            try
            {
                // Each WriteLicense rewrites config.xml between requests; an expiry of yesterday
                // must show the expired panel and no hits.
                site.WriteLicense("5000", DateTime.Today.AddDays(-1));
                string expired = site.Get("Default.aspx?q=beta");
                Assert.Contains("This evaluation of Scout has expired.", expired);
                Assert.DoesNotContain("budget.rtf", expired);

                // Ten licensed documents against 19 indexed trips the document limit but not the
                // expiry.
                site.WriteLicense("10", DateTime.Today.AddDays(15));
                string over = site.Get("Default.aspx?q=beta");
                Assert.Contains("more documents than the current license allows", over);
                Assert.DoesNotContain("has expired", over);
            }
            finally
            {
                site.WriteLicense("5000", DateTime.Today.AddDays(15));
            }
            Assert.DoesNotContain("EvalMsg", site.Get("Default.aspx?q=beta"));
        }

        [Fact]
        public void SearchButtonRedirectsWithQueryAndFormat()
        {
            // Redirects are not followed, so the 302 and its Location can be asserted; the cookie
            // container keeps any cookie between the GET and the POST.
            using (HttpClient client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer(), AllowAutoRedirect = false }))
            {
                // Posts back as a browser does: every field the page rendered, as its script left them.
                Dictionary<string, string> form = new Dictionary<string, string>();
                // Copies every input's name and value, hidden fields included, so the post carries
                // what the page rendered.
                foreach (Match input in Regex.Matches(client.GetStringAsync(site.Url + "Default.aspx").Result, "<input [^>]*>"))
                    form[Regex.Match(input.Value, "name=\"([^\"]*)\"").Groups[1].Value] = Regex.Match(input.Value, "value=\"([^\"]*)\"").Groups[1].Value;
                form["TextBoxQuery"] = "R&D budget";
                form["advSearchFormat"] = "rtf";

                HttpResponseMessage response = client.PostAsync(site.Url + "Default.aspx", new FormUrlEncodedContent(form)).Result;

                Assert.Equal(HttpStatusCode.Found, response.StatusCode);
                // The query is URL-encoded in the Location: & becomes %26 and the space +.
                Assert.EndsWith("Default.aspx?q=R%26D+budget&FormatFilter=rtf", response.Headers.Location.OriginalString);
            }
        }

        [Fact]
        public void StatusPageCountsTheIndexFromTheStillIndexingLink()
        {
            // While this file exists in the index folder the search page shows the still-indexing
            // link, which loads indexStatus.aspx into the frmStatus frame.
            string marker = Path.Combine(site.IndexPath, "statusIndex.pelvifen");
            File.WriteAllText(marker, "");
            try
            {
                string search = site.Get("Default.aspx?q=beta");
                Assert.Contains("onclick=\"showIndexDetails(); return false;\">Scout is still indexing.</a>", search);
                Assert.Contains("document.getElementById('frmStatus').src = 'indexStatus.aspx';", search);
            }
            finally
            {
                File.Delete(marker);
            }
            string resource = File.ReadAllText(Path.Combine(TestPaths.Root, "006_ASP", "src", "indexStatus.aspx.txt"));

            // The page's text comes from this resource file and is followed by the count: 12
            // alpha, 4 beta and 3 gamma documents make 19.
            Assert.Contains(resource + "19 documents.</strong>\r\n    </div>", site.Get("indexStatus.aspx"));
        }

        [Fact]
        public void StatusPageShowsNoCountWithoutAReadableIndex()
        {
            // With the index folder moved away the page must show an empty count and no exception
            // text.
            Directory.Move(site.IndexPath, site.IndexPath + ".moved");
            try
            {
                string page = site.Get("indexStatus.aspx");
                Assert.Contains("Count: <strong></strong>", page);
                Assert.DoesNotContain("Exception", page);
            }
            finally
            {
                Directory.Move(site.IndexPath + ".moved", site.IndexPath);
            }
        }
    }
}
