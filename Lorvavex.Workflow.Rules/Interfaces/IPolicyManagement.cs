using System;
using System.Collections.Generic;
using System.Linq;
using Lorvavex.Workflow.Rules.Domain;
using Lorvavex.Workflow.Rules.Objects;

namespace Lorvavex.Workflow.Rules.Interfaces
{
    /// <summary>
    /// Service contract for policy repositories, which are versioned by family in the same way as
    /// rule repositories.
    /// </summary>
    public interface IPolicyManagement
    {
        /// <summary>
        /// List all the tyoes of the policies
        /// </summary>
        IEnumerable<PolicyTypeDef> ListTypes();
        PolicyRepositoryInfo Get(int id);
        PolicyRepositoryInfo GetbyIdentifier(string identifier);
        /// <summary>
        /// Get the current active version for the familyidentifier specified
        /// </summary>
        PolicyRepositoryInfo GetCurrentActive(string familyidentifier);
        /// <summary>
        /// Get the current version for edit for the familyidentifier specified
        /// </summary>
        PolicyRepositoryInfo GetCurrentEdit(string familyidentifier);
        /// <summary>
        /// Create a new version using as base the repository identifier.
        /// </summary>
        PolicyRepositoryInfo GetNewVersion(string repIdentifier);
        PolicyRepositoryInfo Save(PolicyRepositoryInfo itemInfo);
        void Delete(int repositoryId);
        void Publish(int repositoryId);
        /// <summary>
        /// addProcesses and includeGlobal default to false, so callers get only the plain listing
        /// unless they opt in.
        /// </summary>
        IEnumerable<PolicyRepositoryInfo> List(int areaId, string orderbyFieldName, bool orderAscending, bool addProcesses = false, bool includeGlobal = false);
        /// <summary>
        /// Generates a string that is the export of the object. It can be used to export/import between servers.
        /// </summary>
        /// <param name="repId">Identifier of the object.</param>
        /// <returns>Object info to be persisted or transfered.</returns>
        string ExportContent(int repId);
        /// <summary>
        /// Creates a new object from a import.
        /// </summary>
        /// <param name="contentInfo">Content of the object previously exported.</param>
        /// <param name="areaId">New area of the repository. if area is zero it takes the default area of the user</param>
        /// <param name="newName">If provided it is used as identifier on the import.</param>
        /// <param name="asNewRepFamily">If it true the repository family is a new identifier so it is only a copy not an update.</param>
        /// <param name="forceRuleUpdate">If true, the existing associated rules are updated even it is not a new identifier.</param>
        /// <param name="forceRulePublish">If true, the existing associated rules are published when event there is no change in the identifier (If they were updated and system is to update and publish a new version).</param>
        PolicyRepositoryInfo ImportContent(string contentInfo,int areaId,string newName=null,bool asNewRepFamily = false,bool forceRuleUpdate = false,bool forceRulePublish=true);
        /// <summary>
        /// Validate if there is a policy repository already created with the same id
        /// </summary>
        /// <param name="contentInfo">Content of the object previously exported.</param>
        /// <param name="areaId">New area of the repository. if area is zero it takes the default area of the user</param>
        bool FamilyExists(string contentInfo, int areaId);
    }
}
