/*
 * Converts API request and response models for policy repositories to and from the
 * PolicyRepositoryInfo model of an IPolicyManagement backend, and passes reads, saves, deletes,
 * publishing, export and import through to that backend. Single policies are not saved on their
 * own. SavePolicy and DeletePolicy rebuild the repository's whole policy list, overlay it on the
 * repository and save the repository again. Mapping back to PolicyRepository looks up a publisher
 * name and a rule repository name for each item. The methods call through the injected fields, so
 * they need an instance made with the two-argument constructor.
 */
namespace Lorvavex.APIs.Data.Rules {
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Lorvavex.APIs.Interfaces;
    using Lorvavex.APIs.Models.Requests;
    using Lorvavex.APIs.Models.Rules;
    using Lorvavex.APIs.Util;
    using Lorvavex.Workflow.Rules.Domain;
    using Lorvavex.Workflow.Rules.Interfaces;
    using Lorvavex.Workflow.Rules.Objects;
    using DrataVia.AccessManagement.AdvancedManagement;

    /// <summary>
    /// Holds no per-call state beyond the four helpers below, which the two-argument constructor
    /// sets once.
    /// </summary>
    public class PolicyRepositoryService {
        private IPolicyManagement _management;
        private IRuleManagement _ruleManagment;
        private IPublisher _publisher;
        private IRulesRepository _rulesRepository;

        /// <summary>
        /// Leaves all four fields null; only the other constructor fills them.
        /// </summary>
        public PolicyRepositoryService() { }

        /// <summary>
        /// Throws ArgumentNullException when either argument is null. The publisher and
        /// rules-repository helpers are built here rather than passed in.
        /// </summary>
        public PolicyRepositoryService(IPolicyManagement management, IRuleManagement ruleManagement) {
            this._management = management ?? throw new ArgumentNullException("management");
            this._ruleManagment = ruleManagement ?? throw new ArgumentNullException("ruleManagement");
            this._publisher = new Publisher();
            this._rulesRepository = new RulesRepository();
        }

        /// <summary>
        /// Overlays the request on the optional existing repository, saves the merged model and
        /// maps the saved result back with names looked up. If the backend returns null, the result
        /// is null.
        /// </summary>
        public PolicyRepository Save(PolicyRepositoryRequest request, PolicyRepository policy = null) {
            PolicyRepositoryInfo info = this.SetModel(request, policy);
            PolicyRepositoryInfo result = this._management.Save(info);
            return this.SetModel(result);
        }

        /// <summary>
        /// A null title keeps every item, because p.Name.Contains(p.Name) is true, and an empty
        /// title also keeps every item. Otherwise the match is a case-sensitive substring test. The
        /// backend sorts by orderbyFieldName first, and then FrontOrder orders the expanded list
        /// again by frontOrderbyFieldName.
        /// </summary>
        public IEnumerable<PolicyRepository> List(int areaId, string orderbyFieldName, bool orderAscending, string title, string frontOrderbyFieldName, bool frontOrderAscending) {
            var rules = this._management.List(areaId, orderbyFieldName, orderAscending, true, false);
            List<PolicyRepository> repositories = new List<PolicyRepository>();

            if (rules != null) {
                repositories = rules
                    .Where(p => p.Name.Contains(title ?? p.Name))
                    .Select(p => this.SetModel(p)).ToList();
            }

            // Runs even when the backend returned null, in which case it gets an empty list.
            repositories = FamilyMember.GetChildren<PolicyRepository, PolicyRepositoryChild>(repositories);
            repositories = FamilyMember.FrontOrder<PolicyRepository, PolicyRepositoryChild>(frontOrderbyFieldName, frontOrderAscending, repositories);

            return repositories;
        }

        /// <summary>
        /// Keeps only repositories whose Publisher is above zero, so a repository with Publisher 0
        /// is dropped. It uses the lighter published model, so no name lookups happen per item.
        /// </summary>
        public IEnumerable<PublishedPolicyRepository> ListPublished(int areaId, string orderbyFieldName, bool orderAscending, string title) {
            var rules = this._management.List(areaId, orderbyFieldName, orderAscending, false, false);
            List<PublishedPolicyRepository> repositories = new List<PublishedPolicyRepository>();

            if (rules != null) {
                repositories = rules
                    .Where(p => p.Name.Contains(title ?? p.Name) && p.Publisher > 0)
                    .Select(p => this.SetPublishedPolicyRepositoryModel(p)).ToList();
            }

            return repositories;
        }

        /// <summary>
        /// Returns null when the id is not found. GetNewVersion, GetCurrentActive and
        /// GetCurrentEdit below skip this check but still return null for a null result, because
        /// SetModel returns null on null input.
        /// </summary>
        public PolicyRepository Get(int id) {
            PolicyRepositoryInfo info = this._management.Get(id);
            if (info == null) {
                return null;
            }

            return this.SetModel(info);
        }

