using System;
using System.Text;
using System.Web;
using DrataVia.Library;
using DrataVia.ValdaRex.Management;
using DrataVia.Menus;

namespace DrataVia.ValdaRex.Controls.Content {

    [System.ComponentModel.DesignerCategory("Code")]
    public class AreaMenuUL: System.Web.UI.WebControls.WebControl, System.Web.UI.INamingContainer {

        private System.String _BaseCSS;
        private System.String _CSSClasses;
        private System.String _ImagesPath;

        public AreaMenuUL() {
            _ImagesPath = "/WFContent/Menus/";
        }

        /// <summary>
        /// The base Css class to use for the menu
        /// </summary>
        [System.ComponentModel.Browsable(false), System.ComponentModel.Description("Base CSS class")]
        public System.String BaseCSS {
            get { return _BaseCSS; }
            set { _BaseCSS = value; }
        }

        /// <summary>
        /// Semicolon delimited list of css class names to use for
        /// each level in the menu. The first element is the top level
        /// </summary>
        [System.ComponentModel.Browsable(false), System.ComponentModel.Description("Semicolon separated class names")]
        public System.String CSSClasses {
            get { return _CSSClasses; }
            set { _CSSClasses = value; }
        }

        /// <summary>
        /// The path for the images used in the menu
        /// </summary>
        [System.ComponentModel.Browsable(false), System.ComponentModel.Description("Path for images")]
        public System.String ImagesPath {
            get { return _ImagesPath; }
            set { _ImagesPath = value; }
        }

        protected override void Render(System.Web.UI.HtmlTextWriter output) {
            System.String renderval = null;
            if (DesignMode) {
                renderval = string.Format("DrataVia AreaMenuULLI Render -- BaseCSS:{0} / CSSClasses:{1}", _BaseCSS, _CSSClasses);
            }
            else if (Management.Settings.Request.CurrentPage.Area.MenuId > 0) {
                // A zero or negative MenuId leaves renderval null, and writing null emits nothing.
                renderval = RenderMenuScrips();
            }
            output.Write(renderval);
        }


        private System.String RenderMenuScrips() {
            StringBuilder result = new StringBuilder("");

            // If there is no menu defined, don't try to create one
            if (Management.Settings.Request.CurrentPage.Area.MenuId < 1) {
                return "";
            }
            else {
                System.Text.StringBuilder cachename = new System.Text.StringBuilder();
                // The key combines menu id, level classes, base class, images path and UI culture,
                // so each combination is cached separately.
                cachename.AppendFormat("MNURDRULLI_{0}_{1}_{2}_{3}_{4}", Management.Settings.Request.CurrentPage.Area.MenuId, _CSSClasses, System.Threading.Thread.CurrentThread.CurrentUICulture.Name, _BaseCSS, _ImagesPath);
                // Signed-in users get their own entry, keyed by name, so per-user menu output is
                // not shared; everyone else shares "_ANONYMOUS".
                if (HttpContext.Current.User != null && HttpContext.Current.User.Identity != null && !string.IsNullOrEmpty(HttpContext.Current.User.Identity.Name)) {
                    cachename.AppendFormat("_{0}", HttpContext.Current.User.Identity.Name);
                }
                else {
                    cachename.Append("_ANONYMOUS");
                }
                string menures = (string)HttpContext.Current.Cache[cachename.ToString()];

                // A missing or expired entry is rebuilt and stored again.
                if (menures == null) {
                    // This assumes a configuration exists for the MenuId; a null result would fail
                    // here.
                    menures = Menus.MenuRender.RenderMenuULLI(
                                                                        Menus.Configuration.GetMenuConfig(Management.Settings.Request.CurrentPage.Area.MenuId, 0).MenuAlias
                                                                        , _CSSClasses, System.Threading.Thread.CurrentThread.CurrentUICulture.Name, _BaseCSS, _ImagesPath);
                    // Absolute expiry in minutes, five when the setting is absent; no sliding
                    // expiration is used.
                    int cachetime = Library.Settings.GetSetting<int>("WFFramework.Cache.Static", 5);
                    // Cache.Add leaves an existing entry in place, so if two requests race, the
                    // first stored value wins.
                    HttpContext.Current.Cache.Add(cachename.ToString(), menures, null, DateTime.Now.AddMinutes(cachetime), TimeSpan.Zero, System.Web.Caching.CacheItemPriority.Normal, null);
                }
                result.Append(menures);


                return result.ToString();
            }
        }
        
    }

}
