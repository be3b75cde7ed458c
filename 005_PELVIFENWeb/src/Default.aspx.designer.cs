using System;
using System.Globalization;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

namespace PELVIFEN.Web
{
    /// <summary>
    /// Search page layout.
    /// </summary>
    public partial class WebForm1
    {
        protected HtmlForm Form1;
        protected HtmlInputHidden advSearchVis;
        protected HtmlInputHidden advSearchFormat;
        protected TextBox TextBoxQuery;
        protected Button ButtonSearch;
        protected Panel pnlEvalEXP;
        protected Panel pnlLicenseException;
        protected Repeater Repeater1;

        /// <summary>
        /// Document formats offered by the advanced search, in the order of the select options.
        /// </summary>
        private static readonly string[] AdvancedSearchFormats = { "Any", "doc", "xls", "rtf", "txt", "img", "pdf" };

        /// <summary>
        /// Static markup of the document's start: doctype, head with the page's script, body.
        /// </summary>
        private const string DocumentStartMarkup =
            "<!DOCTYPE html PUBLIC \"-//W3C//DTD XHTML 1.0 Transitional//EN\" \"http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd\">\r\n<html xmlns=\"http://www.w3.org/1999/xhtml\">\r\n<head>\r\n    <title>Scout :: Search</title>\r\n    <link type=\"text/css\" rel=\"stylesheet\" href=\"main.css\" />\r\n    <script type=\"text/javascript\">\r\n" +
            "        function showAdvSearch() {\r\n            var table = document.getElementById('tblADV');\r\n            var visible = table.style.display == 'none';\r\n            table.style.display = visible ? 'block' : 'none';\r\n            document.getElementById('advSearchVis').value = visible ? 'true' : 'false';\r\n            document.getElementById('lnkAdv').innerHTML = visible ? 'Less Seach Options' : 'More Seach Options';\r\n        }\r\n" +
            "        function selectFormat() {\r\n            document.getElementById('advSearchFormat').value = document.getElementById('ddlFormat').value;\r\n        }\r\n" +
            "        function showIndexDetails() {\r\n            document.getElementById('indexStatus').className = '';\r\n            document.getElementById('frmStatus').src = 'indexStatus.aspx';\r\n        }\r\n" +
            "    </script>\r\n</head>\r\n<body>\r\n";

        /// <summary>
        /// Static markup around the advanced search bindings.
        /// </summary>
        private static readonly string[] AdvancedSearchMarkup =
        {
            "</td>\r\n            </tr>\r\n            <tr>\r\n                <td colspan=\"2\">\r\n                    <table width=\"100%\" border=\"0\" cellpadding=\"0\" cellspacing=\"0\">\r\n                        <tr>\r\n                            <td>\r\n                                </td>\r\n                            <td align=\"right\" valign=\"bottom\">\r\n                                <a href=\"#\" class=\"link\" id=\"lnkAdv\" onclick=\"showAdvSearch(); return false;\">",
            "</a></td>\r\n                        </tr>\r\n                    </table>\r\n                </td>\r\n                <td>\r\n                </td>\r\n            </tr>\r\n        </table>\r\n        <table id=\"tblADV\" style=\"",
            "\" align=\"center\">\r\n            <tr>\r\n                <td width=\"200px\">\r\n                    &nbsp;\r\n                </td>\r\n                <td align=\"right\" width=\"350px\" class=\"criteriaText\">\r\n                    Document Format :\r\n                    <select id=\"ddlFormat\" onchange=\"selectFormat();\">\r\n                        <option value=\"none\" title=\"Any\" ",
            " >Any</option>\r\n                        <option value=\"doc\" title=\"Microsoft Word Documents\" ",
            " >Microsoft Word (.doc)</option>\r\n                        <option value=\"xls\" title=\"Microsoft Excel Documents\" ",
            " >Microsoft Excel (.xls)</option>\r\n                        <option value=\"rtf\" title=\"Rich Text Documents\" ",
            " >Rich Text (.rtf)</option>\r\n                        <option value=\"txt\" title=\"Plain Text\" ",
            " >Plain Text (.txt)</option>\r\n                        <option value=\"img\" title=\"Images\" ",
            " >Images</option>\r\n                        <option value=\"pdf\" title=\"Adobe PDF\" ",
            " >Adobe PDF (.pdf)</option>\r\n                    </select>\r\n                </td>\r\n            </tr>\r\n        </table>\r\n        "
        };

        /// <summary>
        /// Static markup around the bindings of a single search result.
        /// </summary>
        private static readonly string[] ResultItemMarkup =
        {
            "\r\n                    <p>\r\n                        <a target=\"_blank\"class=\"link ",
            "\"\r\n                            href='",
            "'>\r\n                            ",
            "\r\n                        </a>\r\n                        <br>\r\n                        <span class=\"sample\">\r\n                            ",
            "\r\n                        </span><span class=\"path\">\r\n                            ",
            "\r\n                            &nbsp; <a target=\"_blank\" class=\"link folder\" href=\"",
            "\">\r\n                                [Open Folder]</a>&nbsp; </span>\r\n                    </p>\r\n                    <br />\r\n                "
        };

