/*
 * Runs a full-text search over a Lucene index and shows one page of results, shaped by the Windows
 * identity of the request. On a first GET that carries a q value, it loads licence details into
 * session from a config file. It then builds one BooleanQuery from the parsed user text, an
 * optional extension filter, and ACCESSRULE allow/deny terms built from the current groups and
 * AUTH_USER. The matching page of hits becomes rows of Results with highlighted fragments.
 * search() fills the fields that Summary and Paging read during data binding, so DataBind must
 * come after it. Postbacks only store the advanced-option state, and the search button redirects
 * to a GET.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using Lucene.Net.Analysis.Standard;
using Lucene.Net.Documents;
using Lucene.Net.Index;
using Lucene.Net.Search;
using Lucene.Net.QueryParsers.Classic;
using Lucene.Net.Analysis;
using System.IO;
using Lucene.Net.Search.Highlight;
using System.Security.Principal;
using System.Security;
using System.Data.Odbc;
using PELVIFEN.Server.Configuration;
using PELVIFEN.Utils.Text;


namespace PELVIFEN.Web
{
    public partial class WebForm1 : System.Web.UI.Page
    {
        /// <summary>
        /// Steps run in a fixed order: session state, the event field, culture, the licence gate,
        /// then search and binding. Searching happens only on a non-postback request, so results
        /// always come from the query string that ButtonSearch_Click or a paging link produced.
        /// </summary>
        protected void Page_Load(object sender, System.EventArgs e)
        {
            if (Page.IsPostBack)
            {
                // Copies the hidden advanced-search fields into session so that getADVStyle,
                // selectedFormat, Paging and ButtonSearch_Click all see the user's latest choice.
                Session["SearchADVVis"] = advSearchVis.Value;
                Session["SearchADVFormat"] = advSearchFormat.Value;
            }

            // Adds a hidden __EVENTTARGET field whose value names ButtonSearch; ASP.NET reads this
            // form field to pick the control that raised a postback.
            Page.RegisterHiddenField("__EVENTTARGET", "ButtonSearch");

            // Pins the thread culture so that text built from numbers and dates, such as
            // duration.TotalSeconds in Summary, looks the same whatever the server's regional
            // settings are.
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("en-US");

            // licenseOK returns false only for an expired evaluation licence; in that case no
            // search runs and nothing is bound.
            if (!licenseOK()) { return; }

            if (!IsPostBack)
            {
                // SearchQuery is null when q is missing or empty, so a bare visit to the page
                // binds with no results.
                if (SearchQuery != null)
                {
                    //check to see if the index exists
                    try
                    {
                        //this only checks if the index has been built - doesnt actually return of a valid index reader
                        if (DirectoryReader.IndexExists(Lucene.Net.Store.FSDirectory.Open(ConfigurationSettings.AppSettings["indexPath"])))
                        {
                            // Runs only once an index has been built at the configured indexPath;
                            // otherwise total stays 0 and Summary reports no results.
                            search();
                        }
                    }
                    catch (FileNotFoundException)
                    {
                        //probably a lock file exception: try again, a few times at most
                        if (++lockRetries < 3)
                            Page_Load(this, EventArgs.Empty);
                        else
                            searchException = true;
                    }
                    catch (Exception ex)
                    {
                        // Any other failure only sets the flag that Summary shows in place of the
                        // result counts.
                        searchException = true;
                    }
                }
                // Binding runs last so that expressions reading Results, Summary, Paging and
                // PagingVisible see the values search() set.
                this.DataBind();
            }
        }

        private void showLicenseException()
        {
            throw new Exception("The method or operation is not implemented.");
        }

        #region " Web Form Designer generated code "

        [System.Diagnostics.DebuggerStepThrough()]
        protected override void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }

        private void InitializeComponent()
        {
        }
        #endregion

        /// <summary>
        /// Returns HTML for the index status line. If the marker file statusIndex.pelvifen exists
        /// in the index folder, it returns a link saying indexing is in progress. Otherwise it
        /// returns the live document count, or an empty string if the index can't be opened.
        /// </summary>
        public string indexMessage()
        {
            if (new FileInfo(ConfigurationSettings.AppSettings["indexPath"] + "\\statusIndex.pelvifen").Exists)
            {
                return "<a href=\"#\" onclick=\"showIndexDetails(); return false;\">Scout is still indexing.</a>";
            }
            else
                try
                {
                    // The reader is opened only to read NumDocs and is disposed at once, so no
                    // file handle stays open after the request.
                    IndexReader indexReader = DirectoryReader.Open(Lucene.Net.Store.FSDirectory.Open(ConfigurationSettings.AppSettings["indexPath"]));
                    int noDocs = indexReader.NumDocs;
                    indexReader.Dispose();
                    return "Searching " + noDocs.ToString() + " documents.";
                }
                catch (Exception)
                {
                    return "";
                }
        }

        /// <summary>
        /// Builds and runs the combined query, then fills Results with rows from startAt up to one
        /// page further. It also sets total, duration, fromItem and toItem for Summary and Paging.
        /// </summary>
        private void search()
        {
            Repeater1.Visible = true;


            currentGroups = getCurrentGroups();
            DateTime startTime = DateTime.Now;

            string indexPath = ConfigurationSettings.AppSettings["indexPath"];

            //create a new search object
            BooleanQuery andQuery = new BooleanQuery();
            // The searcher is created outside the try block, and its reader is disposed in the
            // finally block below. A failure to open the index therefore goes straight to
            // Page_Load's handlers.
            Lucene.Net.Search.IndexSearcher searcher = new IndexSearcher(DirectoryReader.Open(Lucene.Net.Store.FSDirectory.Open(indexPath)));

            try
            {
                // Wraps the raw text in parentheses so the whole user expression becomes one
                // clause. For example, q=budget report is parsed as (budget report), with fts as
                // the default field.
                string qString = "(" + SearchQuery + ")";
                // A FormatFilter other than "none" adds an extension clause. If the text is "all"
                // in any letter case, the user clause is dropped, so q=all&FormatFilter=pdf
                // matches every pdf the user may see.
                if (Request.QueryString["FormatFilter"] != null && !Request.QueryString["FormatFilter"].Equals("none"))
                {
                    if (!qString.ToLower().Equals("(all)"))
                    {
                        Query must = new QueryParser(Lucene.Net.Util.LuceneVersion.LUCENE_48, "fts", analyzer).Parse(qString);
                        andQuery.Add(must, Occur.MUST);
                    }
                    qString = "";
                    if (Request.QueryString["FormatFilter"].Equals("img"))
                    {
                        // The image choice matches any of eight extensions, listed as optional
                        // terms in one group. These are the same extensions that the sample code
                        // and getPathClass treat as images.
                        qString = qString + " (extension:bmp extension:jpg extension:jpeg extension:ico extension:gif extension:wmf extension:tif extension:png) ";
                    }
                    else
                    {
                        // Any other value becomes a single term, for example FormatFilter=xls
                        // gives extension:xls.
                        qString = qString + " extension:" + Request.QueryString["FormatFilter"];
                    }

            
                    Query formatQuery = new QueryParser(Lucene.Net.Util.LuceneVersion.LUCENE_48, "fts", analyzer).Parse(qString);
                    andQuery.Add(formatQuery, Occur.MUST);
                }
                else
                {
                    Query must = new QueryParser(Lucene.Net.Util.LuceneVersion.LUCENE_48, "fts", analyzer).Parse(qString);
                    andQuery.Add(must, Occur.MUST);
                }

                // Documents carrying a DENY term for any of the user's groups are excluded
                // outright. Deny always wins over allow, because these are MUST_NOT clauses on the
                // outer query.
                foreach (String groupName in currentGroups)
                {
                    andQuery.Add(new TermQuery(new Term("ACCESSRULE", "DENY" + groupName)), Occur.MUST_NOT);
                }


                andQuery.Add(new TermQuery(new Term("ACCESSRULE", "DENY" + Request.ServerVariables["AUTH_USER"])), Occur.MUST_NOT);


                // perQ holds only SHOULD clauses and is added as MUST, so a document needs at
                // least one matching ALLOW term for a group or for AUTH_USER.
                BooleanQuery perQ = new BooleanQuery();
                foreach (String groupName in currentGroups)
                {
                    perQ.Add(new TermQuery(new Term("ACCESSRULE", "ALLOW" + groupName)), Occur.SHOULD);
                }
                perQ.Add(new TermQuery(new Term("ACCESSRULE", "ALLOW" + Request.ServerVariables["AUTH_USER"])), Occur.SHOULD);
                andQuery.Add(perQ, Occur.MUST);

                // The columns are added on each call. Results is a per-request field, so they are
                // added once for each page instance.
                Results.Columns.Add("title", typeof(string));
                Results.Columns.Add("sample", typeof(string));
                Results.Columns.Add("path", typeof(string));

                // Asks for every hit so that TotalHits and any start offset can be served; only
                // one page of them is loaded as documents below.
                TopDocs hits = searcher.Search(andQuery, int.MaxValue);
                total = hits.TotalHits;

                //generate hit highlights
                Highlighter highlighter = new Highlighter(new QueryScorer(andQuery));
                // Highlight fragments are cut to about 200 characters, and up to 8 of them are
                // joined with "..." below.
                highlighter.TextFragmenter = new SimpleFragmenter(200);

                // initStartAt must run after total is set, because it clamps the requested start
                // against total.
                startAt = initStartAt();
                // Worked example: with total 23 and startAt 20, maxHits is min(23, 30) = 23, so
                // rows 20 to 22 are built.
                int maxHits = smallerOf(total, maxResults + startAt);

                int docCount = 0;

                for (int i = startAt; i < maxHits; i++)
                {
                    Document doc = searcher.Doc(hits.ScoreDocs[i].Doc);
                    string path = doc.Get("fullname");
                    string body = doc.Get("body");

                    DataRow row = Results.NewRow();

                    // The title is highlighted from the HTML-encoded name field, so the markup
                    // added by the highlighter is the only markup in it.
                    TokenStream nameTokens = analyzer.GetTokenStream("name", new StringReader(Server.HtmlEncode(doc.Get("name"))));
                    row["title"] = highlighter.GetBestFragments(nameTokens, Server.HtmlEncode(doc.Get("name")), 8, "...");

                    // When no query term occurs in the name, the stored name is used as it is. The
                    // extension is appended in both cases, for example "report" and "pdf" give
                    // "report.pdf".
                    if (row["title"].ToString() == "")
                        row["title"] = doc.Get("name");
                    row["title"] = row["title"] + "." + doc.Get("extension");
                    row["path"] = Server.HtmlEncode(path);

                    TokenStream bodyTokens = analyzer.GetTokenStream("body", new StringReader(Server.HtmlEncode(body)));

                    string extension = doc.Get("extension");
                    if (extension.ToLower() == "bmp" 
                        || extension.ToLower() == "jpg" 
                        || extension.ToLower() == "jpeg" 
                        || extension.ToLower() == "png" 
                        || extension.ToLower() == "gif"
                        || extension.ToLower() == "ico"
                        || extension.ToLower() == "wmf"
                        || extension.ToLower() == "tif")
                    {
                        // Image hits show a 75-pixel thumbnail whose src is the encoded full path
                        // stored in the row.
                        row["sample"] = "<img width=\"75px\" height=\"75px\" src=\"" + row["path"] + "\" /><br />";
                    }
                    else
                    {
                        // Text hits show highlighted body fragments. When nothing matches, a plain
                        // sample is built from the start of the body instead.
                        row["sample"] = highlighter.GetBestFragments(bodyTokens, Server.HtmlEncode(body), 8, "...");
                        if (row["sample"].ToString() == "")
                        {
                            // A body of more than 200 space-separated pieces is shortened to its
                            // first 75. For example, 300 words yield a 75-word preview, while 150
                            // words are shown whole after trimming.
                            if (Server.HtmlEncode(body).Split(" ".ToCharArray()).Length > 200)
                            {
                                string firstWords = "";
                                string[] words = Server.HtmlEncode(body).Split(" ".ToCharArray());
                                for (int word = 0; word < 75; word++)
                                {
                                    firstWords = firstWords + " " + words[word];
                                }
                                row["sample"] = firstWords;
                            }
                            else
                            {
                                row["sample"] = Server.HtmlEncode(body.Trim());
                            }
                        }
                        // The line break is added only when there is a sample, so an empty body
                        // leaves no blank line in the listing.
                        if (row["sample"].ToString() != ""){
                            row["sample"] = row["sample"] + "<br />";
                        }    
                    }

                    Results.Rows.Add(row);
                }

                duration = DateTime.Now - startTime;
                // fromItem is 1-based for display, so startAt 20 shows as item 21.
                fromItem = startAt + 1;
                total = total - docCount;
                // toItem is clipped to total, for example startAt 20 with 23 hits shows "21 - 23".
                toItem = smallerOf(startAt + maxResults, total);
            }
            finally
            {
                searcher.IndexReader.Dispose();
            }
        }

        /// <summary>
        /// Checks a stored document's ACCESSRULE values, each split on '{' into a kind and a name.
        /// Names are compared without regard to case against currentGroups and the thread's Windows
        /// identity name. A matching non-ALLOW rule returns false at once. Otherwise the method
        /// returns true only if some ALLOW rule matched.
        /// </summary>
        private bool isAuthorized(Document doc)
        {
            bool allow = false;
            bool deny = false;
            foreach (Lucene.Net.Documents.Field field in doc.GetFields("ACCESSRULE"))
            {
                string value = field.GetStringValue();
                if (value.Split("{".ToCharArray())[0] == "ALLOW")
                {
                    foreach (String currentGroup in currentGroups)
                    {
                        if (value.Split("{".ToCharArray())[1].ToLower() == currentGroup.ToLower())
                        {
                            allow = true;
                        }
                    }
                    if (value.Split("{".ToCharArray())[1].ToLower() == WindowsIdentity.GetCurrent().Name.ToLower())
                    {   
                        allow = true;
                    }
                }
                else
                {
                    foreach (String currentGroup in currentGroups)
                    {
                        if (value.Split("{".ToCharArray())[1].ToLower() == currentGroup.ToLower())
                        {
                            deny = true;
                            return false;
                        }
                    }
                    if (value.Split("{".ToCharArray())[1].ToLower() == WindowsIdentity.GetCurrent().Name.ToLower())
                    {
                        deny = true;
                        return false;
                    }
                }
            }
            if (deny)
            {
                return false;

            }
            else if (allow)
            {
                return true;

            }
            else
            {
                return false;

            }
        }

        /// <summary>
        /// Returns the full path of the folder that contains the given file path.
        /// </summary>
        public string getFolder(string path)
        {
            return new System.IO.FileInfo(path).Directory.FullName;
        }

        /// <summary>
        /// Maps a file's extension, in any letter case, to the CSS class used for its result icon.
        /// Unknown or missing extensions fall back to "page".
        /// </summary>
        public string getPathClass(string path)
        {
            switch (new System.IO.FileInfo(path).Extension.ToLower())
            {
                case ".pdf":
                    return "pagePdf";
                case ".ppt":
                    return "pagePpt";
                case ".sln":
                case ".vbproj":
                case ".csproj":
                case ".suo":
                    return "pageVS";
                case ".doc":
                case ".rtf":
                    return "pageWord";
                case ".xls":
                case ".csv":
                    return "pageXL";
                case ".txt":
                    return "pageTxt";
                case ".bmp":
                case ".jpg":
                case ".jpeg":
                case ".png":
                case ".gif":
                case ".ico":
                case ".wmf":
                case ".tif":
                    return "pageImg";
                case ".vb":
                case ".htm":
                case ".html":
                case ".hta":
                case ".cs":
                case ".h":
                case ".c":
                case ".cpp":
                case ".php":
                case ".js":
                case ".css":
                case ".aspx":
                case ".ascx":
                case ".asmx":
                case ".java":
                    return "pageCode";
                case ".zip":
                case ".tar":
                case ".rar":
                    return "pageZip";
                case ".exe":
                case ".dll":
                case ".com":
                    return "pageApplication";
                default:
                    return "page";
            }
        }

        public string getADVStyle()
        {
            // An advanced panel state that is missing, empty or "false" hides the panel. The
            // method also writes the state back into the hidden field so the next postback returns
            // it to Page_Load.
            if ((Session["SearchADVVis"] as string) == "false" || (Session["SearchADVVis"] as string) == string.Empty || Session["SearchADVVis"] == null)
            {
                advSearchVis.Value = "false";
                return "display :none;";
            }
            else
            {
                advSearchVis.Value = "true";
                return "display : block;";
            }
        }

        public string getADVLableText()
        {
            // Uses the same test as getADVStyle, so the toggle label always matches whether the
            // panel is shown.
            if ((Session["SearchADVVis"] as string) == "false" || (Session["SearchADVVis"] as string) == string.Empty || Session["SearchADVVis"] == null )
            {
                return "More Seach Options";
                
            }
            else
            {
                return "Less Seach Options";

            }
        }

        /// <summary>
        /// Called for each format option. With no stored format, only the "none" option is marked
        /// selected. A stored match is also written back to the hidden field, so the choice
        /// survives the next postback.
        /// </summary>
        public string selectedFormat(string value)
        {
            if (Session["SearchADVFormat"] == null && value == "none")
            {
                return "selected=\"selected\"";
            }
            else if (Session["SearchADVFormat"] == null)
            {
                return "";
            }
            else if (Session["SearchADVFormat"].Equals(value))
            {
                advSearchFormat.Value = value;
                return "selected=\"selected\"";
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Returns the lower of two ints; when they are equal, the second is returned.
        /// </summary>
        private int smallerOf(int first, int second)
        {
            if (first >= second) { return second; }
            else { return first; }
        }

        /// <summary>
        /// Builds one HTML cell per row for the pager: a bold current page, up to 10 linked pages
        /// on each side, plus Previous and Next links. currentPage is zero-based. For example, with
        /// total 23 and startAt 10, currentPage is 1 and pageCount is 2. That gives "1" (start 0),
        /// bold "2", then "3" (start 20), with Previous at start 0 and Next at start 20.
        /// </summary>
        protected DataTable Paging
        {
            get
            {
                int currentPage = ((startAt + maxResults - 1) / maxResults);
                DataTable Paging = new DataTable();
                Paging.Columns.Add("html", typeof(string));

                DataRow firstRow = Paging.NewRow();
                firstRow["html"] = pagingItemHtml(startAt, currentPage + 1, false);
                Paging.Rows.Add(firstRow);

                int pgBCounter = 10;
                for (int page = currentPage - 1; (page >= 0 && page >= currentPage - pgBCounter); page--)
                {
                    int i = (page - currentPage);
                    DataRow row = Paging.NewRow();
                    row["html"] = pagingItemHtml((startAt + maxResults * i), page + 1, true);

                    // Earlier pages are generated going backwards and each is inserted at the
                    // front, so the final row order is ascending.
                    Paging.Rows.InsertAt(row, 0);
                }

                int pgFCounter = 10;
                // The forward loop stops at pageCount, which is the zero-based index of the last
                // page.
                for (int page = currentPage + 1; (page <= pageCount && page <= currentPage + pgFCounter); page++)
                {

                    int i = (page - currentPage);
                    DataRow row = Paging.NewRow();
                    row["html"] = pagingItemHtml((startAt + maxResults * i), page + 1, true);
                    Paging.Rows.Add(row);
                }

                string paramsS = "";
                // Keeps the chosen format filter on every pager link so that moving between pages
                // does not drop it.
                if (Session["SearchADVFormat"] != null && !Session["SearchADVFormat"].ToString().ToLower().Equals("none") && !Session["SearchADVFormat"].Equals(""))
                {
                    paramsS = "&FormatFilter=" + HttpUtility.UrlEncode(Session["SearchADVFormat"].ToString());
                }

                if (currentPage != 0)
                {
                    DataRow previousRow = Paging.NewRow();
                    previousRow["html"] = "<a title=\"Goto the previous page of results.\" class=\"pagePrev\" href=\"Default.aspx?q=" + HttpUtility.UrlEncode(SearchQuery) + paramsS + "&start=" + ((currentPage * maxResults) - maxResults) + "\">Previous</a>&nbsp;";
                    Paging.Rows.InsertAt(previousRow, 0);
                }
                if (currentPage < this.pageCount)
                {
                    DataRow nextRow = Paging.NewRow();
                    nextRow["html"] = "<a title=\"Goto the next page of results.\" class=\"pageNext\" href=\"Default.aspx?q=" + HttpUtility.UrlEncode(SearchQuery) + paramsS + "&start=" + ((currentPage * maxResults) + maxResults) + "\">Next</a>";
                    Paging.Rows.Add(nextRow);
                }

                return Paging;
            }
        }

        /// <summary>
        /// Returns a link to the given start offset for other pages, and a plain bold number for
        /// the current page. Any stored format filter is carried into the link.
        /// </summary>
        private string pagingItemHtml(int start, int number, bool active)
        {
            string paramsS = "";
            if (Session["SearchADVFormat"] != null && !Session["SearchADVFormat"].ToString().ToLower().Equals("none") && !Session["SearchADVFormat"].Equals(""))
            {
                paramsS = "&FormatFilter=" + HttpUtility.UrlEncode(Session["SearchADVFormat"].ToString());
            }

            if (active)
                return "<a href=\"Default.aspx?q=" + HttpUtility.UrlEncode(SearchQuery) + paramsS + "&start=" + start + "\">" + number + "</a>&nbsp;";
            else
                return "<b>" + number + "</b>&nbsp;";
        }

        /// <summary>
        /// The exception message takes priority. The test reads q directly rather than SearchQuery,
        /// so an empty q still shows "No results found", because total stays 0.
        /// </summary>
        protected string Summary
        {
            get
            {
                if (searchException)
                {
                    return "<b>An Exception occured while searching, please try again later.</b>";
                }

                if (Request.Params["q"] != null)
                {
                    if (total > 0)
                        return "Results <b>" + fromItem + " - " + toItem + "</b> of <b>" + total + "</b> for <b>" + Server.HtmlEncode(SearchQuery) + "</b>. (" + duration.TotalSeconds + " seconds)";
                    else
                        return "No results found";
                }
                else return "";
            }
        }

        /// <summary>
        /// Request.Params looks in the query string, the form, cookies and server variables. An
        /// empty value is treated the same as a missing one.
        /// </summary>
        protected string SearchQuery
        {
            get
            {
                string q = Request.Params["q"];
                return (q == string.Empty) ? null : q;
            }
        }

        /// <summary>
        /// Turns the start parameter into a safe offset. A missing start converts to 0, text that
        /// isn't a number falls back to 0, and a negative value gives 0. A value at or past the
        /// last hit jumps to the last page, for example start=22 with 23 hits gives 20.
        /// </summary>
        private int initStartAt()
        {
            try
            {
                int start = Convert.ToInt32(Request.Params["start"]);
                if (start < 0) { return 0; }
                else if (start >= total - 1) { return lastPageStartsAt; }
                else return start;
            }
            catch { return 0; }
        }

        /// <summary>
        /// This is the zero-based index of the last page: 23 hits give 2, 20 hits give 1, and 0
        /// hits give 0, because integer division truncates -1/10 to 0.
        /// </summary>
        private int pageCount { get { return (total - 1) / maxResults; } }

        private int lastPageStartsAt { get { return pageCount * maxResults; } }

        //user defined fields
        protected DataTable Results = new DataTable();
        /// <summary>
        /// Filled in by search() and read later by Summary and Paging while the page is being
        /// bound.
        /// </summary>
        private int startAt, fromItem, toItem, total;
        private TimeSpan duration;
        private bool searchException = false;
        /// <summary>
        /// Counts the repeated Page_Load calls made after a FileNotFoundException, capping them at
        /// three tries.
        /// </summary>
        private int lockRetries = 0;
        /// <summary>
        /// Page size, used in every offset calculation; for example page 3 starts at offset 20.
        /// </summary>
        private readonly int maxResults = 10;
        /// <summary>
        /// One analyzer is shared by query parsing and highlighting, so highlighted tokens are
        /// split the same way as query terms.
        /// </summary>
        internal Lucene.Net.Analysis.Analyzer analyzer = new StandardAnalyzer(Lucene.Net.Util.LuceneVersion.LUCENE_48);
        private List<string> currentGroups = new List<string>();

        protected void ButtonSearch_Click(object sender, EventArgs e)
        {
            // Redirecting turns the postback into a GET, so the search runs from the query string
            // and can be bookmarked or paged.
            string st = "Default.aspx?q=" + HttpUtility.UrlEncode(TextBoxQuery.Text);
            if (Session["SearchADVFormat"] != null && !Session["SearchADVFormat"].Equals("none"))
            {
                st = st + "&FormatFilter=" + Session["SearchADVFormat"];
            }
            Response.Redirect(st);
        }

        protected bool PagingVisible
        {
            get
            {
                if (SearchQuery == null)
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }
        }

        /// <summary>
        /// Lists the names of the groups of the identity the thread is running as, which is the
        /// request user when impersonation is on. A missing identity yields null. A runtime without
        /// group support yields an empty list, so only the AUTH_USER rules then apply.
        /// </summary>
        private List<String> getCurrentGroups()
        {

            WindowsIdentity currentUser = WindowsIdentity.GetCurrent();

            if (currentUser == null) return null;

            List<string> groupNames = new List<string>();
            IdentityReferenceCollection refCollection;
            // Mono's WindowsIdentity has no Groups (NotImplementedException): search on with none.
            try { refCollection = currentUser.Groups; } catch (NotImplementedException) { return groupNames; }
            foreach (IdentityReference reference in refCollection)
            {
                // Each group security identifier is translated to its account-name form, so it can
                // match the names stored in the ACCESSRULE terms.
                NTAccount acct = (NTAccount)reference.Translate(typeof(NTAccount));
                groupNames.Add(acct.Value);
            }

            return groupNames;
        }

        #region License Code

        /// <summary>
        /// Returns false only when an evaluation licence's expiry date has passed. Going over the
        /// licensed document count only shows the warning panel and still returns true. Any failure
        /// while reading the licence is written to the response and also returns true.
        /// </summary>
        private bool licenseOK()
        {
            try
            {
                readCnf();
                if (Session["LICENSETYPE"].Equals("Eval"))
                {
                    if (DateTimeUtil.parseDate(Session["LICENSEEXP"].ToString()) < DateTime.Now)
                    {
                        showEvalExp();
                        return false;
                    }
                    try
                    {
                        IndexReader indexReader = DirectoryReader.Open(Lucene.Net.Store.FSDirectory.Open(ConfigurationSettings.AppSettings["indexPath"]));
                        int noDocs = indexReader.NumDocs;
                        indexReader.Dispose();
                        // Compares the live index size with the licensed count kept in session.
                        // For example, 1200 documents against a limit of 1000 shows
                        // pnlLicenseException.
                        if (noDocs > (int.Parse(Session["LICENSEDOCS"].ToString())))
                        {
                            pnlLicenseException.Visible = true;
                        }
                    }
                    catch (Exception)
                    {
                        //api not done ... calling to quick
                    }
                    return true;
                }
                else
                {
                    try
                    {
                        IndexReader indexReader = DirectoryReader.Open(Lucene.Net.Store.FSDirectory.Open(ConfigurationSettings.AppSettings["indexPath"]));
                        int noDocs = indexReader.NumDocs;
                        indexReader.Dispose();
                        if (noDocs > (int.Parse(Session["LICENSEDOCS"].ToString())))
                        {
                            pnlLicenseException.Visible = true;
                        }
                    }
                    catch (Exception)
                    {
                        //api not done ... calling to quick
                    }
                    return true;
                }
            }
            catch (Exception e)
            {
                Response.Write(e);
                return true;
            }
        }

        private void showEvalExp()
        {
            pnlEvalEXP.Visible = true;
        }

        private void readCnf()
        {
            if (Session["LICENSE"] == null)
            {
                // Loads config.xml from the folder above the application once per session, keyed
                // on the LICENSE entry. It then caches the licence type, document limit and expiry
                // date for licenseOK.
                IndexerConfig cnf = IndexerConfig.Load(new DirectoryInfo(Server.MapPath("")).Parent.FullName + @"\config.xml");
                Session.Add("CNFPATH", new DirectoryInfo(Server.MapPath("")).Parent.FullName + @"\config.xml");
                Session.Add("LICENSE", cnf);
                Session.Add("LICENSETYPE", cnf.licenseDetails.getLicenseType());
                Session.Add("LICENSEDOCS", cnf.licenseDetails.getLicensedDocuments());
                Session.Add("LICENSEEXP", cnf.licenseDetails.getLicenseExpires());
            }
        }
        #endregion
    }
}