        public PolicyRepository GetNewVersion(string repIdentifier) {
            PolicyRepositoryInfo info = this._management.GetNewVersion(repIdentifier);
            return this.SetModel(info);
        }

        public PolicyRepository GetCurrentActive(string familyidentifier) {
            PolicyRepositoryInfo info = this._management.GetCurrentActive(familyidentifier);
            return this.SetModel(info);
        }

        public PolicyRepository GetCurrentEdit(string familyidentifier) {
            PolicyRepositoryInfo info = this._management.GetCurrentEdit(familyidentifier);
            return this.SetModel(info);
        }

        public void Delete(int repositoryId) {
            this._management.Delete(repositoryId);
        }

        /// <summary>
        /// Loads the repository, then loads its linked rule repository through a newly built
        /// RuleRepositoryService and RuleManagement, not through _ruleManagment. A null or empty
        /// PublishDate on that rule repository stops the publish with an exception. A missing
        /// policy repository throws "Policy Repository Not Found".
        /// </summary>
        public void Publish(int repositoryId) {
            PolicyRepositoryInfo info = this._management.Get(repositoryId);
            if (info != null) {
                RuleRepository ruleRepository = new RuleRepositoryService(new RuleManagement()).GetbyId(info.RulesRepositoryId);
                if (string.IsNullOrEmpty(ruleRepository.PublishDate)) {
                    throw new Exception("Rule Repository must be published to publish the Policy Repository");
                }

                this._management.Publish(repositoryId);
            } else {
                throw new Exception("Policy Repository Not Found");
            }
        }

        /// <summary>
        /// Returns an empty list when Policies is null or empty. Otherwise it maps each Policy to a
        /// PolicyDTO.
        /// </summary>
        public IEnumerable<PolicyDTO> ListPolicies(PolicyRepository repository) {
            List<PolicyDTO> listResults = new List<PolicyDTO>();
            if (repository.Policies == null ||  !repository.Policies.Any()) {
                return listResults;
            }
            return repository.Policies.Select(p => SetPolicyModel(p)).ToList();
        }

        /// <summary>
        /// info is passed by ref, so the alias that AddPolicytoList assigns to a new policy is
        /// visible in the lookup below. For example, a new policy named "Home Loan" gets the alias
        /// "HOMELOAN", and that policy is returned. After a delete the alias no longer matches
        /// anything, so the result is null.
        /// </summary>
        public PolicyDTO SavePolicy(PolicyRequest info, PolicyRepository repository) {
            var request = this.SetPolicyRepositoryRequestModel(ref info, repository);
            // Type and ShowInferenceResult come across unchanged, because the request built above
            // copies them from the repository.
            var repo=this.SetModel(request, repository);
            var itemRepo = this._management.Save(repo);

            return itemRepo.Policies.Select(p=>SetPolicyModel(p)).Where(p=>p.Alias.ToUpper().Equals(info.Alias.ToUpper())).FirstOrDefault() ;

            
        }

        /// <summary>
        /// Does nothing when Alias is null. Otherwise it sets Delete on the caller's request
        /// object. An empty alias gets past this check, but it matches nothing, so the repository
        /// is saved with its policies unchanged.
        /// </summary>
        public void DeletePolicy(PolicyRequest info, PolicyRepository repository) {
            if (info.Alias != null) {
                info.Delete = true;
                this.SavePolicy(info, repository);
            }
        }

        #region Export and Import

        /// <summary>
        /// Returns whatever the backend produces for the given id; the string is not changed here.
        /// </summary>
        public string ExportContent(int id) {
            return this._management.ExportContent(id);
        }

        /// <summary>
        /// Returns null when the backend import returns null. Otherwise it maps the imported
        /// repository, expands its children and returns the first item.
        /// </summary>
        public PolicyRepository ImportContent(string contentInfo, int areaId, string newName = null, bool asNewRepFamily = false, bool forceRuleUpdate = false, bool forceRulePublish = true) {

            List<PolicyRepository> repList = new List<PolicyRepository>();
            PolicyRepositoryInfo result = this._management.ImportContent(contentInfo, areaId, newName, asNewRepFamily, forceRuleUpdate,forceRulePublish);
            if (result != null) {
                repList.Add(this.SetModel(result));
                repList = FamilyMember.GetChildren<PolicyRepository, PolicyRepositoryChild>(repList);
            }

            if (repList == null) { return null; }

            return repList.FirstOrDefault();
        }

        /// <summary>
        /// Returns whether the backend finds an existing family for the given content and area.
        /// </summary>
        public bool CheckContent(string contentInfo, int areadId) {
            return this._management.FamilyExists(contentInfo, areadId);
        }

        #endregion

        #region Setters

