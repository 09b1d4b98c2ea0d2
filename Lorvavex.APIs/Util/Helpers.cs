using System;
using System.Reflection;
using DrataVia.Objects.Interfaces;
using Lorvavex.APIs.Interfaces;
using Lorvavex.Workflow.Rules.Domain;
using Lorvavex.Workflow.Rules.Interfaces;

namespace Lorvavex.APIs.Util
{
    /// <summary>
    /// Reads a user through the GetUser(Integer) of the user manager type given (UserInfoManager).
    /// </summary>
    public class UserInfoManagerHelper : IUserInfoManagerHelper
    {
        public IUserInfo GetUser(int userid, Type userInfoManagerType)
        {
            MethodInfo getUser = userInfoManagerType.GetMethod("GetUser", BindingFlags.Public | BindingFlags.Static, null, new[] { typeof(int) }, null);
            return getUser == null ? null : getUser.Invoke(null, new object[] { userid }) as IUserInfo;
        }
    }

    /// <summary>
    /// The name shown for a publisher: none when nothing was published (id 0), "N/A" for a user
    /// that is no longer found.
    /// </summary>
    public class Publisher : IPublisher
    {
        public string AddUserName(int userid, Type userInfoManagerType, IUserInfoManagerHelper helper)
        {
            if (userid == 0) return null;
            IUserInfo user = helper.GetUser(userid, userInfoManagerType);
            return user != null ? user.FullName : "N/A";
        }
    }

    /// <summary>
    /// The name of the rule repository a policy repository uses (none for id 0).
    /// </summary>
    public class RulesRepository : IRulesRepository
    {
        public string AddRuleRepositoryName(int ruleRepositoryId, IRuleManagement management)
        {
            if (ruleRepositoryId == 0) return null;
            RuleRepositoryInfo info = management.Get(ruleRepositoryId);
            return info == null ? null : info.Name;
        }
    }
}
