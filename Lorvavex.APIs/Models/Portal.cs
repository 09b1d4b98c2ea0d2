using DrataVia.Library;

namespace Lorvavex.APIs.Models
{
    /// <summary>
    /// A portal, area or page as the API lists it. Key is the encoded id that api/areas and
    /// api/pages take back (portalId, areaId).
    /// </summary>
    public class Portal
    {
        public Portal(int id, string name, string alias)
        {
            Id = id;
            Key = Encryption.EncNumber(id);
            Name = name;
            Alias = alias;
        }

        public int Id { get; set; }
        public string Key { get; set; }
        public string Name { get; set; }
        public string Alias { get; set; }
    }
}
