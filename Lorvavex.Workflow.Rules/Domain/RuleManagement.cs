/*
 * Manages rule repositories: it lists operators and parameter types, and it reads, saves, deletes,
 * publishes, exports and imports repositories. Reads and writes go through two static managers,
 * one for rule repositories and one for policy repositories. Storage records become
 * RuleRepositoryInfo objects through Convert, which also resolves the publisher's name. Save and
 * Publish both go through Validate, which fills defaults for new items and rejects changes to a
 * stored repository that has a PublishDate.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DrataVia.Monitoring;
using Lorvavex.Workflow.Exceptions;
using Lorvavex.Workflow.Rules.Objects;
using Lorvavex.Workflow.Rules.Interfaces;
using Lorvavex.Workflow.Rules.Objects.Expressions;
using Newtonsoft.Json;
using Lorvavex.AccessManagement;
using DrataVia.AccessManagement.AdvancedManagement;
using Lorvavex.Workflow.Rules.Engine;

namespace Lorvavex.Workflow.Rules.Domain
{
    public class RuleManagement : IRuleManagement
    {
        /// <summary>
        /// Static, so every RuleManagement instance shares these two managers.
        /// </summary>
        private static Managers.RuleRepository rules = new Managers.RuleRepository();
        private static Managers.PolicyRepository policies = new Managers.PolicyRepository();

        public IEnumerable<Operator> ListOperators()
        {
            return Tools.AllOperators();
        }

        public IEnumerable<Operator> ListLogicalOperators()
        {
            // Two fixed logical operators, "&&" and "||", each labelled with glossary text.
            return new List<Operator>(){
                { new LogicalOperator("&&", MngGlossary.GetText("and"),null)},
                { new LogicalOperator("||", MngGlossary.GetText("or"),null)} 
            };
        }
        public IEnumerable<ParamTypeDef> ListParamTypes()
        {
            // Seven parameter types, each pairing a glossary label with its schema property type.
            return new List<ParamTypeDef>() {
                new ParamTypeDef() { Name = MngGlossary.GetText("tptext"), Type = DrataVia.WFWorkflow.Objects.Schema.SchemaPropertyType.String},
                new ParamTypeDef() { Name = MngGlossary.GetText("tpint"), Type = DrataVia.WFWorkflow.Objects.Schema.SchemaPropertyType.Integer},
                new ParamTypeDef() { Name = MngGlossary.GetText("tpdec"), Type = DrataVia.WFWorkflow.Objects.Schema.SchemaPropertyType.Decimal},
                new ParamTypeDef() { Name = MngGlossary.GetText("tpbool"), Type = DrataVia.WFWorkflow.Objects.Schema.SchemaPropertyType.Boolean},
                new ParamTypeDef() { Name = MngGlossary.GetText("tpdttm"), Type = DrataVia.WFWorkflow.Objects.Schema.SchemaPropertyType.DateTime},
                new ParamTypeDef() { Name = MngGlossary.GetText("tpdt"), Type = DrataVia.WFWorkflow.Objects.Schema.SchemaPropertyType.Date},
                new ParamTypeDef() { Name = MngGlossary.GetText("tptm"), Type = DrataVia.WFWorkflow.Objects.Schema.SchemaPropertyType.Time}
            };
        }

        public RuleRepositoryInfo Get(int id)
        {
            CheckLicense();
            return ToRuleRepositoryInfo(rules.Get(id));
        }

        public RuleRepositoryInfo GetbyIdentifier(string identifier)
        {
            CheckLicense();
            return ToRuleRepositoryInfo(rules.Find("Identifier", identifier));
        }

        /// <summary>
        /// Unlike Get, these family and version lookups skip the license check.
        /// </summary>
        public RuleRepositoryInfo GetCurrentActive(string familyidentifier)
        {
            return ToRuleRepositoryInfo(rules.GetCurrentActive(familyidentifier));
        }

        public RuleRepositoryInfo GetCurrentEdit(string familyidentifier)
        {
            return ToRuleRepositoryInfo(rules.GetCurrentEdit(familyidentifier));
        }

        public RuleRepositoryInfo GetNewVersion(string repIdentifier)
        {
            return ToRuleRepositoryInfo(rules.GetNewVersion(repIdentifier));
        }

        public RuleRepositoryInfo Save(RuleRepositoryInfo itemInfo)
        {
            CheckLicense();

            // Validate runs before conversion because it may fill FamilyIdentifier, Identifier and
            // Version on itemInfo, and those values must reach the copy that is stored.
            Validate(itemInfo, false);

            RuleRepository rule = ToRuleRepository(itemInfo);

            // Id 0 marks a new repository, and the created record is turned into an info object.
            // An update instead returns the converted input as it was sent.
            if (itemInfo.Id == 0)
            {
                return ToRuleRepositoryInfo(rules.CreateNew(rule));
            }
            else
            {
                rules.Update(rule);
                return ToRuleRepositoryInfo(rule);
            }
        }

        public void Delete(int repositoryId)
        {
            // A repository that policy repositories still reference cannot be deleted. AddPolicies
            // fills Policies only when such references exist.
            RuleRepositoryInfo repInfo = Get(repositoryId);
            repInfo = AddPolicies(repInfo);
            if (repInfo.Policies?.Any() == true)
                throw new InvalidOperationException(MngGlossary.GetText("errrulerepnotempty"));

            rules.Delete(repositoryId);
        }

        public void Publish(int repositoryId)
        {
            CheckLicense();

            RuleRepository repositoryInfo = rules.Get(repositoryId);
            if (repositoryInfo == null)
                throw new Exception($"The rules repository [{repositoryId}] coud not be found!");

            if (repositoryInfo.PublishDate.HasValue)
                throw new InvalidOperationException(MngGlossary.GetText("errpublished"));

            // The publisher is the signed-in user when there is one, otherwise the API caller.
            if (UserInfoManager.CurrentUser != null)
                repositoryInfo.Publisher = UserInfoManager.CurrentUser.Id;
            else
                repositoryInfo.Publisher = APIAuthorization.User.Id;

            // This validation runs with isPublish true on a converted copy, before PublishDate is
            // set, because Validate rejects any stored repository that already has a publish date.
            Validate(ToRuleRepositoryInfo(repositoryInfo), true);

            // Once this date is stored, Publish and Save both throw for this repository.
            repositoryInfo.PublishDate = DateTime.Now;

            rules.Update(repositoryInfo);
        }

        public IEnumerable<RuleRepositoryInfo> List(int areaId, string orderbyFieldName, bool orderAscending, bool addPolicies = false, bool includeGlobal = false)
        {
            CheckLicense();
            IEnumerable<RuleRepository> infoSimpleList = rules.List(areaId, orderbyFieldName, orderAscending, includeGlobal);
            // An empty or null result gives null, not an empty sequence, so callers must check for
            // null.
            if (infoSimpleList?.Any() == true)
            {
                RuleRepositoryInfo[] infoList = infoSimpleList.Select(r => ToRuleRepositoryInfo(r)).ToArray();

                if (!addPolicies)
                    return infoList;

                return infoList.Select(r => AddPolicies(r)).ToArray();
            }

            return null;
        }

        /// <summary>
        /// Builds a map from policy repository Id to a label of name and version, so Id 7, "Loans",
        /// version 2 gives 7 -&gt; "Loans - (Versão 2)". Dictionary.Add throws if the same Id
        /// appears twice. When no policy repositories exist, Policies keeps whatever it already
        /// held.
        /// </summary>
        private RuleRepositoryInfo AddPolicies(RuleRepositoryInfo repInfo)
        {
            IEnumerable<PolicyRepository> pols = policies.ListbyRuleRep(repInfo.Id);

            if (pols?.Any() == true)
            {
                Dictionary<int, string> processes = new Dictionary<int, string>();
                foreach (PolicyRepository p in pols)
                {
                    processes.Add(p.Id, $"{p.Name} - (Versão {p.Version})");
                }
                repInfo.Policies = processes;
            }
            return repInfo;
        }

        private void Validate(RuleRepositoryInfo itemInfo, bool isPublish)
        {
            // A new item gets a random GUID as family identifier and as identifier when these are
            // blank, and its version is raised to at least 1.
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
                // An existing item must match the stored record on version, identifier and family
                // identifier. Identifiers are compared ignoring case under the current culture.
                RuleRepository repository = rules.Get(itemInfo.Id);
                if (repository.PublishDate.HasValue)
                    if (repository.PublishDate.HasValue)
                        throw new InvalidOperationException(MngGlossary.GetText("errpublished"));

                if (repository.Version != itemInfo.Version)
                    throw new Exception(MngGlossary.GetText("errchgversion"));

                if (!repository.Identifier.Equals(itemInfo.Identifier, StringComparison.CurrentCultureIgnoreCase))
                    throw new Exception(MngGlossary.GetText("errchgidentifier"));

                if (!repository.FamilyIdentifier.Equals(itemInfo.FamilyIdentifier, StringComparison.CurrentCultureIgnoreCase))
                    throw new Exception(MngGlossary.GetText("errchgfamilyidentifier"));
            }

            // The area must resolve to a record with a nonzero Id, for new and existing items
            // alike.
            DrataVia.ValdaRex.ValueObjects.Area area = DrataVia.ValdaRex.Management.Area.GetInfo(itemInfo.AreaId);
            if (area == null || area.Id == 0)
                throw new MissingFieldException(string.Format(MngGlossary.GetText("errinvalidarea"), itemInfo.AreaId));

            // Only publishing requires content: empty rules are cleared first, and at least one
            // rule must remain.
            if (isPublish)
            {
                itemInfo.ClearEmptyRules();
                if (itemInfo.Rules?.Any() != true)
                    throw new ArgumentNullException($"At least one rule must be added to the repository!");
            }

            // The parameter, rule-Id and type checks run on every save and publish.
            itemInfo.ValidateParameters();
            itemInfo.ValidateRuleIds();
            itemInfo.UpdateTypes();
        }

        public string ExportContent(int repId)
        {
            CheckLicense();
            RuleRepository repInfo = rules.Get(repId);
            if (repInfo == null)
                throw new NotFoundException(string.Format("The rules repository {0} cannot be found!", repId));

            // The stored record is serialized, not an info object, so the JSON matches the
            // RuleRepository type that ImportContent and FamilyExists deserialize.
            return JsonConvert.SerializeObject(repInfo);
        }

        public bool FamilyExists(string contentInfo, int areaId)
        {
            DrataVia.ValdaRex.ValueObjects.Area area = DrataVia.ValdaRex.Management.Area.GetInfo(areaId);
            if (area == null || area.Id == 0)
                throw new MissingFieldException(string.Format(MngGlossary.GetText("errinvalidarea"), areaId));

            // Only FamilyIdentifier is read from the JSON, and the family is looked up in the
            // given area with the flag true.
            RuleRepository rulesInfo = JsonConvert.DeserializeObject<RuleRepository>(contentInfo);
            return rules.FamilyExists(rulesInfo.FamilyIdentifier, areaId, true);
        }

        public bool RuleExists(RuleRepository rulesInfo)
        {
            // Matches by Identifier only and leaves the full comparison to RuleRepository.Equals.
            // No match gives false.
            RuleRepository ruleSource = rules.Find("Identifier", rulesInfo.Identifier);
            if (ruleSource == null) return false;

            return rulesInfo.Equals(ruleSource);
        }

        public RuleRepositoryInfo ImportContent(string contentInfo, int areaId, string newName, bool asNewRepFamily)
        {
            CheckLicense();
            try
            {
                DrataVia.ValdaRex.ValueObjects.Area area = DrataVia.ValdaRex.Management.Area.GetInfo(areaId);
                if (area == null || area.Id == 0)
                    throw new MissingFieldException(string.Format(MngGlossary.GetText("errinvalidarea"), areaId));

                RuleRepository rulesInfo = JsonConvert.DeserializeObject<RuleRepository>(contentInfo);
                // Id is reset so the import creates a new record, unless an existing family takes
                // it over further down.
                rulesInfo.Id = 0;

                // When the family is found with the flag false but not with true, the import is
                // forced into a new family with fresh identifiers.
                if (rules.FamilyExists(rulesInfo.FamilyIdentifier, areaId, false) && !rules.FamilyExists(rulesInfo.FamilyIdentifier, areaId, true))
                { asNewRepFamily = true; }

                if (!string.IsNullOrWhiteSpace(newName))
                    rulesInfo.Name = newName;

                // The imported copy always starts in the target area, unpublished, with no
                // publisher and with version 1.
                rulesInfo.AreaId = areaId;
                rulesInfo.PublishDate = null;
                rulesInfo.Publisher = 0;
                rulesInfo.Version = 1;
                if (asNewRepFamily)
                {
                    rulesInfo.FamilyIdentifier = Guid.NewGuid().ToString();
                    rulesInfo.Identifier = Guid.NewGuid().ToString();
                }

                // A clashing Identifier is replaced by a new GUID, so the import does not reuse
                // another record's identifier.
                if (rules.Find("Identifier", rulesInfo.Identifier) != null)
                    rulesInfo.Identifier = Guid.NewGuid().ToString();

                // If the family exists with the flag true, the import overwrites the record
                // returned by GetNewEdit. It takes that record's Id, Identifier and Version, so
                // the version 1 set above is replaced and the next step updates instead of
                // creating.
                if (rules.FamilyExists(rulesInfo.FamilyIdentifier, areaId, true))
                {
                    RuleRepository existingRuleRep = rules.GetNewEdit(rulesInfo.FamilyIdentifier);
                    rulesInfo.Id = existingRuleRep.Id;
                    rulesInfo.Identifier = existingRuleRep.Identifier;
                    rulesInfo.Version = existingRuleRep.Version;
                }

                if (rulesInfo.Id == 0)
                    rules.CreateNew(rulesInfo);
                else
                    rules.Update(rulesInfo);

                return ToRuleRepositoryInfo(rulesInfo);
            }
            catch (Exception ex)
            {
                // The full exception is logged as an error event, then replaced by a glossary
                // message, so callers get no inner exception.
                Events.Raise(EventTypes.Error, "RuleRepository Import", ex.ToString(), EventCodes.PAManager, null);
                throw new Exception(MngGlossary.GetText(MngGlossary.GetText("errimprep")));
            }
        }

        private void CheckLicense()
        {
            // Get, GetbyIdentifier, Save, Publish, List, ExportContent and ImportContent each call
            // this first.
            if (!SELVILOR.License.Manager.IsFeatureLicensed(Engine.PolicyModule.ModuleIdentifier))
                throw new Exception("The license for the Rules Engine Module was not found!");
        }

        /// <summary>
        /// Null in gives null out. A nonzero Publisher is resolved to the user's full name, or to
        /// "N/A" when no user is found. Publisher 0 leaves PublisherName unset.
        /// </summary>
        private RuleRepositoryInfo ToRuleRepositoryInfo(IRuleRepository rrInfo)
        {
            if (rrInfo == null) return null;

            RuleRepositoryInfo info = new RuleRepositoryInfo();
            Convert(rrInfo, info);

            if (info.Publisher != 0)
            {
                DrataVia.Objects.Interfaces.IUserInfo publisher = UserInfoManager.GetUser(info.Publisher);
                info.PublisherName = publisher != null ? publisher.FullName : "N/A";
            }
            return info;
        }

        private RuleRepository ToRuleRepository(IRuleRepository rrInfo)
        {
            if (rrInfo == null) return null;

            RuleRepository rep = new RuleRepository();

            Convert(rrInfo, rep);

            return rep;
        }

        /// <summary>
        /// Copies the shared scalar fields, then sets Rules and Parameters through a cast to the
        /// destination's concrete type. The destination must be a RuleRepositoryInfo or a
        /// RuleRepository, and any other type fails the cast.
        /// </summary>
        private void Convert(IRuleRepository origin, IRuleRepository destination)
        {
            destination.Id = origin.Id;
            destination.Identifier = origin.Identifier;
            destination.FamilyIdentifier = origin.FamilyIdentifier;
            destination.Name = origin.Name;
            destination.PublishDate = origin.PublishDate;
            destination.Publisher = origin.Publisher;
            destination.Version = origin.Version;
            destination.AreaId = origin.AreaId;

            if (destination is RuleRepositoryInfo)
            {
                ((RuleRepositoryInfo)destination).Rules = origin.Rules;
                ((RuleRepositoryInfo)destination).Parameters = origin.Parameters;
            }
            else
            {
                ((RuleRepository)destination).Rules = origin.Rules;
                ((RuleRepository)destination).Parameters = origin.Parameters;
            }
        }
    }
}
