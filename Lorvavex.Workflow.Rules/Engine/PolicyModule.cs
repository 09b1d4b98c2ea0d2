/*
 * Workflow module that runs a configured policy for a request, routes the request to the activity
 * exit named by the result, and stores the outcome as attachments. Execute reads the activity's
 * PolicyModuleConfig, builds item parameters from the execution context and calls
 * PolicyEngine.ExecutePolicy. It picks the exit whose value equals the passed scenario's result,
 * or SCENARIONOTFOUND. For each attachment defined on the activity it stores an XML document built
 * by GetAttachmentContent, then logs a history entry. ExportFiles and ImportFiles write and read
 * the policy repository through a RULEENGINEDEFS_ file named after the activity identifier, and
 * UpdateConfiguration rewrites activity ids in the configuration using an import mapping.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Text;
using System.IO;
using DrataVia.Library;
using DrataVia.Monitoring;
using DrataVia.Objects;
using DrataVia.WFWorkflow.Objects;
using static DrataVia.WFWorkflow.Objects.Constantes;
using DrataVia.WFWorkflow.Objects.Execucao;
using DrataVia.WFWorkflow.Domain;
using DrataVia.WFWorkflow.Objects.Abstractions;
using DrataVia.WFWorkflow.Objects.Abstractions.Enums;
using DrataVia.WFWorkflow.Domain.Tools;
using Newtonsoft.Json;
using Lorvavex.Workflow.Rules.Domain;
using Lorvavex.Workflow.Rules.Objects;
using Lorvavex.Workflow.Rules.Engine;
using Lorvavex.Workflow.Objects;
using Atividade = DrataVia.WFWorkflow.Objects.Atividade;
using EtapaItem = DrataVia.WFWorkflow.Objects.EtapaItem;
using ItemWorkflow = DrataVia.WFWorkflow.Objects.ItemWorkflow;
using Modulo = DrataVia.WFWorkflow.Objects.Modulo;
using HistoricoItem = DrataVia.WFWorkflow.Domain.HistoricoItem;

namespace Lorvavex.Workflow.Rules.Engine
{
    public class PolicyModule : BaseWorkflowModule
	{
		/// <summary>
		/// Shared by ExportFiles and ImportFiles.
		/// </summary>
		private static PolicyManagement policyManager = new PolicyManagement();

		/// <summary>
		/// Fixed identifier used both as the module Identifier and as the licensed-feature key
		/// checked by Enabled.
		/// </summary>
		public static string ModuleIdentifier { get { return "DCB6E3C6-FA71-49D3-8457-EB0A38767ACB"; } }
		public override string Identifier { get { return PolicyModule.ModuleIdentifier; } }
		public override string Title { get { return MngGlossary.GetText("policy"); } }
		public override string Icon { get { return "policy.png"; } }
		public override string ConfigURL { get { return "modules/policies.aspx"; } }
		public override string ModuleControl { get { return null; } }
        public override string Category { get { return "main"; } }
        public override bool Enabled { get { return SELVILOR.License.Manager.IsFeatureLicensed(PolicyModule.ModuleIdentifier); } }
		public override int Order { get { return 10; } }
		public override TimelineLevels Level { get { return TimelineLevels.RULE; } }
		public override OutputTypes OutputType { get { return OutputTypes.SECTION; } }

        public override IModuleExecutionResult Execute(IExecutionContext context)
		{
			try
			{
				ModuleExecutionCompleted result = new ModuleExecutionCompleted();
				PolicyModuleConfig conf = Lorvavex.Workflow.Rules.Domain.PolicyModule.GetConfiguration(context.Activity);
				// Without a configuration, the exception is turned into a ModuleExecutionError by
				// the catch below.
				if (conf == null) { throw new Exception("Cannot find configuration for policy module activity!"); }
                // Item parameters carry the current sub-process, activity, step and request to the
                // engine, where GetPolicyInfo and each rule receive them.
                ItemParametro itemparams = new ItemParametro();
                itemparams.SubProcessInfo = context.RequestSequence;
                itemparams.AtividadeId = context.Activity.Id;
                itemparams.EtapaItem = (EtapaItem)context.StepExecution;
                itemparams.ItemProcesso = context.RequestFlow;
				// Configured parameter values are copied into a new dictionary that the engine
				// receives as the rule input values.
				Dictionary<string, object> testvalues = new Dictionary<string, object>();
				if (conf.ParameterValues != null && conf.ParameterValues.Any())
				{
					foreach(var kvp in conf.ParameterValues)
					{
						testvalues.Add(kvp.Key, kvp.Value);
					}
				};
				PolicyExecutionResult result1 = PolicyEngine.ExecutePolicy(conf.PolicyRepositoryId, conf.PolicyAlias, testvalues, itemparams);
				IEnumerable<DrataVia.WFWorkflow.Objects.AtividadeSaida> exits = DrataVia.WFWorkflow.Domain.AtividadeSaida.List(context.Activity.Id);
				List<int> exitIds = new List<int>();
				// Default exit used when no scenario passes or none was tested.
				string exitalias = "SCENARIONOTFOUND";
				PolicyRepositoryInfo pDefinition = PolicyEngine.GetPolicyRepInfo(conf.PolicyRepositoryId);
				// TestedScenarios is null when the policy alias is not found, and empty when every
				// scenario threw; both cases go to the else branch.
				if (result1.TestedScenarios != null && result1.TestedScenarios.Any())
				{
					ScenarioResult passed = result1.TestedScenarios.Where(s => s.Passed == true).FirstOrDefault();
					// The first passed scenario's Result, cleaned, upper-cased and cut to 30
					// characters, becomes the exit alias; a 40-character result keeps only its
					// first 30.
					if (passed != null) { exitalias = passed.Result.ClearString().ToUpper(); }
					if (exitalias?.Length > 30) { exitalias = exitalias.Substring(0, 30); }
					// Exit values are compared case-sensitively; with no match, ExitIds is left
					// empty.
					DrataVia.WFWorkflow.Objects.AtividadeSaida exit = exits.Where(a => a.Valor.Equals(exitalias)).FirstOrDefault();
					if (exit != null) { exitIds.Add(exit.Id); }
					result.ExitIds = exitIds;
					// One attachment is stored per attachment definition on the activity, and the
					// definition's alias decides which kind of content it gets.
					foreach (IActivityAttachmentDef attDef in context.Activity.Attachments)
					{
                        DrataVia.WFWorkflow.Objects.AnexoItem attachment = new DrataVia.WFWorkflow.Objects.AnexoItem()
                        {
                            AliasAtiv = attDef.Alias,
                            AtividadeId = context.Activity.Id,
                            Ativo = true,
							Content = GetAttachmentContent(attDef.Alias, pDefinition.Type == PolicyType.Scoring, passed, result1.TestedScenarios),
                            Descricao = GetAttachmentDescription(attDef.Alias, pDefinition.Type == PolicyType.Scoring),
                            Inclusao = System.DateTime.Now,
                            Item = (ItemWorkflow)context.Request,
                            Modulo = MngGlossary.GetText("policy"),
                            Nome = GetAttachmentName(attDef.Alias, pDefinition.Type == PolicyType.Scoring),
                            ProcessoId = context.RequestFlow.ProcessoId,
                            TipoAnexo = TipoAnexo.JSON,
                            UserId = context.User.Id,
                            SubProcessId = context.RequestSequenceId,
                            ListaAcesso = string.Empty,
                            EtapaId = itemparams.EtapaItem.EtapaId
                        };
						// Create fills in the attachment Id; a value below 1 means it was not
						// stored, and the exception then ends the module through the catch.
						DrataVia.WFWorkflow.Domain.AnexoItem.Create(ref attachment, false);
						if (attachment.Id < 1) { throw new Exception(string.Format("Error creating the attachment {0} for activity {1}[{2}].", attDef.Alias, context.Activity.Title, context.Activity.Id)); }
					};
				}
                else
				{
					// With no scenario results no attachments are stored; only the
					// SCENARIONOTFOUND exit is selected, if the activity has one.
					DrataVia.WFWorkflow.Objects.AtividadeSaida exit = exits.Where(a => a.Valor.Equals(exitalias)).FirstOrDefault();
					if (exit != null) { exitIds.Add(exit.Id); }
					result.ExitIds = exitIds;
				}
				// The history entry names the executed policy, or 'N/A', together with the
				// repository version.
				HistoricoItem.Create(itemparams.EtapaItem, itemparams.ItemProcesso, string.Format(MngGlossary.GetText("execpol"), result1.ExecutedPolicyName, pDefinition.Version), HistoryLogLevel.Information, ComponenteProcesso.SECAO, itemparams.AtividadeId, 0, context.User.Id);
				return result;
			}
			catch (Exception ex)
			{
				// Any failure above, including a missing repository from GetPolicyRepInfo, becomes
				// an error result rather than a thrown exception.
				return new ModuleExecutionError(ex);
			};
		}

		/// <summary>
		/// An alias ending in -infres, in any case, takes precedence over the scoring flag;
		/// GetAttachmentDescription and GetAttachmentContent check in the same order.
		/// </summary>
		private string GetAttachmentName(string attAlias, bool isScoring)
		{
			if (attAlias.ToLower().EndsWith("-infres")) { return MngGlossary.GetText("attnameinfres"); }
			if (isScoring) { return MngGlossary.GetText("attnamescoring"); }
			return MngGlossary.GetText("attnameanalisys");
		}

		private string GetAttachmentDescription(string attAlias, bool isScoring)
		{
			if (attAlias.ToLower().EndsWith("-infres")) { return MngGlossary.GetText("attdescrinfres"); }
			if (isScoring) { return MngGlossary.GetText("attdescrscoring"); }
			return MngGlossary.GetText("attdescranalisys");
		}
		
		/// <summary>
		/// Builds an XML document whose root element is the upper-cased attachment alias, with one
		/// Item element holding either evidence, a score or a result.
		/// </summary>
		private string GetAttachmentContent(string attAlias, bool isScoring, ScenarioResult result, ScenarioResult[] tested)
		{
			StringBuilder sb = new StringBuilder();
			sb.AppendLine("<?xml version=\"1.0\" encoding=\"ISO-8859-1\"?>");
			sb.AppendLine("<" + attAlias.ToUpper() + ">");
			sb.AppendLine("<Item>");
			if (attAlias.ToLower().EndsWith("-infres"))
			{
				sb.AppendLine("<INFRESULT>");
				sb.Append("<![CDATA[");
				sb.Append("<div class=\"policy-evidence\">");
				// Scenarios appear in the order they were tried, so a passed scenario, if any, is
				// the last entry.
				foreach (ScenarioResult s in tested)
				{
					sb.Append("<div class=\"accordion-header d-flex justify-between\"><div class=\"d-flex align-center\"><button class=\"icon-button\"><i class=\"arrow\" data-feather=\"chevron-right\"></i></button><span>" + s.Name + "</span></div>");
					if (s.Passed) { sb.Append("<div class=\"status success\">"+ MngGlossary.GetText("passed") +"</div>"); } else { sb.Append("<div class=\"status fail\">"+ MngGlossary.GetText("failed") +"</div>"); }
					sb.Append("</div>");
					sb.Append("<div class=\"accordion-body\"><ul>");
					foreach (ConditionResult cr in s.ConditionsTested)
					{
						sb.Append("<li class=\"d-flex justify-between align-center\"><div class=\"condicao\"><span>");
						sb.Append(cr.Expression);
						sb.Append("</span></div>");
						if (cr.Result) { sb.Append("<div class=\"status success\">" + MngGlossary.GetText("passed") + "</div>"); } else { sb.Append("<div class=\"status fail\">" + MngGlossary.GetText("failed") + "</div>"); }
						sb.Append("</li>");
					}
					sb.Append("</ul></div>");
				};
				sb.Append("</div>");
				sb.AppendLine("]]>");
				sb.AppendLine("</INFRESULT>");
			}
			else if (isScoring)
			{
				// Only the passed scenario's score is written, or 0 when no scenario passed.
				sb.AppendLine("<SCORE>");
				sb.Append("<![CDATA[");
				sb.Append(result == null ? 0 : result.Score);
				sb.AppendLine("]]>");
				sb.AppendLine("</SCORE>");
			}
			else
			{
				// Without a passed scenario, RESULT holds SCENARIONOTFOUND and DESCRIPTION holds
				// the no-scenario glossary text.
				sb.AppendLine("<RESULT>");
				sb.Append("<![CDATA[");
				sb.Append(result == null ? "SCENARIONOTFOUND" : result.Result);
				sb.AppendLine("]]>");
				sb.AppendLine("</RESULT>");
				sb.AppendLine("<DESCRIPTION>");
				sb.Append("<![CDATA[");
				sb.Append(result == null ? MngGlossary.GetText("noscenario") : result.Description);
				sb.AppendLine("]]>");
				sb.AppendLine("</DESCRIPTION>");
			}
			sb.AppendLine("</Item>");
			sb.AppendLine("</" + attAlias.ToUpper() + ">");
			return sb.ToString();
		}

        public override void FinishSetup(Modulo moduleInfo)
		{
			Setup.SetupModule(moduleInfo);
		}

		public override void UpdateConfiguration(ref IActivity activity, ImportMapping ItemMapping)
		{
			// Activity ids embedded in parameter values and in the policy alias are rewritten
			// through ItemMapping; the configuration is then saved, and the returned activity
			// replaces the caller's reference.
			PolicyModuleConfig conf = Lorvavex.Workflow.Rules.Domain.PolicyModule.GetConfiguration(activity);
			// Keys are copied to an array first so the loop does not enumerate the dictionary it
			// writes to; a null ParameterValues gives no iterations.
			foreach (string key in (conf.ParameterValues?.Keys.ToArray() ?? new string[0]))
			{
				conf.ParameterValues[key] = Import.ReplaceActivityIds(conf.ParameterValues[key], ItemMapping);
			}
			conf.PolicyAlias = Import.ReplaceActivityIds(conf.PolicyAlias, ItemMapping);
			activity = Lorvavex.Workflow.Rules.Domain.PolicyModule.SaveConfiguration((Atividade)activity, ((Atividade)activity).Nome, ((Atividade)activity).AliasAnexo, conf);
		}

		public override void ExportFiles(IActivity activity, string filesPath)
		{
			// The file name must match the one ImportFiles builds from the same activity
			// identifier.
			string fName = "RULEENGINEDEFS_" + activity.Identifier + ".dat";
			PolicyModuleConfig conf = Lorvavex.Workflow.Rules.Domain.PolicyModule.GetConfiguration(activity);
			string error = null;
			Files.WriteFile(Path.Combine(filesPath, fName), policyManager.ExportContent(conf.PolicyRepositoryId), ref error);
		}

		public override void ImportFiles(ref IActivity activity, string filesPath)
		{
			string fName = Path.Combine(filesPath, "RULEENGINEDEFS_" + activity.Identifier + ".dat");
			string error = null;
			string rulescnt = Files.ReadFile(fName, ref error);
			// A missing or blank file only logs a warning and leaves the activity configuration
			// unchanged.
			if (string.IsNullOrWhiteSpace(rulescnt))
			{
				Events.Raise(EventTypes.Warning, "RUles Engine Import", "Configuration not found for Rules Engine on activity " + activity.Title, EventCodes.WF_RULES_ENGINE);
				return;
			}
			var proc = DrataVia.WFWorkflow.Domain.Processo.GetInfo(activity.FlowId);
			// A repository in the process's area that matches the content is reused; otherwise the
			// content is imported into that area and published.
			PolicyRepositoryInfo rinfo = policyManager.ExistingPolicy(rulescnt, proc.AreaId);
			if (rinfo == null)
			{
				rinfo = policyManager.ImportContent(rulescnt, proc.AreaId, null, false, false, true);
				policyManager.Publish(rinfo.Id);
			};
			PolicyModuleConfig conf = Lorvavex.Workflow.Rules.Domain.PolicyModule.GetConfiguration(activity);
			conf.PolicyRepositoryId = rinfo.Id;
			// The configuration is serialized back to JSON so the activity points at the reused or
			// imported repository id.
			activity.ComponentConfiguration = JsonConvert.SerializeObject(conf);
		}
	}
}
