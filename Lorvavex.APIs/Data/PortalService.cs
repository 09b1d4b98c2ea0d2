using System.Collections.Generic;
using System.Linq;
using Lorvavex.APIs.Interfaces;
using Lorvavex.APIs.Models;
using PortalLists = DrataVia.ValdaRex.PortalCore.Lists.Portal;
using ValueObjects = DrataVia.ValdaRex.ValueObjects;

namespace Lorvavex.APIs.Data
{
    /// <summary>
    /// Portals, areas and pages the current user may see, from the portal's own role-filtered lists.
    /// </summary>
    public class PortalService : IPortalService
    {
        public List<Portal> ListPortals(bool forceCheckEvenForSiteAdmin = true, bool adminMode = true)
        {
            return PortalLists.LoadPortals(forceCheckEvenForSiteAdmin, adminMode)
                .Select(p => new Portal(p.Id, p.Name, p.Alias)).ToList();
        }

        /// <summary>
        /// Category "AdminArea" keeps the areas the user administers; any other gives them all.
        /// </summary>
        public List<Portal> GetAreas(string category, int portalId)
        {
            return PortalLists.GetAreas(category, portalId).OfType<ValueObjects.Area>()
                .Select(a => new Portal(a.Id, a.Name, a.Alias)).ToList();
        }

        /// <summary>
        /// Published pages; category "AdminPage" keeps those the user may read.
        /// </summary>
        public List<Portal> GetPages(string category, int areaId)
        {
            return PortalLists.GetPages(category, areaId).OfType<ValueObjects.PortalPage>()
                .Select(p => new Portal(p.Id, p.Title, p.Alias)).ToList();
        }
    }
}
