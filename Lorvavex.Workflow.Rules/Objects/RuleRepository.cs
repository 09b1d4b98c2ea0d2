/*
 * Maps a rule repository row to table ZWRRP_RULE_REPOSITORY, keeping its parameters and rules in
 * two JSON columns carried by the private ParamSet and RuleSet properties. Those properties
 * serialize the public arrays for the mapper, and the JSON serializer skips them. Equals compares
 * a hash of identifying fields, parameter definitions and each rule's alias and generated
 * expression.
 */
using DrataVia.DataMapper.DMPAttributes;
using DrataVia.WFWorkflow.Objects;
using Lorvavex.Workflow.Rules.Interfaces;
using Newtonsoft.Json;
using System;
using System.Linq;
using System.Text;

namespace Lorvavex.Workflow.Rules.Objects
{
    [Serializable]
    /// <summary>
    /// Rules Repository
    /// </summary>
    [DMPTableClassAttribute("WFWorkflow", "ZWRRP_RULE_REPOSITORY")]
    public class RuleRepository : IRuleRepository
    {
        #region Common Variables

        [DMPIdPropertyAttribute("RRP_N_ID", 0, false)]
        public int Id { get; set; }

        [DMPPropertyAttribute("RRP_C_IDENTIFIER", 0)]
        public string Identifier { get; set; }

        [DMPPropertyAttribute("RRP_C_FAMILYIDENTIFIER", 0)]
        public string FamilyIdentifier { get; set; }

        [DMPPropertyAttribute("RRP_C_NAME", 0)]
        public string Name { get; set; }

        [DMPPropertyAttribute("RRP_D_PUBLISHDATE", 0)]
        public DateTimeOffset? PublishDate { get; set; }

        [DMPPropertyAttribute("RRP_N_PUBLISHER", 0)]
        public int Publisher { get; set; }

        [DMPPropertyAttribute("RRP_N_VERSION", 0)]
        public int Version { get; set; }

        [DMPPropertyAttribute("RRP_N_AREAID", 0)]
        public int AreaId { get; set; } // ZWMNG_AREA

        [JsonIgnore]
        [DMPPropertyAttribute("RRP_C_PARAMETERS", 0)]
        private string ParamSet
        {
            // An empty Parameters array is stored as null, and a blank column reads back as null,
            // as with RuleSet below.
            get
            {
                if (Parameters != null && Parameters.Any())
                    return JsonConvert.SerializeObject(this.Parameters);
                return null;
            }
            set
            {
                Parameters = string.IsNullOrWhiteSpace(value) ? null : JsonConvert.DeserializeObject<RuleParameter[]>(value);
            }
        }

        // Not Stored
        public RuleParameter[] Parameters { get; set; }

        [JsonIgnore]
        [DMPPropertyAttribute("RRP_C_RULES", 0)]
        private string RuleSet
        {
            get
            {
                if (Rules != null && Rules.Any())
                    return JsonConvert.SerializeObject(this.Rules);
                return null;
            }
            set
            {
                // Rule's Expression and Text are marked JsonIgnore, so only Id, Alias and Content
                // come back from the column, and both strings are rebuilt on demand.
                Rules = string.IsNullOrWhiteSpace(value) ? null : JsonConvert.DeserializeObject<Rule[]>(value);
            }
        } // Use to store the RuleSet as Json

        // Not Stored
        public Rule[] Rules { get; set; } // Not stored

        /// <summary>
        /// Id, PublishDate, Publisher and Version are left out, so two versions with the same
        /// identifiers, area and content compare equal.
        /// </summary>
        public override bool Equals(object obj)
        {
            return obj is RuleRepository && ((RuleRepository)obj).UniqueIdentifier == this.UniqueIdentifier;
        }

        private int UniqueIdentifier
        {
            get
            {
                // Each parameter adds name, default value and numeric type code separated by "/",
                // and the entries are joined by ";". Building each rule's Expression here also
                // reformats the operands of its parts in place.
                StringBuilder sb = new StringBuilder();
                sb.Append(Identifier);
                sb.Append(FamilyIdentifier);
                sb.Append(Name);
                sb.Append(AreaId);
                if (Parameters != null && Parameters.Any())
                    sb.Append(string.Join(";", Parameters.Select(p => $"{p.Name}/{p.DefaultValue}/{(int)p.Type}")));
                if (Rules != null && Rules.Any())
                    sb.Append(string.Join(";", Rules.Select(r => r.Alias + "/" + r.Expression))); // Only alias and expression will be compared
                return sb.ToString().GetHashCode();
            }
        }

        #region Temporary Code
        public string PublisherName
        {
            get { return null; }
            set { }
        }

        #endregion
    }
    #endregion
}
