// Stands in for Telerik.Web.UI's RadWindow and RadWindowManager: dialog windows opened in the page over an
// iframe. Each window renders its settings and a small script; the script's radopen(url, name) (and the
// manager's $find(id).open(url, name)) shows a framed, titled, closable box holding the URL. Inside the
// frame, frameElement.radWindow is the window object (close, Close, BrowserWindow, setSize, argument),
// which pages reach through their own GetRadWindow().
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    /// <summary>
    /// Telerik's WindowBehaviors also names None (0), Minimize (2), Pin (8) and Reload (64); this
    /// stub names none of them, though Default's 127 still covers all their bits.
    /// </summary>
    [Flags] public enum WindowBehaviors { Resize = 1, Close = 4, Maximize = 16, Move = 32, Default = 127 }
    [Flags] public enum WindowAutoSizeBehaviors { Default = 0, Width = 1 }

    public class WindowLocalization
    {
        public string Cancel { get; set; } = "Cancel";
        public string Close { get; set; } = "Close";
        public string Maximize { get; set; } = "Maximize";
        public string Minimize { get; set; } = "Minimize";
        public string No { get; set; } = "No";
        public string OK { get; set; } = "OK";
        public string PinOff { get; set; } = "Unpin";
        public string PinOn { get; set; } = "Pin";
        public string Reload { get; set; } = "Reload";
        public string Restore { get; set; } = "Restore";
        public string Yes { get; set; } = "Yes";
    }

    public class RadWindow : WebControl
    {
        public RadWindow() : base(HtmlTextWriterTag.Span) { }
        public string NavigateUrl { get => (string)ViewState["NavigateUrl"] ?? ""; set => ViewState["NavigateUrl"] = value; }
        public string Title { get => (string)ViewState["Title"] ?? ""; set => ViewState["Title"] = value; }
        /// <summary>
        /// Modal, ReloadOnShow, KeepInScreenBounds, ShowContentDuringLoad, VisibleStatusbar,
        /// AutoSize, the minimum sizes, AutoSizeBehaviors, Behaviors and Localization are only kept
        /// in ViewState here. Config writes only the size, title, URL and close handler, so, unlike
        /// Telerik, a modal window blocks nothing and every window can still be closed.
        /// </summary>
        public bool Modal { get => (bool?)ViewState["Modal"] ?? false; set => ViewState["Modal"] = value; }
        public bool ReloadOnShow { get => (bool?)ViewState["ROS"] ?? false; set => ViewState["ROS"] = value; }
        public bool KeepInScreenBounds { get => (bool?)ViewState["KISB"] ?? false; set => ViewState["KISB"] = value; }
        public bool ShowContentDuringLoad { get => (bool?)ViewState["SCDL"] ?? true; set => ViewState["SCDL"] = value; }
        public bool VisibleStatusbar { get => (bool?)ViewState["VS"] ?? true; set => ViewState["VS"] = value; }
        public bool AutoSize { get => (bool?)ViewState["AutoSize"] ?? false; set => ViewState["AutoSize"] = value; }
        public Unit MinWidth { get => (Unit?)ViewState["MinWidth"] ?? Unit.Empty; set => ViewState["MinWidth"] = value; }
        public Unit MinHeight { get => (Unit?)ViewState["MinHeight"] ?? Unit.Empty; set => ViewState["MinHeight"] = value; }
        public WindowAutoSizeBehaviors AutoSizeBehaviors { get => (WindowAutoSizeBehaviors?)ViewState["ASB"] ?? WindowAutoSizeBehaviors.Default; set => ViewState["ASB"] = value; }
        public WindowBehaviors Behaviors { get => (WindowBehaviors?)ViewState["Behaviors"] ?? WindowBehaviors.Default; set => ViewState["Behaviors"] = value; }
        public string OnClientClose { get => (string)ViewState["OCC"] ?? ""; set => ViewState["OCC"] = value; }
        public WindowLocalization Localization { get; } = new WindowLocalization();

        internal const string Script =
            "if(!window.RadWin){window.RadWin={cfg:{},objs:{},open:function(url,name,mgr){name=name||'RadWindow';var c=RadWin.cfg[name]||{},m=RadWin.cfg[mgr]||{};" +
            "var o=RadWin.objs[name];if(!o){var d=document.createElement('div');d.className='RadWindow';var w=c.w||m.w||800,h=c.h||m.h||600;" +
            "d.style.cssText='position:fixed;top:5%;left:50%;margin-left:-'+(w/2)+'px;width:'+w+'px;height:'+h+'px;background:#fff;border:1px solid #888;z-index:3000;display:none';" +
            "d.innerHTML='<div class=\"rwTitlebar\" style=\"height:24px;background:#eee;padding:2px\"><span class=\"rwTitle\"></span><a href=\"#\" style=\"float:right\">&#10005;</a></div>'+" +
            "'<iframe name=\"'+name+'\" style=\"width:100%;height:calc(100% - 28px);border:0\"></iframe>';document.body.appendChild(d);var f=d.getElementsByTagName('iframe')[0];" +
            "o={BrowserWindow:window,argument:null,get_contentFrame:function(){return f;},setUrl:function(u){f.src=u;},show:function(){d.style.display='';}," +
            "set_title:function(t){d.getElementsByTagName('span')[0].innerHTML=t;},setSize:function(a,b){d.style.width=a+'px';d.style.height=b+'px';}," +
            "Maximize:function(){d.style.top=d.style.left=d.style.marginLeft='0';d.style.width=d.style.height='100%';d.style.boxSizing='border-box';}," +
            "close:function(a){d.style.display='none';f.src='about:blank';var h=c.close||m.close;if(h&&window[h])window[h](o,{get_argument:function(){return a;}});}};" +
            "o.Close=o.close;f.radWindow=o;d.getElementsByTagName('a')[0].onclick=function(){o.close();return false;};RadWin.objs[name]=o;}" +
            "o.set_title(c.title||m.title||'');o.setUrl(url||c.url||'about:blank');o.show();return o;}};" +
            "window.radopen=function(u,n){return RadWin.open(u,n,RadWin.last);};var f0=window.$find;" +
            "window.$find=function(id,p){var m=RadWin.cfg['#'+id];return m?{open:function(u,n){return RadWin.open(u,n,'#'+id);}}:(f0?f0(id,p):null);};}";

        internal string Config(string key) =>
            $"RadWin.cfg[{HttpUtility.JavaScriptStringEncode(key, true)}]={{w:{(int)Width.Value},h:{(int)Height.Value},title:{HttpUtility.JavaScriptStringEncode(Title, true)}," +
            $"url:{HttpUtility.JavaScriptStringEncode(NavigateUrl.Length > 0 ? ResolveUrl(NavigateUrl) : "", true)},close:{HttpUtility.JavaScriptStringEncode(OnClientClose, true)}}};";

        protected override void Render(HtmlTextWriter writer)
        {
            if (!Visible) return;
            writer.Write("<script type=\"text/javascript\">" + Script + Config(ID ?? "RadWindow"));
            writer.Write("</script>");
        }
    }

    /// <summary>The page's window manager: the default settings of the windows it opens, and its named windows.</summary>
    [ParseChildren(true), PersistChildren(false)]
    public class RadWindowManager : RadWindow
    {
        [PersistenceMode(PersistenceMode.InnerProperty)] public List<RadWindow> Windows { get; } = new List<RadWindow>();

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            foreach (var w in Windows) if (w.Parent == null) Controls.Add(w);
        }

        protected override void Render(HtmlTextWriter writer)
        {
            writer.Write("<script type=\"text/javascript\">" + Script + Config("#" + ClientID) + $"RadWin.last='#{ClientID}';</script>");
            foreach (var w in Windows) w.RenderControl(writer);
        }
    }
}
