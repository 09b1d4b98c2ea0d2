/*
 * Declares service contracts for resolving a rule repository name, a user name by id, a user
 * record and a list of portals.
 */
using System.Collections.Generic;
using Lorvavex.APIs.Models;
using Lorvavex.Workflow.Rules.Interfaces;
using DrataVia.Objects.Interfaces;
using Lorvavex.APIs.Util;
using System;
using DrataVia.WFWorkflow.Objects.Schema;

namespace Lorvavex.APIs.Interfaces
{
    /// <summary>
    /// This is a separate type from the like-named IRulesRepository and IPublisher in
    /// Lorvavex.APIs.Models.Interfaces, which live in another namespace.
    /// </summary>
    public interface IRulesRepository
    {  
        string AddRuleRepositoryName(int ruleRepositoryId, IRuleManagement management);
    }

    public interface IPublisher
    {
        string AddUserName(int userid, Type userInfoManagerType, IUserInfoManagerHelper helper);
    }

    public interface IUserInfoManagerHelper
    {
        IUserInfo GetUser(int userid, Type userInfoManagerType);
    }
    public interface IPortalService
    {
        /// <summary>
        /// Both flags default to true when callers omit them.
        /// </summary>
        List<Portal> ListPortals(bool forceCheckEvenForSiteAdmin = true, bool adminMode = true);
    }
}
