/*
 * Holds a policy repository's metadata and its policies, and checks policy aliases each time the
 * Policies array is assigned. The setter runs UpdateAliases before it stores the array. A blank
 * alias is filled from the policy name, and a duplicate alias stops the assignment by throwing
 * before the field is set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Lorvavex.Workflow.Rules.Objects;
using Lorvavex.Workflow.Exceptions;
using Lorvavex.Workflow.Rules.Interfaces;
using DrataVia.Library;

namespace Lorvavex.Workflow.Rules.Domain
{
    public class PolicyRepositoryInfo : IPolicyRepository
    {
        #region IPolicyRepository members

        public int Id { get; set; }
        public string Identifier { get; set; }
        public string FamilyIdentifier { get; set; }
        public string Name { get; set; }
        public int RulesRepositoryId { get; set; }
        public PolicyType Type { get; set; }
        public bool ShowInferenceResult { get; set; }
        public DateTimeOffset? PublishDate { get; set; }
        public int Publisher { get; set; }
        public int Version { get; set; }
        public int AreaId { get; set; }

        private Policy[] _policies;

        public Policy[] Policies
        {
            get 
            {
                return _policies;
            }
            set
            {
                UpdateAliases(ref value);
                _policies = value;
            }
        }

        /// <summary>
        /// Null or empty arrays pass through untouched. Aliases are compared after lower-casing and
        /// trimming, so "Credit " and "credit" both become "credit" and throw the duplicate-alias
        /// error naming "credit".
        /// </summary>
        private void UpdateAliases(ref Policy[] policies)
        {
            if (policies?.Any() == true)
            {
                foreach (Policy p in policies.Where(p => string.IsNullOrWhiteSpace(p.Alias)))
                {
                    // A policy with neither an alias nor a name cannot get an alias, so the whole
                    // assignment fails.
                    if (string.IsNullOrWhiteSpace(p.Name))
                        throw new MissingValueException(MngGlossary.GetText("missingnamealias"));
                    // The alias is written onto the caller's Policy object, so earlier policies
                    // may already carry filled aliases if a later check throws.
                    p.Alias = p.Name.ClearString();
                }

                foreach (string alias in policies.Select(v => v.Alias.ToLower().Trim()).Distinct())
                {
                    if (policies.Where(v => v.Alias.ToLower().Trim().Equals(alias)).Count() > 1)
                        throw new Exception(string.Format(MngGlossary.GetText("dupalias"), alias));
                }
            }
        }

        

        #endregion

        /// <summary>
        /// Dictionary of Key = policyRepId, Value = policyRep Name
        /// </summary>
        public Dictionary<int, string> Processes { get; set; }
    }
}
