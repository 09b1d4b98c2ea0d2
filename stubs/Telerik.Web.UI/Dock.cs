// Stands in for the old Telerik.WebControls RadDock types (RadDockingManager, RadDockingZone,
// RadDockableObject and their commands and flags) that the portal's content areas use. A zone is a box of
// dockable objects; each object renders a title bar with its commands (client functions called with the
// object's element and the command, or a postback raising Command) over its Container. The manager finds
// the page's zones and gives the page the client functions RadDock_GetDockingZone / RadDock_GetDockableObject.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.WebControls
{
    public enum RadDockingModeFlags { None = 0, Undocked = 1, All = 3 }
    [Flags] public enum RadDockableObjectBehaviorFlags { Close = 1, Reload = 4, All = 7 }
    [Flags] public enum RadDockableObjectGripFlags { Top = 1 }
    [Flags] public enum RadDockingZoneTypeFlags { Vertical = 1, Horizontal_Bottom = 4 }

    public class RadDockableObjectCommand
    {
        public string Name { get; set; } = "";
        public string Image { get; set; } = "";
        public string ToolTip { get; set; } = "";
        public string OnClientCommand { get; set; } = "";
    }

    public class RadDockableObjectCommandEventArgs : EventArgs
    {
        public RadDockableObjectCommandEventArgs(RadDockableObjectCommand command) { Command = command; }
        public RadDockableObjectCommand Command { get; }
    }
    public delegate void RadDockableObjectCommandEventHandler(object sender, RadDockableObjectCommandEventArgs e);

    internal static class DockScript
    {
        internal const string Text =
            "if(!window.RadDock_GetDockableObject){window.RadDock_GetDockableObject=function(id){var e=document.getElementById(id);" +
            "return {element:e,Show:function(){if(e)e.style.display='';},Hide:function(){if(e)e.style.display='none';}};};" +
            "window.RadDock_GetDockingZone=function(id){var z=document.getElementById(id);var each=function(v){if(!z)return;var c=z.querySelectorAll('.radDockContent');" +
            "for(var i=0;i<c.length;i++)c[i].style.display=v;};return {ExpandAllObjects:function(){each('');},CollapseAllObjects:function(){each('none');}};};}";
    }

    /// <summary>A block that can sit in a docking zone: a title bar with commands over its content.</summary>
    public class RadDockableObject : WebControl, INamingContainer, IPostBackEventHandler
    {
        static readonly object EvCommand = new object();
        public RadDockableObject() : base(HtmlTextWriterTag.Div) { }
        public PlaceHolder Container { get; } = new PlaceHolder();
        public List<RadDockableObjectCommand> Commands { get; } = new List<RadDockableObjectCommand>();
        public string Text { get => (string)ViewState["Text"] ?? ""; set => ViewState["Text"] = value; }
        /// <summary>
        /// DockingMode, Behavior, DockedObjectEnabledGrips and OnClientDock are stored but never
        /// read: this stub offers no dragging, undocking or dock events, and Behavior adds no close
        /// or reload buttons, which the real dockable object provides; the only title-bar buttons
        /// are the ones in Commands.
        /// </summary>
        public RadDockingModeFlags DockingMode { get; set; } = RadDockingModeFlags.All;
        public RadDockableObjectBehaviorFlags Behavior { get; set; } = RadDockableObjectBehaviorFlags.All;
        public RadDockableObjectGripFlags DockedObjectEnabledGrips { get; set; } = RadDockableObjectGripFlags.Top;
        public string OnClientDock { get; set; } = "";
        public bool ShowTitleBarWhenDisabled { get; set; } = true;
        public event RadDockableObjectCommandEventHandler Command { add => Events.AddHandler(EvCommand, value); remove => Events.RemoveHandler(EvCommand, value); }

        protected override void OnInit(EventArgs e) { base.OnInit(e); EnsureChildControls(); }
        protected override void CreateChildControls() { if (!Controls.Contains(Container)) Controls.Add(Container); }

        public void RaisePostBackEvent(string eventArgument)
        {
            var command = Commands.FirstOrDefault(c => c.Name == eventArgument);
            if (command != null) (Events[EvCommand] as RadDockableObjectCommandEventHandler)?.Invoke(this, new RadDockableObjectCommandEventArgs(command));
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            base.AddAttributesToRender(writer);
            writer.AddAttribute(HtmlTextWriterAttribute.Class, ("radDockableObject " + CssClass).Trim());
        }
        protected override void RenderContents(HtmlTextWriter writer)
        {
            var zone = Parent as RadDockingZone;
            bool titleBar = (zone?.DockEnabled ?? true) || ShowTitleBarWhenDisabled;
            if (titleBar)
            {
                writer.Write($"<div class=\"radDockTitle\"><span>{Text}</span><span class=\"radDockCommands\" style=\"float:right\">");
                string dir = (Page == null ? null : FindManager(Page))?.RadControlsDir ?? "";
                foreach (var c in Commands)
                {
                    string img = c.Image.Length == 0 ? HttpUtility.HtmlEncode(c.Name) : $"<img src=\"{HttpUtility.HtmlAttributeEncode(dir + "Dock/" + c.Image)}\" alt=\"{HttpUtility.HtmlAttributeEncode(c.ToolTip)}\" />";
                    string href = c.OnClientCommand.Length > 0
                        ? $"javascript:void({c.OnClientCommand}(document.getElementById('{ClientID}'),{{Name:'{HttpUtility.JavaScriptStringEncode(c.Name)}'}}))"
                        : Page?.ClientScript.GetPostBackClientHyperlink(this, c.Name);
                    writer.Write($"<a href=\"{HttpUtility.HtmlAttributeEncode(href)}\" title=\"{HttpUtility.HtmlAttributeEncode(c.ToolTip)}\">{img}</a>");
                }
                writer.Write("</span></div>");
            }
            writer.Write("<div class=\"radDockContent\">");
            Container.RenderControl(writer);
            writer.Write("</div>");
        }

        internal static RadDockingManager FindManager(Control root) =>
            root is RadDockingManager m ? m : root.Controls.Cast<Control>().Select(FindManager).FirstOrDefault(x => x != null);
    }

    /// <summary>A box of dockable objects, stacked or side by side.</summary>
    public class RadDockingZone : WebControl
    {
        public RadDockingZone() : base(HtmlTextWriterTag.Div) { }
        public bool DockEnabled { get; set; } = true;
        /// <summary>
        /// Type only sets whether children are laid out inline-block; the stub's zones take no
        /// dragged objects, since nothing here lets an object move between zones as the real
        /// docking zones do.
        /// </summary>
        public RadDockingZoneTypeFlags Type { get; set; } = RadDockingZoneTypeFlags.Vertical;
        public bool IsHorizontal => Type == RadDockingZoneTypeFlags.Horizontal_Bottom;
        public List<RadDockableObject> DockableObjects => Controls.OfType<RadDockableObject>().ToList();
        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            base.AddAttributesToRender(writer);
            writer.AddAttribute(HtmlTextWriterAttribute.Class, ("radDockingZone " + CssClass).Trim());
        }
        protected override void RenderContents(HtmlTextWriter writer)
        {
            foreach (Control c in Controls)
            {
                if (IsHorizontal && c is WebControl w) w.Style["display"] = "inline-block";
                c.RenderControl(writer);
            }
        }
    }

    public class RadDockingZoneCollection : List<RadDockingZone>
    {
        internal RadDockingZoneCollection(IEnumerable<RadDockingZone> zones) : base(zones) { }
        public RadDockingZone this[string id] => this.FirstOrDefault(z => z.ID == id);
    }

    /// <summary>Finds the page's docking zones and gives the page the dock client functions.</summary>
    public class RadDockingManager : WebControl
    {
        /// <summary>
        /// This DockEnabled is never read by the stub, so setting it false turns nothing off; only
        /// a zone's own DockEnabled, together with ShowTitleBarWhenDisabled, decides whether an
        /// object shows its title bar.
        /// </summary>
        public bool DockEnabled { get; set; } = true;
        public string RadControlsDir { get; set; } = "~/RadControls/";
        public string SkinsPath { get; set; } = "";
        public string Skin { get; set; } = "";
        public RadDockingZoneCollection DockingZones => new RadDockingZoneCollection(Page == null ? new RadDockingZone[0] : Zones(Page));
        // the zones of the page, and the zones within a zone's contents (a divider's columns)
        static IEnumerable<RadDockingZone> Zones(Control c) =>
            c.Controls.Cast<Control>().SelectMany(x => x is RadDockingZone z ? new[] { z }.Concat(Zones(z)) : Zones(x));

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            Page?.ClientScript.RegisterClientScriptBlock(typeof(RadDockingManager), "RadDock", DockScript.Text, true);
        }
        protected override void Render(HtmlTextWriter writer)
        {
            if (SkinsPath.Length > 0 && Skin.Length > 0)
                writer.Write($"<link rel=\"stylesheet\" type=\"text/css\" href=\"{HttpUtility.HtmlAttributeEncode(SkinsPath + Skin + "/Dock.css")}\" />");
        }
    }
}
