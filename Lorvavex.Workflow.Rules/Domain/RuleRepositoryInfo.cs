using System;
using System.Collections.Generic;
using System.Linq;
using DrataVia.DataMapper;
using DrataVia.WFWorkflow.Domain;
using Lorvavex.Workflow.Rules.Objects;
using DrataVia.WFWorkflow.Objects.Schema;
using Lorvavex.Workflow.Rules.Managers;
using DrataVia.DataMapper.DMPAttributes;
using Lorvavex.Workflow.Rules.Objects.Expressions;
using System.Text.RegularExpressions;
using Lorvavex.Workflow.Rules.Interfaces;
using Lorvavex.Workflow.Exceptions;

namespace Lorvavex.Workflow.Rules.Domain
{
    /// <summary>
    /// Persisted rule repository: one row is one version of a rule set, and rows sharing
    /// FamilyIdentifier are versions of the same set. Parameters and Rules are stored as
    /// custom-serialized columns.
    /// </summary>
    [Serializable()]
    [DMP("tworkflowrule", EntityGlossary = "rule", ListTableName = "vworkflowrule", MasterTable = "trepositoryitem", Active = true, EditorPage = "ruleeditor.aspx", ListPage = "rulemanagement.aspx",OrderField="connbetween", OrderType= DrataVia.DataMapper.Query.OrderType.ascending)]
    public class RuleRepositoryInfo: IRuleRepository
    {
        [DMPField("connrule")]
        public int Id { get; set; }
        [DMPField("connbetween")]
        public string Identifier { get; set; }
        [DMPField("connrep")]
        public string FamilyIdentifier { get; set; }
        [DMPField("connrulename")]
        public string Name { get; set; }
        [DMPField("connpubdate")]
        public DateTimeOffset? PublishDate { get; set; }
        [DMPField("connpublisher")]
        public int Publisher { get; set; }
        [DMPField("connversion")]
        public int Version { get; set; }
        [DMPField("connxml", SpecialFieldString ="custom")]
        public RuleParameter[] Parameters { get; set; }
        [DMPField("connxmlrule",SpecialFieldString ="custom")]
        public Rule[] Rules { get; set; }
        [DMPField("connarea")]
        public int AreaId { get; set; }

