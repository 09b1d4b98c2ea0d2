/*
 * Reads, saves, deletes, publishes, lists, exports and imports policy repositories through static
 * repository objects that every instance shares. Save and Publish both run Validate, which fills
 * identity fields on new items, blocks changes to published items or their identity, forces
 * scoring results and, on publish, publishes the linked rules repository first. Export writes the
 * policy and its rules repository as one JSON object; FamilyExists, ExistingPolicy and
 * ImportContent read that same shape back. Several public entry points check the module license
 * before doing anything else.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SELVILOR.License;
using Lorvavex.Workflow.Rules.Engine;
using Lorvavex.Workflow.Rules.Interfaces;
using Lorvavex.Workflow.Rules.Objects;
using Newtonsoft.Json;
using Lorvavex.AccessManagement;
using DrataVia.Library;
using DrataVia.Monitoring;
using DrataVia.AccessManagement.AdvancedManagement;
using Lorvavex.Workflow.Exceptions;
using DrataVia.WFWorkflow.Objects.Abstractions;
using DrataVia.WFWorkflow.Domain;
using DrataVia.ValdaRex.Management;

namespace Lorvavex.Workflow.Rules.Domain
{
    public class PolicyManagement : IPolicyManagement
    {
        /// <summary>
        /// Static, so every PolicyManagement instance reads and writes through these same
        /// repository and rule manager objects.
        /// </summary>
        static Managers.PolicyRepository policies = new Managers.PolicyRepository();
        static Managers.RuleRepository rules = new Managers.RuleRepository();
        static RuleManagement rulemanager = new RuleManagement();

        /// <summary>
        /// Returns two fixed definitions. Analysis takes its scenario limit from the
        /// "Lorvavex.Rules.MaxAnalysisScenarios" setting, with 200 as the default, while Scoring
        /// always allows exactly one scenario.
        /// </summary>
        public IEnumerable<PolicyTypeDef> ListTypes()
        {
            return new List<PolicyTypeDef> {
                new PolicyTypeDef { Type=PolicyType.Analysis, 
                                    Name= MngGlossary.GetText("analisys"), 
                                    MaxScenarios = DrataVia.Library.Settings.GetSetting<int>("Lorvavex.Rules.MaxAnalysisScenarios", 200) 
                                  },
                new PolicyTypeDef { Type=PolicyType.Scoring, 
                                    Name= MngGlossary.GetText("scoring"),
                                    MaxScenarios = 1
                                  }
            };
        }

        public PolicyRepositoryInfo Get(int id)
        {
            CheckLicense();
            // If the repository yields null, ToPolicyRepositoryInfo passes it through, so the
            // caller gets null rather than an exception.
            return ToPolicyRepositoryInfo(policies.Get(id));
        }

        public PolicyRepositoryInfo GetbyIdentifier(string identifier)
        {
            CheckLicense();
            // Searches by the "Identifier" field, which identifies one version, while the family
            // identifier groups all versions of one policy.
            return ToPolicyRepositoryInfo(policies.Find("Identifier", identifier));
        }

        /// <summary>
        /// Lookups by family identifier pick one version of the family; a missing result comes back
        /// as null.
        /// </summary>
        public PolicyRepositoryInfo GetCurrentActive(string familyidentifier)
        {
            return ToPolicyRepositoryInfo(policies.GetCurrentActive(familyidentifier));
        }

        public PolicyRepositoryInfo GetCurrentEdit(string familyidentifier)
        {
            return ToPolicyRepositoryInfo(policies.GetCurrentEdit(familyidentifier));
        }

        public PolicyRepositoryInfo GetNewVersion(string repIdentifier)
        {
            return ToPolicyRepositoryInfo(policies.GetNewVersion(repIdentifier));
        }

        /// <summary>
        /// Validate runs before the conversion because it may assign GUIDs and raise the version to
        /// 1 on the incoming object. For example, a new item with empty identifiers and version 0
        /// is stored with two fresh GUIDs and version 1. Id 0 means create and returns what
        /// CreateNew produced.
        /// </summary>
        public PolicyRepositoryInfo Save(PolicyRepositoryInfo itemInfo)
        {
            CheckLicense();
            Validate(itemInfo, false);
            Objects.PolicyRepository repInfo = ToPolicyRepository(itemInfo);
            if (itemInfo.Id == 0)
                return ToPolicyRepositoryInfo(policies.CreateNew(repInfo));
            else
            {
                // The update branch returns the converted request object itself, not a fresh read
                // from the store.
                policies.Update(repInfo);

                return ToPolicyRepositoryInfo(repInfo);
            }
        }

        /// <summary>
        /// Get performs the license check here. AddProcesses fills Processes with every non-deleted
        /// process whose policy activity points at this repository, and any such process blocks the
        /// delete.
        /// </summary>
        public void Delete(int repositoryId)
        {
            var curInfo = this.Get(repositoryId);
            curInfo = AddProcesses(curInfo);

            // Check if the repository is not used by atividade
            var curProcessList = curInfo.Processes;
            if (curProcessList != null && curProcessList.Any())
                throw new InvalidOperationException(MngGlossary.GetText("errrepnotempty"));

            policies.Delete(repositoryId);
        }

        /// <summary>
        /// Validate is called with IsPublish set, so an unpublished rules repository is published
        /// first. Because Validate rejects items that already have a PublishDate, publishing an
        /// already published repository throws errpublished.
        /// </summary>
        public void Publish(int repositoryId)
        {
            CheckLicense();
            var repInfo = policies.Get(repositoryId);
            if (repInfo == null)
                throw new Exception(string.Format("The policy repository [{0}] could not be found!", repositoryId));

            Validate(ToPolicyRepositoryInfo(repInfo), true);

            // Uses local server time. The publisher is the interactive user when one exists, and
            // otherwise the API-authorized user.
            repInfo.PublishDate = System.DateTime.Now;
            if (UserInfoManager.CurrentUser != null)
                repInfo.Publisher = UserInfoManager.CurrentUser.Id;
            else
                repInfo.Publisher = APIAuthorization.User.Id;

            policies.Update(repInfo);
        }

        /// <summary>
        /// Returns null, not an empty sequence, when nothing matches. With addProcesses set,
        /// AddProcesses runs once per item, and each call lists all policy activities again.
        /// </summary>
        public IEnumerable<PolicyRepositoryInfo> List(int areaId, string orderbyFieldName, bool orderAscending, bool addProcesses = false, bool includeGlobal=false)
        {
            CheckLicense();
            var result = policies.List(areaId, orderbyFieldName, orderAscending, includeGlobal);
            if (result != null && result.Any())
            {
                // Convert list to Info
                var list = result.Select(r => ToPolicyRepositoryInfo(r)).ToArray();

                // Check if it's to add processes information
                if (!addProcesses)
                    return list;

                return list.Select(r => AddProcesses(r)).ToArray();
            }

            return null;
        }

        /// <summary>
        /// Like List, this returns null when nothing is found.
        /// </summary>
        public IEnumerable<PolicyRepositoryInfo> ListPublished(int areaId)
        {
            CheckLicense();
            var result = policies.ListPublished(areaId);
            if (result != null && result.Any())
            {
                return result.Select(r => ToPolicyRepositoryInfo(r)).ToArray();
            }

            return null;
        }

        /// <summary>
        /// With no alias, the parameters for every policy are collected and returned.
        /// </summary>
        public IEnumerable<RuleParameter> ListPolicyParams(int repositoryId, string policyAlias = null)
        {
            // The rules repository referenced by the policy repository supplies the parameters for
            // each rule used in a condition.
            var polInfo = policies.Get(repositoryId);
            if (polInfo == null)
                throw new Exception(string.Format("The policy repository [{0}] could not be found!", repositoryId));

            var rulesRep = rulemanager.Get(polInfo.RulesRepositoryId);
            var returnList = new List<RuleParameter>();

            // Check if a specific policy is defined
            if (string.IsNullOrWhiteSpace(policyAlias))
            {
                // Assign list os params
                foreach (var pol in polInfo.Policies)
                    AppendPolicy(rulesRep, pol, ref returnList);

                return returnList;
            }
            else
            {
                // The alias comparison is ordinal and case-sensitive, and the first matching
                // policy is used.
                var pol = polInfo.Policies.Where(p => p.Alias.Equals(policyAlias)).FirstOrDefault();
                if (pol == null)
                    throw new Exception("The policy '" + policyAlias + "' could not be found!");

                AppendPolicy(rulesRep, pol, ref returnList);

                return returnList;
            }
        }

        /// <summary>
        /// Walks scenarios, then their conditions, then the parameters of each condition's rule.
        /// Contains relies on RuleParameter equality, so a rule used by two conditions adds its
        /// parameters only once, in first-seen order.
        /// </summary>
        private void AppendPolicy(RuleRepositoryInfo rulesRep, Policy polInfo, ref List<RuleParameter> returnList)
        {
            foreach (var sce in polInfo.Scenarios)
                foreach (var con in sce.Conditions)
                    foreach (var par in rulesRep.ListRuleParams(con.RuleId))
                        if (!returnList.Contains(par))
                            returnList.Add(par);
        }

        /// <summary>
        /// Mutates and returns the same object. Activities of the policy module are kept when their
        /// configuration points at this repository Id. Distinct process Ids are then resolved,
        /// skipping missing or deleted ones. When there are no activities at all, Processes is left
        /// as it was.
        /// </summary>
        private PolicyRepositoryInfo AddProcesses(PolicyRepositoryInfo repInfo)
        {
            var actList = DrataVia.WFWorkflow.Domain.Atividade.List(0, string.Empty, Engine.PolicyModule.ModuleIdentifier);
            if (actList != null && actList.Any())
            {
                var pids = actList.Where(a => PolicyModule.GetConfiguration(a) != null && PolicyModule.GetConfiguration(a).PolicyRepositoryId == repInfo.Id).Select(a => a.ProcessoId).Distinct();
                var proc = new Dictionary<int, string>();
                foreach (var curPid in pids)
                {
                    var p = Processo.GetInfo(curPid);
                    if (p != null && p.Id > 0 && !p.Deleted)
                        proc.Add(p.Id, p.Nome);
                }
                repInfo.Processes = proc;
            }

            return repInfo;
        }

        /// <summary>
        /// Mutates itemInfo. A new item (Id 0) gets generated identifiers and a version of at least
        /// 1. An existing item must be unpublished in the store and must keep its stored version,
        /// identifier and family identifier. The identifier comparisons ignore case under the
        /// current culture.
        /// </summary>
        private void Validate(PolicyRepositoryInfo itemInfo, bool IsPublish)
        {
            // When new, check the family identifier, identifier and version number
            if (itemInfo.Id == 0)
            {
                if (string.IsNullOrWhiteSpace(itemInfo.FamilyIdentifier))
                    itemInfo.FamilyIdentifier = Guid.NewGuid().ToString();
                if (string.IsNullOrWhiteSpace(itemInfo.Identifier))
                    itemInfo.Identifier = Guid.NewGuid().ToString();
                if (itemInfo.Version < 1)
                    itemInfo.Version = 1;
            }
            else
            {
                // No updates. Check if some data has changed !
                var current = policies.Get(itemInfo.Id);
                // This check runs on every update, both from Save and from Publish, so a published
                // version can never be changed through this class.
                if (current.PublishDate.HasValue)
                    if (current.PublishDate.HasValue)
                        throw new InvalidOperationException(MngGlossary.GetText("errpublished"));

                // The version must match the stored value exactly. A new version is obtained
                // through GetNewVersion, not by editing this field.
                if (current.Version != itemInfo.Version)
                    throw new Exception(MngGlossary.GetText("errchgversion"));
                if (!current.Identifier.Equals(itemInfo.Identifier, StringComparison.CurrentCultureIgnoreCase))
                    throw new Exception(MngGlossary.GetText("errchgidentifier"));
                if (!current.FamilyIdentifier.Equals(itemInfo.FamilyIdentifier, StringComparison.CurrentCultureIgnoreCase))
                    throw new Exception(MngGlossary.GetText("errchgfamilyidentifier"));
            }

            // Scoring policies always have every scenario's Result overwritten with "SCORE". The
            // change reaches the store because Save converts after Validate and Convert shares the
            // Policies reference.
            if (itemInfo.Type == PolicyType.Scoring)
            {
                if (itemInfo.Policies != null && itemInfo.Policies.Any())
                    foreach (var pol in itemInfo.Policies)
                        if (pol.Scenarios != null && pol.Scenarios.Any())
                            foreach (var cen in pol.Scenarios)
                                cen.Result = "SCORE";
            }

            // Publishing requires a published rules repository, at least one policy and at least
            // one scenario in every policy. The error message names the first policy that has no
            // scenarios.
            if (IsPublish)
            {
                // Check the rules Id
                if (!(rules.Get(itemInfo.RulesRepositoryId)).PublishDate.HasValue)
                    rulemanager.Publish(itemInfo.RulesRepositoryId);

                // Check the policies list. It must have at least one item
                if (itemInfo.Policies == null || !itemInfo.Policies.Any())
                    throw new MissingFieldException(MngGlossary.GetText("policyrequired"));

                // check If all policies have scenarios
                if (itemInfo.Policies.Where(p => p.Scenarios == null || !p.Scenarios.Any()).Any())
                    throw new MissingFieldException(string.Format(MngGlossary.GetText("scenariorequired"), itemInfo.Policies.Where(p => p.Scenarios == null || !p.Scenarios.Any()).First().Name));
            }
        }

        #region Import/Export
        /// <summary>
        /// Bundles the stored policy repository and its rules repository into one ExportedPolicy
        /// JSON string, the format that the import methods deserialize.
        /// </summary>
        public string ExportContent(int repId)
        {
            CheckLicense();

            var polInfo = new Objects.ExportedPolicy();

            polInfo.Policy = policies.Get(repId);
            if (polInfo.Policy == null)
                throw new NotFoundException(string.Format("The rules repository {0} cannot be found!", repId));

            polInfo.Rule = rules.Get(polInfo.Policy.RulesRepositoryId);

            return JsonConvert.SerializeObject(polInfo);
        }

        /// <summary>
        /// Rejects an unknown area, or one whose Id is 0, before parsing. It passes true as the
        /// third argument, the same check ImportContent uses to decide whether to overwrite the
        /// family's current edit.
        /// </summary>
        public bool FamilyExists(string contentInfo, int areaId)
        {
            var areaInfo = Area.GetInfo(areaId);
            if (areaInfo == null || areaInfo.Id == 0)
                throw new MissingFieldException(string.Format(MngGlossary.GetText("errinvalidarea"), areaId));

            var polInfo = JsonConvert.DeserializeObject<Objects.ExportedPolicy>(contentInfo);

            return policies.FamilyExists(polInfo.Policy.FamilyIdentifier, areaId, true);
        }

        /// <summary>
        /// Returns the stored repository only when one with the same identifier exists and equals
        /// the imported one, using the stored object's Equals. Any difference, or no match, gives
        /// null.
        /// </summary>
        public PolicyRepositoryInfo ExistingPolicy(string contentInfo, int areaId)
        {
            var areaInfo = Area.GetInfo(areaId);
            if (areaInfo == null || areaInfo.Id == 0)
                throw new MissingFieldException(string.Format(MngGlossary.GetText("errinvalidarea"), areaId));

            var polInfo = JsonConvert.DeserializeObject<Objects.ExportedPolicy>(contentInfo).Policy;

            var existing = policies.Find("Identifier", polInfo.Identifier);
            if (existing == null)
                return null;

            // Change the area Id
            if (areaId != polInfo.AreaId && polInfo.AreaId != Tools.GlobalAreaId())
                polInfo.AreaId = areaId;

            if (existing.Equals(polInfo))
                return ToPolicyRepositoryInfo(existing);

            return null;
        }

        /// <summary>
        /// Any failure, including an invalid area or bad JSON, is raised as an error event and
        /// turns into a null return, so callers must test for null rather than catch.
        /// </summary>
        public PolicyRepositoryInfo ImportContent(string contentInfo, int areaId, string newName = null, bool asNewRepFamily = false, 
            bool forceRuleUpdate = false, bool forceRulePublish = true)
        {
            CheckLicense();

            try
            {
                var areaInfo = Area.GetInfo(areaId);
                if (areaInfo == null || areaInfo.Id == 0)
                    throw new MissingFieldException(string.Format(MngGlossary.GetText("errinvalidarea"), areaId));

                var polInfo = JsonConvert.DeserializeObject<Objects.ExportedPolicy>(contentInfo);

                var repInfo = polInfo.Policy;
                // When the family is found with the false flag but not with the true flag, the
                // import is forced into a brand-new family.
                if (policies.FamilyExists(repInfo.FamilyIdentifier, areaId, false) && !policies.FamilyExists(repInfo.FamilyIdentifier, areaId, true))
                    asNewRepFamily = true;

                // Resets the imported copy into an unpublished version 1 in the target area. This
                // is not affected by the version in the JSON.
                repInfo.Id = 0;
                if (!string.IsNullOrWhiteSpace(newName))
                    repInfo.Name = newName;
                repInfo.AreaId = areaId;
                repInfo.PublishDate = null;
                repInfo.Publisher = 0;
                repInfo.Version = 1;
                if (asNewRepFamily)
                {
                    repInfo.FamilyIdentifier = Guid.NewGuid().ToString();
                    repInfo.Identifier = Guid.NewGuid().ToString();
                    repInfo.Version = 1;
                }

                // Import the rules
                var ruleInfo = polInfo.Rule;
                // Rules move to the target area unless they are global, mirroring the area
                // handling for the policy.
                if (ruleInfo.AreaId != Tools.GlobalAreaId())
                    ruleInfo.AreaId = areaId;

                RuleRepositoryInfo rulesRepInfo;
                // Rules are imported again when forced or when RuleExists reports no match;
                // otherwise the existing rules repository is reused by identifier. Either way, its
                // Id becomes the policy's RulesRepositoryId.
                if (forceRuleUpdate || !rulemanager.RuleExists(ruleInfo))
                    rulesRepInfo = rulemanager.ImportContent(JsonConvert.SerializeObject(ruleInfo), ruleInfo.AreaId,
                        ruleInfo.Name, false);
                else
                    rulesRepInfo = rulemanager.GetbyIdentifier(ruleInfo.Identifier);

                // Check if it is mean to publish
                if (forceRulePublish)
                {
                    // forceRulePublish defaults to true, so an imported or reused rules repository
                    // normally ends up published.
                    if(!rulesRepInfo.PublishDate.HasValue)
                        rulemanager.Publish(rulesRepInfo.Id);
                }

                repInfo.RulesRepositoryId = rulesRepInfo.Id;

                // Change the identifier if there is a policy with the same identifier
                if (policies.Find("Identifier", repInfo.Identifier) != null)
                    repInfo.Identifier = Guid.NewGuid().ToString();

                // check if there is unpublished policy version for the family. If so, it might be changed
                if (policies.FamilyExists(repInfo.FamilyIdentifier, areaId, true))
                {
                    var curEdit = policies.GetNewEdit(repInfo.FamilyIdentifier);
                    repInfo.Id = curEdit.Id;
                    repInfo.Identifier = curEdit.Identifier;
                    repInfo.Version = curEdit.Version;
                }

                // In both branches the method returns repInfo converted, not a reread of the
                // stored object.
                if (repInfo.Id == 0)
                    policies.CreateNew(repInfo);
                else
                    policies.Update(repInfo);

                return ToPolicyRepositoryInfo(repInfo);
            }
            catch (Exception ex)
            {
                Events.Raise(EventTypes.Error, "PolicyRepository Import", ex.ToString(), EventCodes.PolicyImportExportError);
                return null;
            }
        }
        #endregion

        #region Conversion Methods
        /// <summary>
        /// Throws a plain Exception, not a specific exception type, when the policy module feature
        /// is not licensed.
        /// </summary>
        static void CheckLicense()
        {
            if (!Manager.IsFeatureLicensed(Engine.PolicyModule.ModuleIdentifier))
                throw new Exception("The license for the Rules Engine Module was not found!");
        }

        /// <summary>
        /// Null maps to null, which lets the lookup methods return null for missing items without
        /// any extra checks.
        /// </summary>
        static PolicyRepositoryInfo ToPolicyRepositoryInfo(IPolicyRepository rrInfo)
        {
            if (rrInfo == null)
                return null;

            var returnItem = new PolicyRepositoryInfo();
            Convert(rrInfo, returnItem);

            return returnItem;
        }

        static Objects.PolicyRepository ToPolicyRepository(IPolicyRepository rrInfo)
        {
            if (rrInfo == null)
                return null;

            var returnItem = new Objects.PolicyRepository();
            Convert(rrInfo, returnItem);

            return returnItem;
        }

        /// <summary>
        /// Copies field by field, and Policies is a shared reference, not a copy. A property added
        /// to IPolicyRepository must be added here too, or it is lost on every read and save.
        /// </summary>
        static void Convert(IPolicyRepository origin, IPolicyRepository destination)
        {
            destination.Id = origin.Id;
            destination.Identifier = origin.Identifier;
            destination.FamilyIdentifier = origin.FamilyIdentifier;
            destination.Name = origin.Name;
            destination.RulesRepositoryId = origin.RulesRepositoryId;
            destination.Type = origin.Type;
            destination.ShowInferenceResult = origin.ShowInferenceResult;
            destination.PublishDate = origin.PublishDate;
            destination.Publisher = origin.Publisher;
            destination.Version = origin.Version;
            destination.Policies = origin.Policies;
            destination.AreaId = origin.AreaId;
        }
        #endregion
    }
}
