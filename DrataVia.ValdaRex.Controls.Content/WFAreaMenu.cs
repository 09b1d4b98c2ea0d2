/*
 * Renders the client-side menu for the current page's area. Render reads the area's MenuId from
 * the request settings and, for the first instance in a request that gets past the MenuId check,
 * builds script tags for menuctrl.js plus a block of timing and offset globals. It then flags this
 * in HttpContext.Current.Items so later instances skip those tags. The menu markup itself comes
 * from MenuRender.RenderMenuScripts, fed with the style alias, control ID, image path, current UI
 * culture name and the disable flag. In design mode only a text summary of the style alias and
 * scripts path is written.
 */
using System;
using System.Web;

using DrataVia.Library;
using DrataVia.ValdaRex.Management;
using DrataVia.Menus;

namespace DrataVia.ValdaRex.Controls.Content {
    [System.ComponentModel.DesignerCategory("Code")]
    public class WFAreaMenu : System.Web.UI.WebControls.WebControl, System.Web.UI.INamingContainer {

        /// <summary>
        /// Set to "/WFResources/Menu" by the constructor and read only when the
        /// WFFramework.MenuScriptsPath setting is empty.
        /// </summary>
        private System.String _ScriptsPath;
        private System.String _StyleAlias;
        private System.String _ImagePath;
        private Boolean _Disabled;

        public WFAreaMenu() {
            _ScriptsPath = "/WFResources/Menu";
        }

        #region PROPERTIES

        [System.ComponentModel.Browsable(false), System.ComponentModel.DefaultValue("/WFResources/Menu"),
        System.ComponentModel.Description("Path for javascript attachements (menuctrl.js)")]
        public System.String ScriptsPath {
            get {
                // A non-empty site setting always overrides the value assigned to this property.
                return
                !string.IsNullOrEmpty(Library.Settings.GetSetting("WFFramework.MenuScriptsPath", "")) ? DrataVia.Library.Settings.GetSetting("WFFramework.MenuScriptsPath", "") : _ScriptsPath;
            }
            set { _ScriptsPath = value; }
        }

        /// <summary>
        /// Null unless assigned; passed unchanged to RenderMenuScripts and shown in the design-mode
        /// summary.
        /// </summary>
        [System.ComponentModel.Browsable(false),
        System.ComponentModel.Description("Alias of the style to be used with menuitems (if not default)")]
        public System.String StyleAlias {
            get { return _StyleAlias; }
            set { _StyleAlias = value; }
        }

        /// <summary>
        /// The DefaultValue attribute only informs designers; the field starts as null and is
        /// passed unchanged to RenderMenuScripts.
        /// </summary>
        [System.ComponentModel.Browsable(false), System.ComponentModel.DefaultValue("/Images/"),
        System.ComponentModel.Description("Path for javascript attachements (menuctrl.js)")]
        public System.String ImagePath {
            get { return _ImagePath; }
            set { _ImagePath = value; }
        }

        /// <summary>
        /// Passed through to RenderMenuScripts as its last argument.
        /// </summary>
        [System.ComponentModel.Browsable(false),
        System.ComponentModel.Description("Disables all links on the rendered menu")]
        public Boolean DisableLinks {
            get { return _Disabled; }
            set { _Disabled = value; }
        }

        #endregion

        #region METHODS

        #region  IMPLEMENTED METHODS

        protected override void Render(System.Web.UI.HtmlTextWriter output) {
            // Normalised in this local copy, so neither the property nor the site setting is
            // changed.
            string scriptspath = ScriptsPath;
            if (DesignMode) {
                output.Write(string.Format("ValdaRex Area Menu Render -- StyleAlias:{0} / ScriptsPath:{1}", _StyleAlias, scriptspath));
            }
            else {
                // A zero or negative MenuId means the current area has no menu, so nothing is
                // written.
                if (Management.Settings.Request.CurrentPage.Area.MenuId > 0) {
                    System.String scripts = "";
                    // Inject Script
                    if (!HttpContext.Current.Items.Contains("WFMenuScriptOK")) {
                        // A leading slash becomes "~/..." here and is then kept as
                        // application-relative; for example "/WFResources/Menu" gives
                        // "~/WFResources/Menu/".
                        if (scriptspath.StartsWith("/")) {
                            scriptspath = "~" + scriptspath;
                        }
                        // Also covers relative input, for example "WFResources/Menu" becomes
                        // "~/WFResources/Menu".
                        if (!scriptspath.StartsWith("~/")) {
                            scriptspath = "~/" + scriptspath;
                        }
                        // File names are appended directly, so the folder must end with a slash.
                        if (!scriptspath.EndsWith("/")) {
                            scriptspath += "/";
                        }

                        // ResolveClientUrl turns the "~/" path into a client URL; this first block
                        // exposes the folder to the page as the global scriptpath before
                        // menuctrl.js is loaded.
                        scripts = @"<SCRIPT language=JavaScript type=text/javascript>scriptpath='" + this.ResolveClientUrl(scriptspath) + "'</SCRIPT>" + "\r\n";
                        scripts += @"<SCRIPT language=JavaScript src=""" + ResolveClientUrl(scriptspath + "menuctrl.js") + @""" type=text/javascript></SCRIPT>" + "\r\n";

                        // Fixed values written once per request, so every menu on the page shares
                        // them.
                        scripts += "<SCRIPT language=JavaScript type=text/javascript>\r\n" +
                            "_menuCloseDelay=500\r\n" +
                            "_menuOpenDelay = 150\r\n" +
                            "_followSpeed = 5\r\n" +
                            "_followRate = 40\r\n" +
                            "_subOffsetLeft = -5\r\n" +
                            "_subOffsetTop = 5\r\n" +
                            "_scrollAmount = 3\r\n" +
                            "_scrollDelay=20\r\n" +
                            "</SCRIPT>\r\n";
                        // Set only after the script block is built, so later menus in the same
                        // request skip it.
                        HttpContext.Current.Items.Add("WFMenuScriptOK", true);
                    }

                    DrataVia.ValueObjects.Menu _menu;
                    // The second argument is passed as 0 here.
                    _menu = DrataVia.Menus.Configuration.GetMenuConfig(Management.Settings.Request.CurrentPage.Area.MenuId, 0);
                    // When no menu configuration is found, nothing is written, including the
                    // scripts built above, though the request is already flagged as having them.
                    if (_menu != null) {
                        // For every instance after the first in a request, scripts stays empty, so
                        // only the menu markup is written.
                        output.Write(scripts + Menus.MenuRender.RenderMenuScripts(_menu.MenuAlias, _StyleAlias, this.ID, _ImagePath, System.Threading.Thread.CurrentThread.CurrentUICulture.Name, _Disabled));
                    }
                }
            }

        }

        #endregion

        #endregion

    }
}
