using System.Collections.Generic;
using System.Linq;
using Lorvavex.APIs.Models.Interfaces;

namespace Lorvavex.APIs.Models
{
    /// <summary>
    /// A loaded menu as the API gives it: its items as a tree, each under the item whose hierarchy
    /// code is its own less the last three characters ("004001" under "004"). The stored objects
    /// are not sent as they are, since each item points back to its menu.
    /// </summary>
    public class Menu
    {
        public Menu(DrataVia.Objects.Menu menu)
        {
            Id = menu.Id;
            Alias = menu.MenuAlias;
            Items = new List<MenuItem>();
            var added = new Dictionary<string, MenuItem>();
            if (menu.Items == null) return;
            foreach (DrataVia.Objects.MenuItem item in menu.Items.Where(i => !string.IsNullOrWhiteSpace(i.Hierarchy)).OrderBy(i => i.Hierarchy.Trim()))
            {
                var entry = new MenuItem(item);
                string hierarchy = item.Hierarchy.Trim();
                MenuItem parent;
                // An item whose parent is not in the list (hidden or missing) stays at the top.
                if (hierarchy.Length > 3 && added.TryGetValue(hierarchy.Substring(0, hierarchy.Length - 3), out parent))
                    parent.Children.Add(entry);
                else
                    Items.Add(entry);
                added[hierarchy] = entry;
            }
        }

        public int Id { get; set; }
        public string Alias { get; set; }
        public List<MenuItem> Items { get; set; }
    }

    public class MenuItem : IChield<MenuItem>
    {
        public MenuItem(DrataVia.Objects.MenuItem item)
        {
            Id = item.Id;
            Name = item.Name;
            Url = item.Url;
            Target = item.Target;
            Icon = item.Icon;
            Image = item.Image;
            CSSClass = item.CSSClass;
            Statusbar = item.Statusbar;
            Hierarchy = item.Hierarchy;
            Children = new List<MenuItem>();
        }

        public int Id { get; set; }
        public string Name { get; set; }
        public string Url { get; set; }
        public string Target { get; set; }
        public string Icon { get; set; }
        public string Image { get; set; }
        public string CSSClass { get; set; }
        public string Statusbar { get; set; }
        public string Hierarchy { get; set; }
        public List<MenuItem> Children { get; set; }
    }
}