        /// <summary>
        /// The publisher and rules-repository arguments override the field defaults for a single
        /// call. Processes keeps one copy of each distinct Value, in order of first appearance, so
        /// values [3, 3, 5] become [3, 5]. Each call runs both name lookups, so list methods run
        /// them once per item.
        /// </summary>
        private PolicyRepository SetModel(PolicyRepositoryInfo info, IPublisher publisher = null, IRulesRepository rulesRepository = null) {
            if (info != null) {
                if (publisher == null) {
                    publisher = this._publisher;
                }

                if (rulesRepository == null) {
                    rulesRepository = this._rulesRepository;
                }

                PolicyRepository rep = new PolicyRepository() {
                    AreaId = info.AreaId,
                    FamilyIdentifier = info.FamilyIdentifier,
                    Id = info.Id,
                    Name = info.Name,
                    Type = info.Type,
                    Identifier = info.Identifier,
                    Policies = info.Policies,
                    PublishDate = info.PublishDate.ToShortDateTime(),
                    Publisher = info.Publisher,
                    RulesRepositoryId = info.RulesRepositoryId,
                    ShowInferenceResult = info.ShowInferenceResult,
                    Version = info.Version,
                    PublisherName = publisher.AddUserName(info.Publisher, typeof(UserInfoManager), new UserInfoManagerHelper()),
                    RulesRepositoryName = rulesRepository.AddRuleRepositoryName(info.RulesRepositoryId, this._ruleManagment),
                    Processes = info.Processes == null ? null : info.Processes.GroupBy(p => new { p.Value }).Select(p => p.Key.Value).ToArray()
                };

                return rep;
            }
            return null;
        }

        /// <summary>
        /// Copies only identity, version, area, rule repository id and policies. Publish date and
        /// publisher fields are left unset.
        /// </summary>
        private PublishedPolicyRepository SetPublishedPolicyRepositoryModel(IPolicyRepository info) {
            return new PublishedPolicyRepository() {
                Version = info.Version,
                Name = info.Name,
                AreaId = info.AreaId,
                FamilyIdentifier = info.FamilyIdentifier,
                Id = info.Id,
                Identifier = info.Identifier,
                RulesRepositoryId = info.RulesRepositoryId,
                Policies = info.Policies
            };
        }

        /// <summary>
        /// Starts from the stored repository's values and then overlays the request. AreaId and
        /// RulesRepositoryId change only when above zero, and Name and Policies only when non-null.
        /// Type and ShowInferenceResult always come from the request. For example, a request with
        /// AreaId 0 keeps a stored AreaId of 7. Id, identifiers, Version and Publisher come only
        /// from policy, and PublishDate is not copied.
        /// </summary>
        private PolicyRepositoryInfo SetModel(PolicyRepositoryRequest info, PolicyRepository policy = null) {
            PolicyRepositoryInfo model = new PolicyRepositoryInfo();

            if (policy != null) {
                model.AreaId = policy.AreaId;
                model.FamilyIdentifier = policy.FamilyIdentifier;
                model.Id = policy.Id;
                model.Name = policy.Name;
                model.Type = policy.Type;
                model.Identifier = policy.Identifier;
                model.Policies = policy.Policies;
                model.Publisher = policy.Publisher;
                model.RulesRepositoryId = policy.RulesRepositoryId;
                model.ShowInferenceResult = policy.ShowInferenceResult;
                model.Version = policy.Version;
            }

            if (info.AreaId > 0) {
                model.AreaId = info.AreaId;
            }

            model.Name = info.Name ?? model.Name;
            model.Type = info.Type;
            model.Policies = info.Policies ?? model.Policies;
            if (info.RulesRepositoryId > 0) {
                model.RulesRepositoryId = info.RulesRepositoryId;
            }

            model.ShowInferenceResult = info.ShowInferenceResult;

            return model;
        }

        /// <summary>
        /// A null Scenarios array stays null rather than becoming empty.
        /// </summary>
        private PolicyDTO SetPolicyModel(Policy policy) {
            PolicyDTO p = new PolicyDTO() {
                Alias = policy.Alias,
                Name=policy.Name,
                Scenarios = policy.Scenarios == null ? null : policy.Scenarios.Select(s => this.SetScenarioModel(s)).ToArray(),
                
            };

            return p;
        }

