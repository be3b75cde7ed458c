/*
 * Builds and renders the index status page as a control tree on top of indexStatus. The
 * constructor loads a string resource and a file dependency list once into static fields.
 * FrameworkInitialize then points the page at that resource, builds the tree, registers the
 * dependencies and validates request input. The tree holds literal markup, a head with a title and
 * a stylesheet link, and form1. A render delegate writes form1's body from a resource slice plus
 * the docCountMsg text. A separate factory class creates page instances through a private static
 * method.
 */
namespace ASP {
    #line 1 "indexStatus.aspx.cs"
    using System;
    
    #line default
    #line hidden
    using System.Web;
    using System.Web.Caching;
    using System.Web.Security;
    using System.Web.SessionState;
    using System.Web.UI;
    using System.Web.UI.HtmlControls;
    using System.Web.UI.WebControls;
    using System.Web.UI.WebControls.WebParts;
    using System.Web.Profile;
    
    
    #line 1 "indexStatus.aspx"
    [global::System.Runtime.CompilerServices.CompilerGlobalScopeAttribute()]
    public class indexstatus_aspx : indexStatus, System.Web.IHttpHandler {
        
        /// <summary>
        /// Set after the first constructor run so later instances reuse the static resource and
        /// dependencies; the check and set are not synchronized, so two first constructions can
        /// both run the load and write the same fields.
        /// </summary>
        private static bool __initialized;
        
        /// <summary>
        /// Read once from ReadStringResource and handed to SetStringResourcePointer in
        /// FrameworkInitialize; __Renderform1 writes byte ranges from it.
        /// </summary>
        private static object __stringResource;
        
        /// <summary>
        /// Wrapped form of the .aspx and .aspx.cs paths, added as dependencies of each instance in
        /// FrameworkInitialize.
        /// </summary>
        private static object __fileDependencies;
        
        public indexstatus_aspx() {
            string[] dependencies;
            this.AppRelativeVirtualPath = "~/indexStatus.aspx";
            if ((global::ASP.indexstatus_aspx.__initialized == false)) {
                global::ASP.indexstatus_aspx.__stringResource = this.ReadStringResource();
                dependencies = new string[2];
                dependencies[0] = "~/indexStatus.aspx";
                dependencies[1] = "~/indexStatus.aspx.cs";
                global::ASP.indexstatus_aspx.__fileDependencies = this.GetWrappedFileDependencies(dependencies);
                global::ASP.indexstatus_aspx.__initialized = true;
            }
        }
        
        /// <summary>
        /// Builds the title element with the fixed page title as its single literal child.
        /// </summary>
        private System.Web.UI.HtmlControls.HtmlTitle __BuildControl__control3() {
            System.Web.UI.HtmlControls.HtmlTitle __ctrl;

            #line 1 "indexStatus.aspx"
            __ctrl = new System.Web.UI.HtmlControls.HtmlTitle();
            System.Web.UI.IParserAccessor __parser = ((System.Web.UI.IParserAccessor)(__ctrl));

            #line default
            #line hidden
            
            #line 1 "indexStatus.aspx"
            __parser.AddParsedSubObject(new System.Web.UI.LiteralControl("Scout :: Index Status"));

            #line default
            #line hidden
            return __ctrl;
        }
        
        /// <summary>
        /// Builds the stylesheet link to main.css; type and rel are set as raw attributes, while
        /// Href goes through the property.
        /// </summary>
        private System.Web.UI.HtmlControls.HtmlLink __BuildControl__control4() {
            System.Web.UI.HtmlControls.HtmlLink __ctrl;

            #line 3 "indexStatus.aspx"
            __ctrl = new System.Web.UI.HtmlControls.HtmlLink();

            #line default
            #line hidden
            
            #line 3 "indexStatus.aspx"
            ((System.Web.UI.IAttributeAccessor)(__ctrl)).SetAttribute("type", "text/css");

            #line default
            #line hidden
            
            #line 3 "indexStatus.aspx"
            ((System.Web.UI.IAttributeAccessor)(__ctrl)).SetAttribute("rel", "stylesheet");

            #line default
            #line hidden
            
            #line 3 "indexStatus.aspx"
            __ctrl.Href = "main.css";

            #line default
            #line hidden
            return __ctrl;
        }
        
        /// <summary>
        /// Builds the head with id "head" and adds the title before the link, which is the order
        /// they render in.
        /// </summary>
        private System.Web.UI.HtmlControls.HtmlHead __BuildControl__control2() {
            System.Web.UI.HtmlControls.HtmlHead __ctrl;

            #line 1 "indexStatus.aspx"
            __ctrl = new System.Web.UI.HtmlControls.HtmlHead("head");

            #line default
            #line hidden
            
            #line 1 "indexStatus.aspx"
            System.Web.UI.HtmlControls.HtmlTitle __ctrl1 = this.__BuildControl__control3();

            #line default
            #line hidden
            
            #line 1 "indexStatus.aspx"
            System.Web.UI.IParserAccessor __parser = ((System.Web.UI.IParserAccessor)(__ctrl));

            #line default
            #line hidden
            
            #line 1 "indexStatus.aspx"
            __parser.AddParsedSubObject(__ctrl1);

            #line default
            #line hidden
            
            #line 3 "indexStatus.aspx"
            System.Web.UI.HtmlControls.HtmlLink __ctrl2 = this.__BuildControl__control4();

            #line default
            #line hidden
            
            #line 3 "indexStatus.aspx"
            __parser.AddParsedSubObject(__ctrl2);

            #line default
            #line hidden
            return __ctrl;
        }
        
