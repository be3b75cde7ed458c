/*
 * Supplies the page base class with the form1 field and docCountMsg, which opens the Lucene index
 * at the indexPath app setting and returns its live document count, e.g. "42 documents.", or an
 * empty string if anything throws.
 */
using System;
using System.Configuration;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;

public class indexStatus : System.Web.UI.Page, System.Web.SessionState.IRequiresSessionState
{
    protected System.Web.UI.HtmlControls.HtmlForm form1;

    protected void Page_Load(object sender, EventArgs e)
    {
    }

    public string docCountMsg()
    {
        try
        {
            Lucene.Net.Index.IndexReader reader = Lucene.Net.Index.DirectoryReader.Open(Lucene.Net.Store.FSDirectory.Open(ConfigurationSettings.AppSettings["indexPath"]));
            int count = reader.NumDocs;
            reader.Dispose();
            return count.ToString() + " documents.";
        }
        catch (Exception)
        {
            return "";
        }
    }
}
