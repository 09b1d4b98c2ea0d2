/*
 * Reports a failed module run by carrying the exception given at construction, which cannot be
 * replaced afterwards.
 */
using System;
using WFOAbstraction = DrataVia.WFWorkflow.Objects.Abstractions;
namespace Lorvavex.Workflow.Objects
{
    public class ModuleExecutionError : WFOAbstraction.IModuleExecutionError
    {
        private Exception ExceptionInfo;

        public ModuleExecutionError(Exception ex)
        {
            ExceptionInfo = ex;
        }

        public Exception ExecException
        {
            get { return ExceptionInfo; }
        }
        
        /// <summary>
        /// Always Error, whatever exception is held.
        /// </summary>
        public WFOAbstraction.Enums.ModuleReturnStatus Status
        {
            get { return WFOAbstraction.Enums.ModuleReturnStatus.Error; }
        }
    }
}