        /// <summary>
        /// Builds form1, stores it in the inherited form1 field, and gives it __Renderform1 as its
        /// render method, so the form body comes from that method rather than from parsed child
        /// controls.
        /// </summary>
        private System.Web.UI.HtmlControls.HtmlForm __BuildControlform1() {
            System.Web.UI.HtmlControls.HtmlForm __ctrl;

            #line 11 "indexStatus.aspx"
            __ctrl = new System.Web.UI.HtmlControls.HtmlForm();

            #line default
            #line hidden

            #line 11 "indexStatus.aspx"
            this.form1 = __ctrl;

            #line default
            #line hidden
            
            #line 11 "indexStatus.aspx"
            __ctrl.ID = "form1";

            #line default
            #line hidden
            
            #line 11 "indexStatus.aspx"
            __ctrl.SetRenderMethodDelegate(new System.Web.UI.RenderMethod(this.__Renderform1));

            #line default
            #line hidden
            return __ctrl;
        }
        
        /// <summary>
        /// Writes the form body: 336 bytes from offset 0 of the string resource, then the
        /// docCountMsg text, then the closing strong and div tags; when docCountMsg returns an
        /// empty string, the strong element renders empty.
        /// </summary>
        private void __Renderform1(System.Web.UI.HtmlTextWriter __w, System.Web.UI.Control parameterContainer) {

            #line 14 "indexStatus.aspx"
            this.WriteUTF8ResourceString(__w, 0, 336, true);

            #line default
            #line hidden
            
            #line 14 "indexStatus.aspx"
            // Written without HTML encoding, and docCountMsg opens the index again on every render
            // of this form.
            __w.Write(this.docCountMsg());

            #line default
            #line hidden
            
            #line 14 "indexStatus.aspx"
            __w.Write("</strong>\r\n    </div>\r\n    ");

            #line default
            #line hidden
        }
        
        /// <summary>
        /// Adds the page's top-level children in document order: doctype and opening html, head,
        /// opening body, form1, then closing body and html; InitializeCulture runs before any child
        /// is built.
        /// </summary>
        private void __BuildControlTree(indexstatus_aspx __ctrl) {
            System.Web.UI.IParserAccessor __parser = ((System.Web.UI.IParserAccessor)(__ctrl));

            #line 1 "indexStatus.aspx"
            this.InitializeCulture();

            #line default
            #line hidden
            
            #line 1 "indexStatus.aspx"
            __parser.AddParsedSubObject(new System.Web.UI.LiteralControl("\r\n\r\n<!DOCTYPE html PUBLIC \"-//W3C//DTD XHTML 1.0 Transitional//EN\" \"http://www.w" +
                        "3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd\">\r\n\r\n<html xmlns=\"http://www.w3" +
                        ".org/1999/xhtml\" >\r\n"));

            #line default
            #line hidden
            
            #line 1 "indexStatus.aspx"
            System.Web.UI.HtmlControls.HtmlHead __ctrl1 = this.__BuildControl__control2();

            #line default
            #line hidden
            
            #line 1 "indexStatus.aspx"
            __parser.AddParsedSubObject(__ctrl1);

            #line default
            #line hidden
            
            #line 5 "indexStatus.aspx"
            __parser.AddParsedSubObject(new System.Web.UI.LiteralControl("\r\n<body class=\"messageBody\">\r\n    "));

            #line default
            #line hidden
            
            #line 11 "indexStatus.aspx"
            System.Web.UI.HtmlControls.HtmlForm __ctrl2 = this.__BuildControlform1();

            #line default
            #line hidden
            
            #line 11 "indexStatus.aspx"
            __parser.AddParsedSubObject(__ctrl2);

            #line default
            #line hidden
            
            #line 18 "indexStatus.aspx"
            __parser.AddParsedSubObject(new System.Web.UI.LiteralControl("\r\n</body>\r\n</html>\r\n"));

            #line default
            #line hidden
        }
        
        protected override void FrameworkInitialize() {
            base.FrameworkInitialize();
            // Points this instance at the shared resource that __Renderform1 later reads slices
            // from.
            this.SetStringResourcePointer(global::ASP.indexstatus_aspx.__stringResource, 0);
            this.__BuildControlTree(this);
            this.AddWrappedFileDependencies(global::ASP.indexstatus_aspx.__fileDependencies);
            // Turns on request validation for this page's input collections once the tree and
            // dependencies are in place.
            this.Request.ValidateInput();
        }
        
        public override int GetTypeHashCode() {
            return 1708554423;
        }
        
        public override void ProcessRequest(System.Web.HttpContext context) {
            base.ProcessRequest(context);
        }
    }
}
namespace __ASP {
    using System;
    using System.Web;
    using System.Web.Caching;
    using System.Web.Profile;
    using System.Web.Security;
    using System.Web.SessionState;
    using System.Web.UI;
    using System.Web.UI.HtmlControls;
    using System.Web.UI.WebControls;
    using System.Web.UI.WebControls.WebParts;
    
    [global::System.Runtime.CompilerServices.CompilerGlobalScopeAttribute()]
    internal class FastObjectFactory_app_web_indexstatus_aspx_cdcab7d2 {
        
        /// <summary>
        /// The class cannot be instantiated from outside; Create_ASP_indexstatus_aspx returns a new
        /// page on each call.
        /// </summary>
        private FastObjectFactory_app_web_indexstatus_aspx_cdcab7d2() {
        }
        
        private static object Create_ASP_indexstatus_aspx() {
            return new ASP.indexstatus_aspx();
        }
    }
}
#pragma warning restore 1591
