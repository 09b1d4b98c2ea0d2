/*
 * Adapts policy-module configuration between the API's request and DTO shapes and the injected
 * IPolicyModule, and also looks up rule parameters, process area ids and context variables for a
 * process. Configuration reads and writes go through the injected module, while the parameter,
 * area and context lookups create or call their services directly. Saving turns the request's
 * parameter array into a name-to-value dictionary, stores it, then reloads the configuration so
 * the caller gets what was persisted.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Lorvavex.APIs.Models.Requests;
using Lorvavex.APIs.Models.Rules;
using Lorvavex.Workflow.Rules.Objects;
using Lorvavex.Workflow.Rules.Interfaces;
using DrataVia.Library.ContextManagement;
using DrataVia.WFWorkflow.Services;
using DrataVia.WFWorkflow.Objects;
using Lorvavex.Workflow.Rules.Domain;

namespace Lorvavex.APIs.Data.Rules
{
    public class PolicyModuleService
    {
        /// <summary>
        /// Set once in the constructor and never null afterwards, since a null argument throws.
        /// </summary>
        IPolicyModule _management;
        public PolicyModuleService(IPolicyModule management)
        {
            _management = management ?? throw new ArgumentNullException(nameof(management));
        }

        public PolicyModuleConfigDTO GetConfig(int activitId)
        {
            var config = _management.GetConfiguration(activitId);
            // A missing configuration yields null rather than an empty DTO.
            return null == config ? null : SetPolicyModuleConfigModel(config);
        }

        public PolicyModuleConfigDTO SaveConfig(int activitId, PolicyModuleConfigRequest request)
        {
            _management.SaveConfiguration(activitId, request.Title, request.AttachmentAlias, SetPolicyModuleConfigModel(request));
            // Returns the configuration as read back after saving rather than a copy of the
            // request, and null if the module then finds none.
            return GetConfig(activitId);
        }

        public IEnumerable<RuleParameterDTO> GetConfigParams(int policyId)
        {
            // The policy only supplies the rule repository id; the parameters themselves come from
            // that rule.
            var policy = new PolicyManagement().Get(policyId);
            var rule = new RuleManagement().Get(policy.RulesRepositoryId);

            var @params = rule.Parameters;
            // A rule with no parameter collection gives null, not an empty list, while an empty
            // collection gives an empty list.
            if (null == @params) return null;

            return @params.Select(p => RuleRepositoryService.SetRuleParameterModel(p)).ToList();
        }

        public IEnumerable<ContextInformationObject> GetContextValues(int processId)
        {
            // With every flag true, the guard in GetDropDownItems can only reject processId 0, and
            // all four providers are queried.
            bool addData = true, addLorvavex = true, addPortal = true, addActivities = true;
            return GetDropDownItems(processId, addData, addLorvavex, addPortal, addActivities);
        }

        public int? GetAreaId(int processId)
        {
            var proc = DrataVia.WFWorkflow.Services.Processo.GetInfo(processId);
            // A process with no info yields null instead of a default area id.
            return null == proc ? (int?)null : proc.AreaId;
        }

        #region Private
        private PolicyModuleConfigDTO SetPolicyModuleConfigModel(PolicyModuleConfig config)
        {
            var model = new PolicyModuleConfigDTO
            {
                ParameterValues = config.ParameterValues,
                PolicyAlias = config.PolicyAlias,
                PolicyRepositoryId = config.PolicyRepositoryId,
            };

            return model;
        }

        private PolicyModuleConfig SetPolicyModuleConfigModel(PolicyModuleConfigRequest config)
        {
            var model = new PolicyModuleConfig
            {
                ParameterValues = TransformParameterValues(config.Params),
                PolicyAlias = config.PolicyAlias,
                PolicyRepositoryId = config.PolicyRepositoryId,
            };

            return model;
        }

        private Dictionary<string, string> TransformParameterValues(RuleParameterRequest[] p)
        {
            // A request without Params stores null parameter values, while an empty array gives an
            // empty dictionary.
            if (null == p) return null;
            var values = new Dictionary<string, string>();
            foreach (var param in p)
            {
                // Dictionary.Add throws ArgumentException on a repeated parameter name, so a
                // duplicate fails the whole save instead of overwriting the earlier value.
                values.Add(param.Name, param.DefaultValue.ToString());
            }

            return values;
        }
        #endregion

        #region Context

        public IEnumerable<ContextInformationObject> GetDropDownItems(int processId, bool addData, bool addLorvavex, bool addPortal, bool addActivities)
        {
            // Because && binds tighter than ||, this rejects processId 0, or activities requested
            // with no data, Lorvavex or portal provider; activities alone is refused.
            if (0 == processId || !(addData || addLorvavex || addPortal) && addActivities)
                return null;

            // Provider names are added in a fixed order: workflow data, request info, portal, then
            // activity.
            var provider = new List<string>();
            if (addData) provider.Add("CTXWORKFLOWDATA");
            if (addLorvavex) provider.Add("REQUESTINFO");
            if (addPortal) provider.Add("CTXPORTAL");
            if (addActivities) provider.Add("CTXACTIVITY");

            var variables = new List<ContextInformationObject>();
            // Called before the listing, which receives no process id of its own, so the context
            // for processId is already set when the variables are enumerated.
            Tools.SetContextParams(processId, -1, -1, -1);
            foreach (var variable in DrataVia.Library.ContextManagement.ContextManager.ListContextVariablesbyProvider(provider, null))
            {
                variables.Add(new ContextInformationObject(variable));
            }

            return variables;
        }
        #endregion
    }
}