        /// <summary>
        /// Remove the empty rules in case of there
        /// is more rules and in case that the rule doesn´t have any content
        /// </summary>
        public void ClearEmptyRules()
        {
            // A rule whose Content is null is treated as empty and is removed.
            if (Rules != null  && Rules.Any() &&  Rules.Any(r => string.IsNullOrEmpty(r.Content?.ToString())))
            {
                var  rules= Rules.ToList();
                // The loop reads the original array and removes from the copy, so the collection
                // being enumerated is never changed. The filtered rules are the ones with empty
                // Content.ToString().
                foreach (var rule in Rules.Where(r => string.IsNullOrEmpty(r.Content?.ToString())))
                {
                    rules.Remove(rule);
                }
                this.Rules = rules.ToArray();
            }
        }
        /// <exception cref="InvalidOperationException">if is trying to repeat the same identifier for other rule</exception>
        public  void ValidateRuleIds()
        {
            if (Rules != null && Rules.Any())
            {
                // Duplicates are checked among all rules, whatever their content.
                var ruleIds = Rules.Select(r => r.Id).Distinct();
                foreach (var ruleId in ruleIds)
                {
                    if (Rules.Count(r => r.Id == ruleId )  > 1)
                        throw new InvalidOperationException(MngGlossary.GetText("errchgidentifier"));
                }
            }
        }
        /// <summary>
        /// Fills ParamsType on every line of every non-empty rule. Run it after FixParamNames,
        /// because GetParamType only recognizes names already wrapped as {Name}.
        /// </summary>
        public void UpdateTypes()
        {
            if (Rules != null && Rules.Any()) {
                foreach (var rule in Rules.Where(r => r.Content != null && r.Content.Any()))
                {
                    foreach (var content in rule.Content)
                    {
                        content.ParamsType = GetType(content.Variable, content.Param1, content.Param2);
                        // String is the fallback when no operand resolves to a known parameter
                        // type, so ParamsType never stays NotDefined.
                        if (content.ParamsType == SchemaPropertyType.NotSet)
                            content.ParamsType = SchemaPropertyType.String;
                    }
                }
            }
        }
        /// <summary>
        /// Validate that the parameters have a default value. If not it is setted the type default value
        /// </summary>
        public void ValidateParameters()
        {
            if (Parameters != null && Parameters.Any())
            { 
                // An empty or blank default is kept for String parameters, but every other type
                // with a blank default gets the type default.
                foreach(var p in  Parameters.Where(p => p.DefaultValue == null || (string.IsNullOrWhiteSpace(p.DefaultValue.ToString()) && p.Type != SchemaPropertyType.String)))
                {
                    p.DefaultValue = DrataVia.WFWorkflow.Objects.Schema.SchemaTools.GetDefaultValue(p.Type);
                }

                // Names are upper-cased and de-duplicated so the comparison in FixParamNames
                // ignores case.
                FixParamNames(Parameters.Select(p => p.Name.ToUpper()).Distinct().ToArray());
            }
        }
        /// <summary>
        /// Wraps any operand that matches a parameter name in braces, for example Amount becomes
        /// {Amount}. An operand that is already wrapped does not match a bare name, so it is not
        /// wrapped twice.
        /// </summary>
        private void FixParamNames(string[] paramNames)
        {
            if (Rules != null && Rules.Any())
            {
                foreach (var rule in this.Rules)
                {
                    if (rule != null && (rule.Content?.Any() ?? false))
                    {
                        foreach (var cont in rule.Content)
                        {
                            if (!string.IsNullOrWhiteSpace(cont.Variable) && paramNames.Contains(cont.Variable.ToUpper()))
                                cont.Variable = "{" + cont.Variable + "}";
                            if (!string.IsNullOrWhiteSpace(cont.Param1) && paramNames.Contains(cont.Param1.ToUpper()))
                                cont.Param1 = "{" + cont.Param1 + "}";
                            if (!string.IsNullOrWhiteSpace(cont.Param2) && paramNames.Contains(cont.Param2.ToUpper()))
                                cont.Param2 = "{" + cont.Param2 + "}";
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Get the type of the line
        /// </summary>
        private SchemaPropertyType GetType(string variable, string par1, string par2)
        {
            // Operands that are literals or unknown names, and parameters of type Object, all
            // resolve to NotDefined, which acts as a wildcard below.
            var variableType = GetParamType(variable);
            var par1Type = GetParamType(par1);
            var par2Type = GetParamType(par2);
            
            // Matching types, or known types whose only other operands are NotDefined, decide the
            // type. For example Integer, NotDefined, Integer gives Integer.
            if (variableType == par1Type && par1Type == par2Type)
                return variableType;
            if(variableType == SchemaPropertyType.NotSet && par1Type == par2Type)
                return par1Type;
            if (par1Type == SchemaPropertyType.NotSet && variableType == par2Type)
                return variableType;
            if (par2Type == SchemaPropertyType.NotSet && variableType == par1Type)
                return variableType;
            if (par1Type == SchemaPropertyType.NotSet && par2Type == SchemaPropertyType.NotSet)
                return variableType;
            if (variableType == SchemaPropertyType.NotSet && par1Type == SchemaPropertyType.NotSet)
                return par2Type;
            if (variableType == SchemaPropertyType.NotSet && par2Type == SchemaPropertyType.NotSet)
                return par1Type;

            // Mixed kinds are widened. Integer and Real give Real, and Date and Time give
            // DateTime; anything else falls back to String.
            if (IsDecimalValue(variableType, par1Type, par2Type))
                return SchemaPropertyType.Decimal;
            if (IsDateTime(variableType, par1Type, par2Type))
                return SchemaPropertyType.DateTime;
            return SchemaPropertyType.String;
        }
        /// <summary>
        /// Validate if is a number type
        /// </summary>
        private bool IsDecimalValue(SchemaPropertyType vtype, SchemaPropertyType p1type, SchemaPropertyType p2type)
        {
            // When all three operands are NotDefined the result is false, so an untyped line is
            // never treated as numeric.
            if (!(vtype == SchemaPropertyType.NotSet &&
                p1type == SchemaPropertyType.NotSet &&
                p2type == SchemaPropertyType.NotSet))
            {
                var variableIsNumber = vtype == SchemaPropertyType.Integer || vtype == SchemaPropertyType.Decimal || vtype == SchemaPropertyType.NotSet;
                var p1IsNumber = p1type == SchemaPropertyType.Integer || p1type == SchemaPropertyType.Decimal || p1type == SchemaPropertyType.NotSet;
                var p2IsNumber = p2type == SchemaPropertyType.Integer || p2type == SchemaPropertyType.Decimal || p2type == SchemaPropertyType.NotSet;
                return variableIsNumber && p1IsNumber && p2IsNumber;
            }
            return false;
        }

        /// <summary>
        /// Validate if is a datetime type
        /// </summary>
        private bool IsDateTime(SchemaPropertyType vtype, SchemaPropertyType p1type, SchemaPropertyType p2type)
        {
            // When all three operands are NotDefined the result is false, so an untyped line is
            // never treated as a date.
            if (!(vtype == SchemaPropertyType.NotSet &&
                p1type == SchemaPropertyType.NotSet &&
                p2type == SchemaPropertyType.NotSet))
            {
                var variableIsDate = vtype == SchemaPropertyType.DateTime || vtype == SchemaPropertyType.Date || vtype == SchemaPropertyType.Time || vtype == SchemaPropertyType.NotSet;
                var p1IsDate = p1type == SchemaPropertyType.DateTime || p1type == SchemaPropertyType.Date || p1type == SchemaPropertyType.Time || p1type == SchemaPropertyType.NotSet;
                var p2IsDate = p2type == SchemaPropertyType.DateTime || p2type == SchemaPropertyType.Date || p2type == SchemaPropertyType.Time || p2type == SchemaPropertyType.NotSet;
                return variableIsDate && p1IsDate && p2IsDate;
            }
            return false;
        }
        /// <summary>
        /// Search the type of a parameter from the parameter list
        /// </summary>
        private SchemaPropertyType GetParamType(string name)
        {
            if (!string.IsNullOrWhiteSpace(name))
            {
                // When the repository has no parameters the name resolves to NotDefined.
                var result = Parameters?.Where(p => ("{"+p.Name+"}").Equals(name, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault();
                if (result != null && result.Type != SchemaPropertyType.Object)
                    return result.Type;
            }
            return SchemaPropertyType.NotSet;
        }
        /// <summary>
        /// Save a rule with the content.
        /// 
        /// If the identifier is not provided, a new id is created on the base of the existing identifiers.
        /// If the identifier is provided but the id don´t exists, it is created a new Id.
        /// </summary>
        public void SaveRule(RulePart[] content, string alias = null, int id = 0)
        {
            // Rules are always replaced by a new array rather than changed in place.
            var saveval = Rules != null && Rules.Any()? Rules.ToList() : new List<Rule>();
            if (id != 0)
            {
                //if the id is provided it try to find the rule and then update it.
                //if the rule doesn´t exists will be created a new id.
                var foundRul = saveval.Where(r => r.Id == id).FirstOrDefault();
                if (foundRul != null)
                {
                    foundRul.Content = content;
                    if (!string.IsNullOrWhiteSpace(alias))
                    {
                        foundRul.Alias = alias;
                    }
                }
                else
                {
                    // An unknown id is handled as a new rule, so the caller's id is not kept and a
                    // new one is assigned.
                    id = 0;
                }
            }
            if (id == 0)
            {
                //Creating a new id because the identifier is not provided.
                var idval = saveval.Select(r => r.Id).DefaultIfEmpty(0).Max()+1;

                if (string.IsNullOrWhiteSpace(alias))
                {
                    // The default alias fills the glossary "rulename" format with the new id.
                    alias = string.Format(MngGlossary.GetText("rulename"), idval);
                }
                saveval.Add(new Rule()
                {
                    Id = idval,
                    Alias = alias,
                    Content = content
                });
            }
            this.Rules  = saveval.ToArray();
        }
        /// <summary>
        /// Remove the rule from the list.
        /// </summary>
        public void RemoveRule(int id)
        {
            var saveval = Rules != null && Rules.Any() ? Rules.ToList() : new List<Rule>();
            // Removal depends on how Rule defines equality for a new instance that carries only
            // Id.
            saveval.Remove(new Rule() { Id = id });
            this.Rules = saveval.ToArray();
        }
        public  Rule GetRule(int id)
        {
            // Returns null when no rule has the id. Rules is read without a null check.
            return Rules.Where(r => r.Id == id).FirstOrDefault();
        }
        /// <summary>
        /// Save or update a parameter and it is used to create new inputs for the tool
        /// </summary>
        /// <exception cref="TypeMismatchException">if the default values is not valid <see cref="SchemaTools.ValidateDefault(SchemaPropertyType, object)"/></exception>
        public void SaveParameter(string name, SchemaPropertyType type, object defaultValue = null)
        {
            var savepams = Parameters != null && Parameters.Any() ? Parameters.ToList() : new List<RuleParameter>();
            if (defaultValue == null)
                defaultValue = DrataVia.WFWorkflow.Objects.Schema.SchemaTools.GetDefaultValue(type);

            // The default is validated after filling it in, so an omitted default gets the type
            // default and still passes the same check.
            if (!DrataVia.WFWorkflow.Objects.Schema.SchemaTools.ValidateDefault(type, defaultValue))
                throw new TypeMismatchException("The default value is not valid!");

            // Matching ignores case but not whitespace, yet the stored name is trimmed. " Amount"
            // therefore does not match "Amount" and is added as a new parameter.
            var foundParm = savepams.Where(p => p.Name.Equals(name, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault();
            if (foundParm == null)
            {
                savepams.Add(new RuleParameter()
                {
                    Name = name.Trim(), Type = type, DefaultValue = defaultValue
                });
            }
            else
            {
                foundParm.Name = name.Trim();
                foundParm.Type = type;
                foundParm.DefaultValue = defaultValue;
            }
            Parameters = savepams.ToArray();
        }
        /// <summary>
        /// Remove the parameter from the parameter list
        /// </summary>
        public void RemoveParameter(string name)
        {
            var saveval = Parameters!=null && Parameters.Any()? Parameters.ToList() : new List<RuleParameter>();
            // Removal depends on how RuleParameter defines equality for a new instance that
            // carries only Name.
            saveval.Remove(new RuleParameter() { Name = name });
            Parameters = saveval.ToArray();
        }
        /// <summary>
        /// Try to find the parameter on the list. If
        /// not exists returns a null value
        /// </summary>
        public RuleParameter GetParameter(string name)
        {
            // This lookup uses current-culture comparison, while SaveParameter uses invariant
            // culture, so the two can disagree for culture-sensitive letters.
            return Parameters.Where(p => p.Name.Equals(name, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault();
        }
        /// <summary>
        /// Policies that are using this repository.
        /// </summary>
        public Dictionary<int, string> Policies { get; set; }
        /// <summary>
        ///  Name of the publisher of the active version
        /// </summary>
        public string PublisherName { get; set; }
        /// <summary>
        /// List the parameters that are being used on a rule
        /// </summary>
        public IEnumerable<RuleParameter> ListRuleParams(int ruleId)
        {
            // A missing ruleId leaves foundRule null, and its Expression is then read.
            var foundRule = Rules.Where(r => r.Id == ruleId).FirstOrDefault();
            var result = new List<RuleParameter>();
            if (!string.IsNullOrWhiteSpace(foundRule.Expression))
            {
                //Exressions used - {ZZZ}
                Regex reg = new Regex(@"\{([^\}]*)\}");
                foreach (Match param in reg.Matches(foundRule.Expression))
                {
                    // Each {…} token is matched to a parameter while ignoring case. A token with
                    // no matching parameter adds null once, since Contains also guards duplicates
                    // of null.
                    var parfound = Parameters.Where(p => ("{" + p.Name + "}").Equals(param.Value, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault();
                    if (!result.Contains(parfound))
                        result.Add(parfound);
                }
            }
            return result;
        }
    }
}
