/*
 * Maps a versioned policy repository row to table ZWPRP_POLICY_REPOSITORY through the DataMapper
 * attributes, and holds the whole policy tree in one JSON column. The private PolicySet property
 * carries that column, serializing and deserializing Policies, while the JSON serializer skips
 * PolicySet itself. Equals compares a hash built from identifying fields and the text of the
 * policies.
 */
using DrataVia.DataMapper.DMPAttributes;
using Lorvavex.Workflow.Rules.Interfaces;
using Newtonsoft.Json;
using System;
using System.Linq;
using System.Text;

namespace Lorvavex.Workflow.Rules.Objects
{
    /// <summary>
    /// Policy Repository
    /// </summary>
    [Serializable]
    [DMPTableClassAttribute("WFWorkflow", "ZWPRP_POLICY_REPOSITORY")]
    public class PolicyRepository : IPolicyRepository
    {
        #region Common 
        [DMPIdPropertyAttribute("PRP_N_ID", 0, false)]
        public int Id { get; set; }

        [DMPPropertyAttribute("PRP_C_IDENTIFIER", 0)]
        public string Identifier { get; set; }

        [DMPPropertyAttribute("PRP_C_FAMILYIDENTIFIER", 0)]
        public string FamilyIdentifier { get; set; }

        [DMPPropertyAttribute("PRP_C_NAME", 0)]
        public string Name { get; set; }

        [DMPPropertyAttribute("PRP_RRP_N_ID", 0)]
        public int RulesRepositoryId { get; set; }

        [DMPPropertyAttribute("PRP_N_TYPE", 0)]
        public PolicyType Type { get; set; }

        [DMPPropertyAttribute("PRP_B_SHOWINFRESULT", 0)]
        public bool ShowInferenceResult { get; set; }

        [DMPPropertyAttribute("PRP_D_PUBLISHDATE", 0)]
        public DateTimeOffset? PublishDate { get; set; }

        [DMPPropertyAttribute("PRP_N_PUBLISHER", 0)]
        public int Publisher { get; set; }

        [DMPPropertyAttribute("PRP_N_VERSION", 0)]
        public int Version { get; set; }

        [DMPPropertyAttribute("PRP_N_AREAID", 0)]
        public int AreaId { get; set; }

        public Policy[] Policies { get; set; }

        [JsonIgnore]
        [DMPPropertyAttribute("PRP_C_POLICIES", 0)]
        private string PolicySet
        {
            // A null or empty Policies array is stored as null, and a blank column reads back as
            // null Policies, so an empty array does not survive a round trip.
            get
            {
                if (Policies != null && Policies.Any())
                    return JsonConvert.SerializeObject(this.Policies);
                return null;
            }
            set
            {
                Policies = string.IsNullOrWhiteSpace(value) ? null : JsonConvert.DeserializeObject<Policy[]>(value);
            }
        }

        /// <summary>
        /// Equality ignores Id, RulesRepositoryId, Type, ShowInferenceResult, PublishDate,
        /// Publisher and Version. A republished copy with the same identifiers, name, area and
        /// policies therefore compares equal to its source.
        /// </summary>
        public override bool Equals(object obj)
        {
            return obj is PolicyRepository && ((PolicyRepository)obj).UniqueIdentifier == this.UniqueIdentifier;
        }

        /// <summary>
        /// Hashes the concatenation of identifier, family identifier, name, area id and the
        /// policies text. String hash codes can differ between processes, so the value only serves
        /// comparisons within one run.
        /// </summary>
        private int UniqueIdentifier
        {
            get
            {
                StringBuilder sb = new StringBuilder();
                sb.Append(Identifier);
                sb.Append(FamilyIdentifier);
                sb.Append(Name);
                sb.Append(AreaId);
                if (Policies != null && Policies.Any())
                    sb.Append(string.Join(";", Policies.Select(p => p.ToString())));
                return sb.ToString().GetHashCode();
            }
        }

        #endregion
    }
}
