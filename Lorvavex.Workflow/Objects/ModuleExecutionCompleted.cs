/*
 * Reports a successful module run to the workflow engine. Callers fill the exit, chained activity,
 * message and history properties, which stay null until set.
 */
using System.Collections.Generic;
using WFO = DrataVia.WFWorkflow.Objects;
using WFOAbstraction = DrataVia.WFWorkflow.Objects.Abstractions;
namespace Lorvavex.Workflow.Objects
{
    public class ModuleExecutionCompleted : WFOAbstraction.IModuleExecutionCompleted
    {
        public IEnumerable<int> ExitIds
        {
            get;
            set;
        }

        public IEnumerable<int> ChainedActivityIds
        {
            get;
            set;
        }

        public IEnumerable<string> Messages
        {
            get;
            set;
        }

        public string HistoryMessage
        {
            get;
            set;
        }


        /// <summary>
        /// Fixed at Completed, so this type cannot report any other status.
        /// </summary>
        public WFOAbstraction.Enums.ModuleReturnStatus Status
        {
            get { return WFOAbstraction.Enums.ModuleReturnStatus.Completed; }
        }

    }
}