        /// <summary>
        /// Builds the control tree of the page.
        /// </summary>
        protected override void FrameworkInitialize()
        {
            base.FrameworkInitialize();

            EnableViewState = false;
            InitializeCulture();

            Controls.Add(new LiteralControl(DocumentStartMarkup));
            Controls.Add(BuildForm());
            Controls.Add(new LiteralControl("\r\n</body>\r\n</html>\r\n"));

            Request.ValidateInput();
        }

        /// <summary>
        /// Converts a bound value to display text.
        /// </summary>
        private static string ToText(object value)
        {
            return Convert.ToString(value, CultureInfo.CurrentCulture);
        }

        /// <summary>
        /// Builds the search form.
        /// </summary>
        private HtmlForm BuildForm()
        {
            Form1 = new HtmlForm();
            Form1.ID = "Form1";
            Form1.Method = "post";
            Form1.DefaultFocus = "TextBoxQuery";
            Form1.DefaultButton = "ButtonSearch";

            advSearchVis = new HtmlInputHidden();
            advSearchVis.ID = "advSearchVis";
            advSearchVis.Value = "false";

            advSearchFormat = new HtmlInputHidden();
            advSearchFormat.ID = "advSearchFormat";
            advSearchFormat.Value = "none";

            TextBoxQuery = new TextBox();
            TextBoxQuery.ApplyStyleSheetSkin(this);
            TextBoxQuery.Width = Unit.Pixel(250);
            TextBoxQuery.ID = "TextBoxQuery";
            TextBoxQuery.DataBinding += (s, args) => TextBoxQuery.Text = ToText(SearchQuery);

            ButtonSearch = new Button();
            ButtonSearch.ApplyStyleSheetSkin(this);
            ButtonSearch.Width = Unit.Pixel(120);
            ButtonSearch.ID = "ButtonSearch";
            ButtonSearch.Text = "Search";
            ButtonSearch.Click += ButtonSearch_Click;

            pnlEvalEXP = BuildMessagePanel("pnlEvalEXP", "This evaluation of Scout has expired.");
            pnlLicenseException = BuildMessagePanel("pnlLicenseException", "This Scout server has indexed more documents than the current license allows.");

            Repeater1 = new Repeater();
            Repeater1.HeaderTemplate = new CompiledTemplateBuilder(BuildResultsHeader);
            Repeater1.ItemTemplate = new CompiledTemplateBuilder(BuildResultItem);
            Repeater1.FooterTemplate = new CompiledTemplateBuilder(BuildResultsFooter);
            Repeater1.ID = "Repeater1";
            Repeater1.Visible = false;
            Repeater1.DataBinding += (s, args) => Repeater1.DataSource = Results;

            Form1.Controls.Add(new LiteralControl("\r\n    "));
            Form1.Controls.Add(advSearchVis);
            Form1.Controls.Add(new LiteralControl("\r\n    "));
            Form1.Controls.Add(advSearchFormat);
            Form1.Controls.Add(new LiteralControl("\r\n        <table align=\"center\">\r\n            <tr>\r\n                <td>\r\n                                "));
            Form1.Controls.Add(TextBoxQuery);
            Form1.Controls.Add(new LiteralControl("\r\n                </td>\r\n                <td>\r\n                                "));
            Form1.Controls.Add(ButtonSearch);
            Form1.Controls.Add(BuildAdvancedSearch());
            Form1.Controls.Add(pnlEvalEXP);
            Form1.Controls.Add(new LiteralControl("\r\n        "));
            Form1.Controls.Add(pnlLicenseException);
            Form1.Controls.Add(new LiteralControl("\r\n        <p>\r\n            "));
            Form1.Controls.Add(Repeater1);
            Form1.Controls.Add(new LiteralControl("\r\n        </p>\r\n    "));

            return Form1;
        }

        /// <summary>
        /// Builds a hidden panel holding a message for the administrator.
        /// </summary>
        private Panel BuildMessagePanel(string id, string message)
        {
            Panel panel = new Panel();
            panel.ApplyStyleSheetSkin(this);
            panel.ID = id;
            panel.Visible = false;
            panel.Controls.Add(new LiteralControl("\r\n            <div class=\"EvalMsg\"><br />" + message + "<br />Please contact your system administrator.</div>\r\n        "));
            return panel;
        }

        /// <summary>
        /// Builds the advanced search link and the document format selection.
        /// </summary>
        private DataBoundLiteralControl BuildAdvancedSearch()
        {
            DataBoundLiteralControl advanced = new DataBoundLiteralControl(AdvancedSearchMarkup.Length, AdvancedSearchMarkup.Length - 1);

            for (int i = 0; i < AdvancedSearchMarkup.Length; i++)
                advanced.SetStaticString(i, AdvancedSearchMarkup[i]);

            advanced.DataBinding += (s, args) =>
            {
                advanced.SetDataBoundString(0, ToText(getADVLableText()));
                advanced.SetDataBoundString(1, ToText(getADVStyle()));

                for (int i = 0; i < AdvancedSearchFormats.Length; i++)
                    advanced.SetDataBoundString(i + 2, ToText(selectedFormat(AdvancedSearchFormats[i])));
            };

            return advanced;
        }

