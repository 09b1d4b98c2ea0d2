using System.Linq;
using Lorvavex.Workflow.Rules.Domain;
using Lorvavex.Workflow.Rules.Objects;

namespace Lorvavex.Workflow.Rules.Interfaces
{
    /// <summary>
    /// Reads and writes the policy module configuration stored on a workflow activity.
    /// </summary>
    public interface IPolicyModule
    {
        /// <summary>
        /// Gets the configuration saved in the module activity
        /// </summary>
        /// <param name="activityId">Identifier of thee activity that has the module</param>
        /// <returns>Configuration it could contains the the corresponding configuration or not. <code>Class contains a  Available flag indicate if the module is installed on the workflow</code></returns>
        PolicyModuleConfig GetConfiguration(int activityId);
        /// <summary>
        /// Saves the configuration of the rule module.
        /// <b>It is usefull for scripting the workflow.</b>
        /// </summary>
        /// <param name="activityId">Activity identifier that has the rule</param>
        /// <param name="title"> Title of the activity, <see cref="ActivityInfo.Title"/></param>
        /// <param name="attachmentAlias">Attachment alias that stores the rule json.
        /// If it already exists in that point of workflow, the content of it will be inherited from the previous point.</param>
        void SaveConfiguration(int activityId, string title, string attachmentAlias,PolicyModuleConfig configuration);
    }
}