        /// <summary>
        /// ToList makes a new list, but it holds the same Policy objects, so an update below also
        /// changes the entries in repository.Policies. Aliases are compared after upper-casing, so
        /// "homeloan" matches "HOMELOAN". If several policies share an alias, all of them are
        /// updated, but a delete removes only the last match.
        /// </summary>
        private PolicyRepositoryRequest SetPolicyRepositoryRequestModel(ref PolicyRequest info, PolicyRepository repository) {
            List<Policy> policies = new List<Policy>();
            if (info != null) {
                if (repository.Policies != null && repository.Policies.Any()) {
                    policies = repository.Policies.ToList();
                    // The removal waits until after the loop, because removing from policies
                    // inside the foreach would throw.
                    Policy policytoremove = null;
                    var notexists = true;
                    // With an empty alias nothing matches, so the request is added as a new policy
                    // unless Delete is set.
                    if (!string.IsNullOrEmpty(info.Alias)) {
                        foreach (Policy p in policies) {
                            if (p.Alias.ToUpper().Equals(info.Alias.ToUpper()) && !info.Delete) {
                                p.Name = info.Name;
                                p.Scenarios = info.Scenarios == null ? null : info.Scenarios.Select(i => this.SetScenarioModel(i)).ToArray();
                                
                                notexists = false;
                            }
                            else if(p.Alias.ToUpper().Equals(info.Alias.ToUpper()) && info.Delete) {
                                policytoremove = p;
                                notexists = false;
                            }
                        }
                    }
                    // A delete request whose alias matches nothing adds no policy.
                    if (notexists && !info.Delete) {
                        this.AddPolicytoList(policies, ref info);
                    }
                    if (policytoremove != null) {
                        policies.Remove(policytoremove);
                    }
                }
                else if (!info.Delete) { this.AddPolicytoList(policies, ref info); }
            }

            // Carries every repository field unchanged, together with the rebuilt policy array.
            return new PolicyRepositoryRequest() {
                AreaId = repository.AreaId,
                FamilyIdentifier = repository.FamilyIdentifier,
                Id = repository.Id,
                Identifier = repository.Identifier,
                Name = repository.Name,
                PublishDate = repository.PublishDate,
                Publisher = repository.Publisher,
                PublisherName = repository.PublisherName,
                RulesRepositoryId = repository.RulesRepositoryId,
                RulesRepositoryName=repository.RulesRepositoryName,
                ShowInferenceResult = repository.ShowInferenceResult,
               Type=repository.Type,
                Version = repository.Version,
                Policies = policies.ToArray()
            };
        }

        /// <summary>
        /// Derives the alias by removing spaces and upper-casing the name, so "Home Loan" becomes
        /// "HOMELOAN". Only spaces are removed, so "Home Loan" and "HomeLoan" give the same alias.
        /// The derived alias replaces any alias the request carried and is written back through
        /// ref.
        /// </summary>
        private void AddPolicytoList(List<Policy> policyList, ref PolicyRequest request) {
            if (request != null) {
                policyList.Add(new Policy() {
                    Alias = request.Name.Replace(" ", "").ToUpper(),
                    Name = request.Name,
                    Scenarios=request.Scenarios == null ? null : request.Scenarios.Select(s=>this.SetScenarioModel(s)).ToArray()
                });

                request.Alias = request.Name.Replace(" ", "").ToUpper();
            }
        }

        /// <summary>
        /// Copies a ScenarioDTO into a Scenario field by field, converting each condition in order.
        /// </summary>
        private Scenario SetScenarioModel(ScenarioDTO scenario) {
            return new Scenario() {
                Conditions=scenario.Conditions.Select(c=>this.SetConditionModel(c)).ToArray(),
                MinValidConditions=scenario.MinValidConditions,
                Name=scenario.Name,
                Order=scenario.Order,
                Result=scenario.Result,
                ResultDescription=scenario.ResultDescription
            };
        }

        /// <summary>
        /// Does the reverse of the conversion above, turning a Scenario into a ScenarioDTO.
        /// </summary>
        private ScenarioDTO SetScenarioModel(Scenario scenario) {
            return new ScenarioDTO() {
                Conditions=scenario.Conditions.Select(c=>this.SetConditionModel(c)).ToArray(),
                MinValidConditions=scenario.MinValidConditions,
                Name=scenario.Name,
                Order = scenario.Order,
                Result=scenario.Result,
                ResultDescription=scenario.ResultDescription
            };
        }

        /// <summary>
        /// Copies the five scoring and rule fields from the DTO.
        /// </summary>
        private Condition SetConditionModel(ConditionDTO condition) {
            return new Condition() { 
                CausesScenarioFailure=condition.CausesScenarioFailure,
                FailScoringValue=condition.FailScoringValue,
                Order=condition.Order,
                PassScoringValue=condition.PassScoringValue,
                RuleId=condition.RuleId,
            };
        }

        /// <summary>
        /// Copies the same five fields back into a ConditionDTO.
        /// </summary>
        private ConditionDTO SetConditionModel(Condition condition) {
            return new ConditionDTO() {
                CausesScenarioFailure = condition.CausesScenarioFailure,
                FailScoringValue = condition.FailScoringValue,
                Order = condition.Order,
                PassScoringValue = condition.PassScoringValue,
                RuleId = condition.RuleId,
            };
        }
        #endregion
    }
}