        /// <summary>
        /// Builds the header of the result list with the indexing status and the summary.
        /// </summary>
        private void BuildResultsHeader(Control container)
        {
            container.Controls.Add(new LiteralControl("\r\n                    <table class=\"header\" cellspacing=\"0\" cellpadding=\"0\">\r\n                        <tr>\r\n                            <td>"));

            DataBoundLiteralControl status = new DataBoundLiteralControl(2, 1);
            status.SetStaticString(1, "<div class=\"hidden\" id=\"indexStatus\"><iframe id=\"frmStatus\" src=\"about:blank\" frameborder=\"0\" width=\"400px\" height=\"190px\" ></iframe></div>");
            status.DataBinding += (s, args) => status.SetDataBoundString(0, ToText(indexMessage()));

            Label lblResultMessage = new Label();
            lblResultMessage.ApplyStyleSheetSkin(this);
            lblResultMessage.CssClass = "indexMessage";
            lblResultMessage.ID = "lblResultMessage";
            lblResultMessage.Controls.Add(status);
            container.Controls.Add(lblResultMessage);

            DataBoundLiteralControl summary = new DataBoundLiteralControl(2, 1);
            summary.SetStaticString(0, "\r\n                            </td>\r\n                            <td align=\"right\">\r\n                                <p>\r\n                                    ");
            summary.SetStaticString(1, "\r\n                                </p>\r\n                            </td>\r\n                        </tr>\r\n                    </table>\r\n                ");
            summary.DataBinding += (s, args) => summary.SetDataBoundString(0, ToText(Summary));
            container.Controls.Add(summary);
        }

        /// <summary>
        /// Builds a single search result.
        /// </summary>
        private void BuildResultItem(Control container)
        {
            DataBoundLiteralControl result = new DataBoundLiteralControl(ResultItemMarkup.Length, ResultItemMarkup.Length - 1);

            for (int i = 0; i < ResultItemMarkup.Length; i++)
                result.SetStaticString(i, ResultItemMarkup[i]);

            result.DataBinding += (s, args) =>
            {
                object item = ((RepeaterItem)result.BindingContainer).DataItem;
                string path = (string)DataBinder.Eval(item, "path");

                result.SetDataBoundString(0, HttpUtility.HtmlEncode(ToText(getPathClass(path))));
                result.SetDataBoundString(1, ToText(path));
                result.SetDataBoundString(2, ToText(DataBinder.Eval(item, "title")));
                result.SetDataBoundString(3, ToText(DataBinder.Eval(item, "sample")));
                result.SetDataBoundString(4, ToText(path));
                result.SetDataBoundString(5, ToText(getFolder(path)));
            };

            container.Controls.Add(result);
        }

        /// <summary>
        /// Builds the footer of the result list with the result pages.
        /// </summary>
        private void BuildResultsFooter(Control container)
        {
            Repeater pageLinks = new Repeater();
            pageLinks.ItemTemplate = new CompiledTemplateBuilder(BuildPageLink);
            pageLinks.ID = "Repeater2";
            pageLinks.DataBinding += (s, args) => pageLinks.DataSource = Paging;

            Panel pagingPanel = new Panel();
            pagingPanel.ApplyStyleSheetSkin(this);
            pagingPanel.ID = "Panel1";
            pagingPanel.Controls.Add(new LiteralControl("\r\n                        <p class=\"paging\">\r\n                            <br />\r\n                            <strong>Result page:</strong>\r\n                            "));
            pagingPanel.Controls.Add(pageLinks);
            pagingPanel.Controls.Add(new LiteralControl("\r\n                        </p>\r\n                    "));
            pagingPanel.DataBinding += (s, args) => pagingPanel.Visible = PagingVisible;

            container.Controls.Add(new LiteralControl("\r\n                    "));
            container.Controls.Add(pagingPanel);
            container.Controls.Add(new LiteralControl("\r\n                    <br />\r\n                    <p  class=\"header\" style=\"text-align: center\">\r\n                        <a class=\"link\" href=\"http://www.vendor.example/Scout.aspx\">Search Powered by <b>Scout</b></a></p>\r\n                "));
        }

        /// <summary>
        /// Builds the link to a single result page.
        /// </summary>
        private void BuildPageLink(Control container)
        {
            DataBoundLiteralControl link = new DataBoundLiteralControl(2, 1);
            link.SetStaticString(0, "\r\n                                    ");
            link.SetStaticString(1, "\r\n                                ");
            link.DataBinding += (s, args) =>
                link.SetDataBoundString(0, ToText(DataBinder.Eval(((RepeaterItem)link.BindingContainer).DataItem, "html")));

            container.Controls.Add(link);
        }
    }
}
