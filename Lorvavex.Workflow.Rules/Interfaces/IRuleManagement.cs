using System;
using System.Collections.Generic;
using System.Linq;
using Lorvavex.Workflow.Rules.Domain;
using Lorvavex.Workflow.Rules.Objects;
using Lorvavex.Workflow.Rules.Objects.Expressions;

namespace Lorvavex.Workflow.Rules.Interfaces
{
    /// <summary>
    /// Service contract for rule repositories: lookups, versioning, publishing and export/import
    /// between servers.
    /// </summary>
    public interface IRuleManagement
    {
        /// <summary>
        /// List the operators
        /// </summary>
        IEnumerable<Operator> ListOperators();
        /// <summary>
        /// Lists the logical operators
        /// </summary>
        IEnumerable<Operator> ListLogicalOperators();
        /// <summary>
        /// List the parameter types
        /// </summary>
        IEnumerable<ParamTypeDef> ListParamTypes();
        /// <summary>
        /// Get uses the numeric row id, GetbyIdentifier uses the version identifier, and the
        /// Current methods use the family identifier.
        /// </summary>
        RuleRepositoryInfo Get(int id);
        RuleRepositoryInfo GetbyIdentifier(string identifier);
        /// <summary>
        /// Get the current active version for the familyidentifier specified
        /// </summary>
        RuleRepositoryInfo GetCurrentActive(string familyidentifier);
        /// <summary>
        /// Get the current version for edit for the familyidentifier specified
        /// </summary>
        RuleRepositoryInfo GetCurrentEdit(string familyidentifier);
        /// <summary>
        /// Create a new version using as base the repository identifier.
        /// </summary>
        RuleRepositoryInfo GetNewVersion(string repIdentifier);
        RuleRepositoryInfo Save(RuleRepositoryInfo itemInfo);
        void Delete(int repositoryId);
        void Publish(int repositoryId);
        /// <summary>
        /// addPolicies and includeGlobal default to false.
        /// </summary>
        IEnumerable<RuleRepositoryInfo> List(int areaId, string orderbyFieldName, bool orderAscending,bool addPolicies=false,bool includeGlobal=false);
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
        RuleRepositoryInfo ImportContent(string contentInfo, int areaId, string newName, bool asNewRepFamily);
        /// <summary>
        /// Validate if there is a rule repository already created with the same id
        /// </summary>
        /// <param name="contentInfo">Content of the object previously exported.</param>
        /// <param name="areaId">New area of the repository. if area is zero it takes the default area of the user</param>
        bool FamilyExists(string contentInfo, int areaId);
    }
}
