/*
 * Adds the rules engine entries to the administration menus when the module is provisioned.
 * SetupModule looks up the "Admin" and "AdminNew" menus and runs AjustarMenu on each one that
 * exists with a positive Id. AjustarMenu adds a parent entry and two child pages, registers en-US
 * names for their name keys and clears the cache. If the rule repository URL is already listed in
 * that menu, it skips all of this, so a repeated run adds nothing. GetMenuHier picks the
 * three-digit hierarchy code for the parent entry from the codes already used under that menu.
 */
using System.Linq;
using DrataVia.DataMapper;
using DrataVia.DataMapper.DMPAttributes;
using DrataVia.DataMapper.DMPAttributes.Interfaces;
using DrataVia.Menu.Management;
using DrataVia.Objects;
using DrataVia.WFWorkflow.Objects;
using MenuItem = DrataVia.Menu.Management.MenuItem;
using MenuTranslation = DrataVia.Menu.Management.MenuTranslation;
using Menu_MenuItem = DrataVia.Objects.MenuItem;
using Menu_Translation = DrataVia.Objects.MenuTranslation;

namespace Lorvavex.Workflow.Rules.Engine
{
    public static class Setup
    {
        /// <summary>
        /// Method that is called by DB package provisioning.
        /// Create menu entries, setup permissions are all here.
        /// </summary>
        /// <param name="moduleInfo">Module instance created</param>
        public static void SetupModule(Modulo moduleInfo)
        {
            // A menu missing under either alias is skipped without error.
            var menuInfo = MenuConfig.GetInfobyAlias("Admin");
            if (menuInfo != null && menuInfo.Id > 0)
            {
                AjustarMenu(menuInfo);
            }
            menuInfo = MenuConfig.GetInfobyAlias("AdminNew");
            if (menuInfo != null && menuInfo.Id > 0)
            {
                AjustarMenu(menuInfo);
            }
        }

        private static void AjustarMenu(Menu menuInfo)
        {
            //_menu admin
            var menuItem = MenuItem.List(menuInfo.MenuAlias, "/WFAdmin/wfworkflow/repositorioregras.aspx").FirstOrDefault();
            // The rule repository URL serves as the marker that setup already ran for this menu.
            if (menuItem == null)
            {
                // The parent entry's code prefixes both child entries, so "005" gives children
                // "005001" and "005002".
                var processosItem = GetMenuHier(menuInfo.Id);

                //Submenu
                MenuItem.Add(new Menu_MenuItem
                {
                    CSSClass = string.Empty,
                    Hierarchy = processosItem,
                    Icon = @"<svg width=""24"" height=""24"" viewBox=""0 0 24 24"" fill=""none"" stroke-width=""2"" stroke-linecap=""round"" stroke-linejoin=""round""><path d=""M21 16V8a2 2 0 0 0-1-1.73l-7-4a2 2 0 0 0-2 0l-7 4A2 2 0 0 0 3 8v8a2 2 0 0 0 1 1.73l7 4a2 2 0 0 0 2 0l7-4A2 2 0 0 0 21 16z""></path><polyline points=""7.5 4.21 12 6.81 16.5 4.21""></polyline><polyline points=""7.5 19.79 7.5 14.6 3 12""></polyline><polyline points=""21 12 16.5 14.6 16.5 19.79""></polyline><polyline points=""3.27 6.96 12 12.01 20.73 6.96""></polyline><line x1=""12"" y1=""22.08"" x2=""12"" y2=""12""></line></svg>",
                    Language = "pt-BR",
                    LocalOnly = false,
                    Name = "Motor de regras",
                    NameKey = "rulesengine",
                    ParentMenu = menuInfo,
                    Readers = "-4;-1;-3;-7;",
                    Statusbar = string.Empty,
                    SystemMenu = false,
                    Target = "_self",
                    Url = "#"
                });
                // The children keep the same ParentMenu and Readers as the parent entry, and their
                // place under it comes only from the code prefix.
                MenuItem.Add(new Menu_MenuItem
                {
                    CSSClass = string.Empty,
                    Hierarchy = processosItem + "001",
                    Language = "pt-BR",
                    LocalOnly = false,
                    Name = "Repositório de regras",
                    NameKey = "rulerepository",
                    ParentMenu = menuInfo,
                    Readers = "-4;-1;-3;-7;",
                    Statusbar = string.Empty,
                    SystemMenu = false,
                    Target = "_self",
                    Url = "/WFAdmin/wfworkflow/repositorioregras.aspx",
                });
                MenuItem.Add(new Menu_MenuItem
                {
                    CSSClass = string.Empty,
                    Hierarchy = processosItem + "002",
                    Language = "pt-BR",
                    LocalOnly = false,
                    Name = "Repositório de políticas",
                    NameKey = "policyrepository",
                    ParentMenu = menuInfo,
                    Readers = "-4;-1;-3;-7;",
                    Statusbar = string.Empty,
                    SystemMenu = false,
                    Target = "_self",
                    Url = "/WFAdmin/wfworkflow/repositoriopoliticas.aspx",
                });

                // The name keys set on the items above link each entry to its en-US text.
                MenuTranslation.Add(new Menu_Translation { Language = "en-US", NameKey = "rulesengine", Message = "Rules Engine" });
                MenuTranslation.Add(new Menu_Translation { Language = "en-US", NameKey = "rulerepository", Message = "Rules Repository" });
                MenuTranslation.Add(new Menu_Translation { Language = "en-US", NameKey = "policyrepository", Message = "Policy Repository" });

                // The cache is cleared only when items were added, so the new entries can show up.
                Cache.ClearAllCache();
            }
        }

        /// <summary>
        /// Get next available hierarchy in admin menu
        /// </summary>
        /// <param name="menuId">ID of menu entry</param>
        /// <returns>Menu hierarchy for subentry</returns>
        private static string GetMenuHier(int menuId)
        {
            // Only items of this menu named "processos" are matched, ignoring case. The length
            // check below keeps three-character, top-level codes only.
            var filter = Filter.CreateFilter(Expressions.CreateFilter("ParentMenu.Id", IListFilter.CompareType.Equal, menuId, true));
            filter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Name", IListFilter.CompareType.Equal, "processos", true)));
            var processosItem = MenuItem.List(null, filter, 0, 0, null).Where(m => m.Hierarchy.Length == 3).FirstOrDefault();
            // With no "processos" entry, the fixed code "999" is used without checking whether it
            // is free.
            if (processosItem == null)
                return "999";
            // The new entry takes the first free slot after "processos". For "004" with "005" free
            // this gives "005". A non-numeric code makes int.Parse throw.
            var used = MenuItem.List(null, Filter.CreateFilter(Expressions.CreateFilter("ParentMenu.Id", IListFilter.CompareType.Equal, menuId, true)), 0, 0, null)
                .Where(m => m.Hierarchy.Length == 3).Select(m => m.Hierarchy).ToList();
            // The code is exactly three characters here, so the substring is the whole code.
            var next = int.Parse(processosItem.Hierarchy.Substring(0, 3)) + 1;
            // The used list holds top-level codes only, and "000" pads each candidate to three
            // digits, for example 7 to "007".
            while (used.Contains(next.ToString("000")))
                next++;
            return next.ToString("000");
        }
    }
}
