/*
 * Reads and writes a workflow activity's policy-module setup, which is kept as JSON in the
 * activity's ComponentConfiguration. Saving binds the activity to the policy module and derives an
 * attachment alias. It then serializes the configuration, rebuilds the activity's attachments and
 * persists the activity. Last, it reconciles the activity's exits against the scenario results of
 * the chosen policy, or of every policy in the repository. Repositories come from two static
 * managers shared by all instances, and a repository that is missing or unpublished raises
 * NotFoundException. The public id-based overloads load the activity, throw if it is absent and
 * delegate to internal static overloads.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using DrataVia.Library;
using DrataVia.WFWorkflow.Objects;
using DrataVia.WFWorkflow.Objects.Abstractions;
using static DrataVia.WFWorkflow.Objects.Constantes;
using DrataVia.WFWorkflow.Objects.Schema;
using Lorvavex.Workflow.Exceptions;
using Lorvavex.Workflow.Rules.Engine;
using Lorvavex.Workflow.Rules.Interfaces;
using Lorvavex.Workflow.Rules.Objects;
using WFDomain = DrataVia.WFWorkflow.Domain;

namespace Lorvavex.Workflow.Rules.Domain
{
    public class PolicyModule : IPolicyModule
    {
        #region Fields

        static PolicyManagement policies = new PolicyManagement();
        static RuleManagement rules = new RuleManagement();

        #endregion

        #region Public methods

        /// <summary>
        /// Get the configuration of policy module for the referenced activity
        /// </summary>
        public PolicyModuleConfig GetConfiguration(int activityId)
        {
            var atvInfo = WFDomain.Atividade.GetInfo(activityId);

            if (atvInfo == null)
                throw new NotFoundException($"Activity {activityId} was not found!");

            return GetConfiguration(atvInfo);
        }

        /// <summary>
        /// Get the configuration of policy module for the referenced activity
        /// </summary>
        /// <param name="atvInfo">The activity info</param>
        internal static PolicyModuleConfig GetConfiguration(IActivity atvInfo)
        {
            if (atvInfo == null)
                throw new MissingValueException("Activity must be informed!");

            // A blank ComponentConfiguration yields null rather than a default configuration, so
            // callers must handle null as "not configured yet".
            if (string.IsNullOrWhiteSpace(atvInfo.ComponentConfiguration))
                return null;

            return JsonConvert.DeserializeObject<Objects.PolicyModuleConfig>(atvInfo.ComponentConfiguration);
        }

        /// <summary>
        /// Return all parameters of a policy repositorty
        /// </summary>
        /// <param name="ruleRepositoryId">The rule repository Id</param>
        public Dictionary<string, SchemaPropertyType> ListParameters(int ruleRepositoryId)
        {
            // The id is a policy repository id: GetRuleRepository resolves its linked rules
            // repository and throws unless both exist and are published.
            var ruleRep = GetRuleRepository(ruleRepositoryId);

            // A repository with no parameters gives null, not an empty dictionary.
            if (ruleRep != null && ruleRep.Parameters.Any())
            {
                Dictionary<string, SchemaPropertyType> retValue = new Dictionary<string, SchemaPropertyType>();
                foreach (var param in ruleRep.Parameters)
                {
                    // Dictionary.Add throws ArgumentException if two parameters share a name.
                    retValue.Add(param.Name, param.Type);
                }

                return retValue;
            }
            else
                return null;
        }

        /// <summary>
        /// Save the configuration of policy module for the referenced activity
        /// </summary>
        /// <param name="title">The activity title</param>
        /// <param name="attachmentAlias">You can inform a parameter name</param>
        public void SaveConfiguration(int activityId, string title, string attachmentAlias, PolicyModuleConfig configuration)
        {
            var atvInfo = WFDomain.Atividade.GetInfo(activityId);

            if (atvInfo == null)
                throw new NotFoundException($"Activity {activityId} was not found!");

            SaveConfiguration(atvInfo, title, attachmentAlias, configuration);
        }

        /// <summary>
        /// Save the configuration of policy module for the referenced activity
        /// </summary>
        /// <param name="activity">The activity info</param>
        /// <param name="title">The activity title</param>
        /// <param name="attachmentAlias">The alias of attachments (parameters) to use</param>
        /// <param name="configuration">The activity configuration</param>
        /// <returns>Complete activity object</returns>
        internal static IActivity SaveConfiguration(Atividade activity, string title, string attachmentAlias, PolicyModuleConfig configuration)
        {
            // An activity with no module yet is bound to the policy module, and the module's
            // database id is looked up by its GUID. An activity already bound to another module
            // (GUID compared ignoring case) is rejected.
            if (string.IsNullOrWhiteSpace(activity.ModuloGUID))
            {
                activity.ModuloGUID = Engine.PolicyModule.ModuleIdentifier;

                var moduloInfo = WFDomain.Modulo.GetInfobyGuid(Engine.PolicyModule.ModuleIdentifier);

                if (moduloInfo == null)
                    throw new NotFoundException("Policy module was not found!");

                activity.ModuloId = moduloInfo.Id;
            }
            else if (!activity.ModuloGUID.Equals(Engine.PolicyModule.ModuleIdentifier, StringComparison.InvariantCultureIgnoreCase))
                throw new TypeMismatchException($"The activity {activity.Nome}[{activity.Id}] is not attached to a plicym module!");

            #region Get repository and policy infos

            // Throws NotFoundException if the repository is absent or has no PublishDate.
            var policyRepInfo = GetPolicyRepository(configuration.PolicyRepositoryId);

            // Matches PolicyAlias ignoring case and takes the first hit. A null result means no
            // single policy was chosen, and the whole repository is used for the alias and the
            // exits.
            var selectedPolicy = policyRepInfo.Policies.Where(p =>
                    p.Alias.Equals(configuration.PolicyAlias, StringComparison.InvariantCultureIgnoreCase))
                .FirstOrDefault();

            // A caller-supplied alias is kept as given. Otherwise, a matched policy with alias
            // "limit" gives "POLICY_LIMIT", and no match gives "POLICYREP_" plus the cleared,
            // upper-cased repository name.
            if (string.IsNullOrWhiteSpace(attachmentAlias))
            {
                if (selectedPolicy == null)
                    attachmentAlias = "POLICYREP_" + policyRepInfo.Name.ClearString().ToUpper();
                else
                    attachmentAlias = "POLICY_" + selectedPolicy.Alias.ToUpper();
            }

            activity.AliasAnexo = attachmentAlias;

            #endregion

            // Stored as JSON so that GetConfiguration can deserialize it back into
            // PolicyModuleConfig.
            activity.ComponentConfiguration = JsonConvert.SerializeObject(configuration);
            activity.Nome = string.IsNullOrWhiteSpace(title) ? policyRepInfo.Name : title;

            #region Create attachments

            // Attachments are set on the object before Update so the same Update call receives
            // them.
            CreateAttachments(configuration, attachmentAlias, policyRepInfo, ref activity);

            WFDomain.Atividade.Update(ref activity);

            #endregion

            #region Create exits

            // Runs after Update and works from activity.Id to list and change the activity's
            // stored exits.
            CreateActivityExits(configuration, policyRepInfo, selectedPolicy, activity);

            #endregion

            return activity;
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Rebuilds the attachment list from the alias. A known prefix is stripped, the rest is
        /// cleared, upper-cased and trimmed, and the prefix is put back. For example,
        /// "POLICY_limit" becomes "POLICY_" + "LIMIT" when ClearString leaves "limit" as it is. The
        /// two prefixes cannot both match, because "POLICYREP_" does not start with "POLICY_".
        /// </summary>
        private static void CreateAttachments(PolicyModuleConfig configuration, string attachmentAlias, PolicyRepositoryInfo policyRepInfo, ref Atividade atvInfo)
        {
            string prefix = string.Empty;

            if (attachmentAlias.StartsWith("POLICYREP_"))
                prefix = "POLICYREP_";

            if (attachmentAlias.StartsWith("POLICY_"))
                prefix = "POLICY_";

            if (!string.IsNullOrWhiteSpace(prefix))
                attachmentAlias = attachmentAlias.Replace(prefix, string.Empty);

            string attachmentName = prefix + attachmentAlias.ClearString().ToUpper().Trim();


            List<AtividadeAnexo> attachments = new List<AtividadeAnexo>();

            // An optional extra attachment, with the suffix "-INFRES", exposes the inference
            // result as one text field.
            if (policyRepInfo.ShowInferenceResult)
            {
                attachments.Add(new AtividadeAnexo()
                {
                    AliasAnexo = attachmentName + "-INFRES",
                    Atividade = atvInfo,
                    FormatoAnexo = $"<{attachmentName}><INFRESULT type =\"A\" pkey=\"0\" sourcepath=\"{attachmentName}/Item/@INFRESULT\" /></{attachmentName}>",
                    Nome = string.Format(MngGlossary.GetText("infresult"), configuration.PolicyAlias),
                    TipoAnexo = TipoAnexo.ParametroArvore
                });
            }

            // Scoring repositories expose a single numeric SCORE field, and every other type
            // exposes text RESULT and DESCRIPTION fields. Each template's root element is the
            // attachment name, and its sourcepath reads an attribute of that root's Item element.
            if (policyRepInfo.Type == PolicyType.Scoring)
            {
                attachments.Add(new AtividadeAnexo()
                {
                    AliasAnexo = attachmentName ?? "",
                    Atividade = atvInfo,
                    FormatoAnexo = $"<{attachmentName}><SCORE type =\"N\" pkey=\"0\" sourcepath=\"{attachmentName}/Item/@SCORE\" /></{attachmentName}>",
                    Nome = string.Format(MngGlossary.GetText("scorevalue"), configuration.PolicyAlias),
                    TipoAnexo = TipoAnexo.ParametroArvore
                });
            }
            else
            {
                attachments.Add(new AtividadeAnexo()
                {
                    AliasAnexo = attachmentName ?? "",
                    Atividade = atvInfo,
                    FormatoAnexo = $"<{attachmentName}><RESULT type =\"A\" pkey=\"0\" sourcepath=\"{attachmentName}/Item/@RESULT\" /><DESCRIPTION type =\"A\" pkey=\"0\" sourcepath=\"{attachmentName}/Item/@DESCRIPTION\" /></{attachmentName}>",
                    Nome = string.Format(MngGlossary.GetText("result"), configuration.PolicyAlias),
                    TipoAnexo = TipoAnexo.ParametroArvore
                });
            }

            // Replaces the whole list, so attachments previously held on the object are dropped.
            atvInfo.Anexos = attachments;
        }

        /// <summary>
        /// Uses the stored exits as a pending-deletion list. AddExits removes each exit it reuses,
        /// the fallback exit is removed if it is kept, and whatever is left at the end is deleted.
        /// An exit that no current scenario result maps to therefore disappears.
        /// </summary>
        private static void CreateActivityExits(PolicyModuleConfig configuration, PolicyRepositoryInfo policyRepInfo, Policy selectedPolicy, Atividade atvInfo)
        {
            List<AtividadeSaida> exits = WFDomain.AtividadeSaida.List(atvInfo.Id).ToList();

            // With a non-positive repository id nothing is added or kept, so every existing exit
            // is deleted.
            if (configuration.PolicyRepositoryId > 0)
            {
                List<string> exitsAdded = new List<string>();

                if (selectedPolicy != null)
                {
                    AddExits(selectedPolicy, atvInfo, ref exitsAdded, ref exits);
                }
                else
                {
                    foreach (var policy in policyRepInfo.Policies)
                    {
                        AddExits(policy, atvInfo, ref exitsAdded, ref exits);
                    }
                }

                // Analysis repositories, and runs with no single policy chosen, get a
                // "SCENARIONOTFOUND" fallback exit. An existing one is reused, otherwise it is
                // created.
                if (policyRepInfo.Type == PolicyType.Analysis || selectedPolicy == null)
                {
                    var except = exits.Where(e => 
                            e.Valor.Equals("SCENARIONOTFOUND")).FirstOrDefault();

                    if (except == null)
                    {
                        except = new AtividadeSaida()
                        {
                            Atividade = atvInfo,
                            Titulo = MngGlossary.GetText("elseats"),
                            Valor = "SCENARIONOTFOUND"
                        };

                        WFDomain.AtividadeSaida.Create(ref except, true);
                    }
                    else
                        exits.Remove(except);
                }
            }

            if (exits == null || !exits.Any())
                return;

            foreach (var exitinfo in exits)
            {
                WFDomain.AtividadeSaida.Delete(exitinfo.Id);
            }
        }

        /// <summary>
        /// Maps each scenario result of the policy to one exit. A blank result becomes "SCORE", and
        /// the exit value is the cleared, upper-cased title. The shared added list stops duplicates
        /// across several policies. For example, two scenarios both giving "Approved" produce a
        /// single exit.
        /// </summary>
        private static void AddExits(Policy policy, Atividade atvInfo, ref List<string> added, ref List<AtividadeSaida> existingexits)
        {
            var possibleResults = policy.Scenarios.Select(s => s.Result);

            foreach (var possibleResult in possibleResults)
            {
                string exittitle = possibleResult;

                if (string.IsNullOrWhiteSpace(exittitle))
                    exittitle = "SCORE";

                string exitValue = exittitle.ClearString().ToUpper();

                if (!added.Contains(exitValue))
                {
                    // Reuses a stored exit whose Valor matches exactly. Its title is refreshed and
                    // it is taken out of existingexits so the caller does not delete it.
                    var dbAtvExit = existingexits.Where(e => 
                            e.Valor.Equals(exitValue)).FirstOrDefault();

                    if (dbAtvExit == null)
                    {
                        dbAtvExit = new AtividadeSaida()
                        {
                            Atividade = atvInfo,
                            Titulo = exittitle,
                            Valor = exitValue
                        };

                        WFDomain.AtividadeSaida.Create(ref dbAtvExit, true);
                    }
                    else
                    {
                        dbAtvExit.Titulo = exittitle;
                        WFDomain.AtividadeSaida.Update(ref dbAtvExit);

                        existingexits.Remove(dbAtvExit);
                    }

                    added.Add(exitValue);
                }
            }
        }

        /// <summary>
        /// A repository counts as usable only when it exists and has a PublishDate. The glossary
        /// messages are formatted with the requested id.
        /// </summary>
        private static PolicyRepositoryInfo GetPolicyRepository(int repId)
        {
            var item = policies.Get(repId);

            if (item == null)
                throw new NotFoundException(string.Format(MngGlossary.GetText("repnotfound"), repId));

            if (!item.PublishDate.HasValue)
                throw new NotFoundException(string.Format(MngGlossary.GetText("repnotpublished"), repId));

            return item;
        }

        /// <summary>
        /// Two-step lookup: the policy repository must pass GetPolicyRepository, then its
        /// RulesRepositoryId must point to an existing, published rules repository. Errors report
        /// the rules repository id.
        /// </summary>
        private static RuleRepositoryInfo GetRuleRepository(int repId)
        {
            var polRepInfo = GetPolicyRepository(repId);

            var item = rules.Get(polRepInfo.RulesRepositoryId);

            if (item == null)
                throw new NotFoundException(string.Format(MngGlossary.GetText("rulerepnotfound"), polRepInfo.RulesRepositoryId));

            if (!item.PublishDate.HasValue)
                throw new NotFoundException(string.Format(MngGlossary.GetText("rulerepnotpublished"), polRepInfo.RulesRepositoryId));

            return item;
        }

        #endregion
    }
}
