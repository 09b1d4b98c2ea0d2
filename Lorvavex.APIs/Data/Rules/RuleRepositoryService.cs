/*
 * Maps rule repositories between the API models and the workflow rule objects. Loading, saving,
 * publishing, deleting, importing and exporting all go through the injected IRuleManagement, while
 * ListRules and ListRuleParameters read only from the repository passed in. Reads turn each
 * returned RuleRepositoryInfo into a RuleRepository, and each rule becomes a RuleDTO whose parts
 * are sorted by Order. Edits to parameters or to a single rule take the caller's current
 * RuleRepository, apply the change to a full request, merge that over the repository and save it
 * whole. The saved content is therefore exactly what the passed repository held, plus the change.
 * Operator and parameter-type lists are also shaped here, with HTML input type names and
 * expression templates.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DrataVia.AccessManagement.AdvancedManagement;
using DrataVia.WFWorkflow.Objects.Schema;
using Lorvavex.APIs.Interfaces;
using Lorvavex.APIs.Models.Interfaces;
using Lorvavex.APIs.Models.Requests;
using Lorvavex.APIs.Models.Rules;
using Lorvavex.APIs.Util;
using Lorvavex.Workflow.Rules.Domain;
using Lorvavex.Workflow.Rules.Interfaces;
using Lorvavex.Workflow.Rules.Objects;
using Lorvavex.Workflow.Rules.Objects.Expressions;

namespace Lorvavex.APIs.Data.Rules
{
    public class RuleRepositoryService
    {

        /// <summary>
        /// Set only by the second constructor, and needed by every method that calls the management
        /// layer.
        /// </summary>
        private IRuleManagement _management;



        /// <summary>
        /// Leaves _management null, so an instance built this way can only use the methods that
        /// never call it, such as ListRules and ListRuleParameters.
        /// </summary>
        public RuleRepositoryService()
        {
        }

        /// <summary>
        /// Rejects null here so that later calls can rely on _management being set.
        /// </summary>
        public RuleRepositoryService(IRuleManagement management)
        {
            _management = management ?? throw new ArgumentNullException(nameof(management));
        }



        #region Public Methods


        /// <summary>
        /// Salva a Regra.
        /// </summary>
        /// <param name="info">Parametros de cadastro da regra.</param>
        /// <param name="rule">Parametro opcional trafega a regra atual quando na verdade será criado uma nova versão.</param>
        /// <returns>RuleRepository</returns>
        public RuleRepository Save(RuleRepositoryRequest info, RuleRepository rule = null)
        {
            // The passed rule is copied first and the non-null fields of info override it. With
            // rule null, the model is built from info alone.
            var model = SetModel(info, rule);
            model = _management.Save(model);
            // The object returned by the management layer is what gets mapped back, not the one
            // that was sent.
            return SetModel(model);
        }

        public IEnumerable<RuleRepository> List(int areaId, string orderbyFieldName, bool orderAscending, string title,
                                                bool withChildrenGrouped, string frontOrderbyFieldName, bool frontOrderAscending)
        {
            IEnumerable<RuleRepositoryInfo> rules = _management.List(areaId, orderbyFieldName, orderAscending, true, false);
            var list = new List<RuleRepository>();
            // A null or empty title keeps every repository, because r.Name contains itself and
            // every string contains the empty string. Any other title is an ordinal,
            // case-sensitive substring test.
            if (rules != null)
            {
                //Criar objeto a ser enviado na API.
                list = rules.Where(r => r.Name.Contains(title ?? r.Name))
                            .Select(r => SetModelFirstLevel(r, typeof(UserInfoManager), new Util.UserInfoManagerHelper())).ToList();
            }

            // GetChildren runs only when grouping is requested, while the front-end ordering on
            // the next step runs either way.
            if (withChildrenGrouped)
            {
                list = list.GetChildren<RuleRepository, RuleRepositoryChild>();
            }

            // This ordering works on the API models after filtering and grouping. It is separate
            // from the orderbyFieldName sort already requested from the management layer.
            list = FamilyMember.FrontOrder<RuleRepository, RuleRepositoryChild>(frontOrderbyFieldName, frontOrderAscending, list);

            return list;

        }

        public RuleRepository GetbyId(int id)
        {
            var model = _management.Get(id);
            return SetModel(model);
        }

        public RuleRepository GetCurrentActive(string familyidentifier)
        {
            var model = _management.GetCurrentActive(familyidentifier);
            return SetModel(model);
        }

        public RuleRepository GetCurrentEdit(string familyidentifier)
        {
            var model = _management.GetCurrentEdit(familyidentifier);
            return SetModel(model);
        }

        public RuleRepository GetNewVersion(string repIdentifier)
        {
            var model = _management.GetNewVersion(repIdentifier);
            return SetModel(model);
        }

        public void Publish(int repositoryId)
        {
            _management.Publish(repositoryId);
        }

        public void Delete(int repositoryId)
        {
            _management.Delete(repositoryId);
        }

        public IEnumerable<Models.Rules.Operator> ListOperators()
        {
            var list = new List<Models.Rules.Operator>();
            var model = _management.ListOperators();
            if (model != null)
            {
                // Operators with alias && or || are left out here. ListLogicalOperators returns
                // its own list from the management layer.
                list = model.Where(o => o.Alias != "&&" && o.Alias != "||").Select(o => SetOperatorModel(o)).ToList();
            }
            return list;
        }

        public IEnumerable<Models.Rules.Operator> ListLogicalOperators()
        {
            var list = new List<Models.Rules.Operator>();
            var model = _management.ListLogicalOperators();
            if (model != null)
            {
                list = model.Select(o => SetOperatorModel(o)).ToList();
            }
            return list;
        }

        public IEnumerable<Models.Rules.ParamTypeDef> ListParamTypes()
        {
            var list = new List<Models.Rules.ParamTypeDef>();
            var model = _management.ListParamTypes();
            if (model != null)
            {
                list = model.Select(p => SetParamTypeDefModel(p)).ToList();
            }
            return list;
        }

        public IEnumerable<RuleParameterDTO> ListRuleParameters(RuleRepository rule, string title = "")
        {
            var list = new List<RuleParameterDTO>();
            // A missing or empty parameter list gives an empty list, never null. The title filter
            // works as in List, so null or empty matches every name.
            if (rule.Parameters != null && rule.Parameters.Any())
            {
                list = rule.Parameters.Where(p => p.Name.Contains(title ?? p.Name))
                    .Select(p => SetRuleParameterModel(p)).ToList();
            }
            return list;
        }

        public IEnumerable<RuleParameterDTO> SaveParams(IEnumerable<RuleParameterRequest> info, RuleRepository rule)
        {
            // The request carries exactly the parameters in info. An empty or null info therefore
            // saves the repository with no parameters and removes all existing ones.
            RuleRepositoryRequest data = SetRuleRepositoryRequestModel(info, rule);
            RuleRepositoryInfo model = SetModel(data, rule);
            model = _management.Save(model);
            // Default values come back as stored, without the per-type conversion that
            // ListRuleParameters applies.
            return SetRuleParameterListModel(model);
        }

        public IEnumerable<RuleDTO> ListRules(RuleRepository rule)
        {
            var list = new List<RuleDTO>();
            if (rule.Rules != null && rule.Rules.Any())
            {
                list = rule.Rules.ToList();
            }

            return list;
        }

        public RuleDTO SaveRules(RuleRequest info, RuleRepository rule, int ruleid = 0)
        {
            // A positive ruleid overrides info.Id. The request model then updates that rule, or
            // removes it when info.Delete is set.
            if (ruleid > 0)
            {
                info.Id = ruleid;
            }
            RuleRepositoryRequest data = SetRuleRepositoryRequestModel(info, rule);
            RuleRepositoryInfo model = SetModel(data, rule);
            model = _management.Save(model);

            if (ruleid == 0)
            {
                // For a new rule, the request model gives it an Id one above the highest existing
                // Id. The highest Id after saving is therefore taken as the rule just added.
                return model.Rules.OrderByDescending(r => r.Id).Select(r => SetRuleModel(r)).FirstOrDefault();
            }
            else if (ruleid > 0)
            {
                // Finds the rule by the given Id in the saved result. After a deletion the rule is
                // gone, so null is returned.
                return model.Rules.Where(r => r.Id == ruleid).Select(r => SetRuleModel(r)).FirstOrDefault();
            }

            // Reached only for a negative ruleid, and only after the save has already happened.
            return null;
        }

        public void DeleteRule(RuleRequest info, RuleRepository rule, int ruleid = 0)
        {
            // A zero or negative ruleid does nothing. Otherwise the rule is removed by saving the
            // repository without it. SaveRules gets its default ruleid, so info.Id set here drives
            // the removal, and the returned rule is discarded.
            if (ruleid > 0)
            {
                info.Id = ruleid;
                info.Delete = true;
                SaveRules(info, rule);
            }
        }

        public string ExportContent(int id)
        {
            return _management.ExportContent(id);
        }

        public RuleRepository ImportContent(string contentInfo, int areadId, string newName, bool asNewRepFamily)
        {
            RuleRepositoryInfo model = _management.ImportContent(contentInfo, areadId, newName, asNewRepFamily);
            List<RuleRepository> list = new List<RuleRepository>();
            // A null import result leaves the list empty, so the method returns null.
            if (model != null)
            {
                list.Add(SetModelFirstLevel(model, typeof(UserInfoManager), new Util.UserInfoManagerHelper()));
            }

            // The single imported repository goes through the same child grouping as List, so it
            // comes back built the same way as a List entry.
            list = list.GetChildren<RuleRepository, RuleRepositoryChild>();
            return list.FirstOrDefault();
        }

        public bool CheckContent(string contentInfo, int areadId)
        {
            // Only reports what FamilyExists returns for this content and area; nothing is
            // imported.
            bool result = _management.FamilyExists(contentInfo, areadId);
            return result;
        }

        #endregion


        #region Private Methods

        /// <summary>
        /// The outbound overload, from management object to API model. The two-argument SetModel
        /// goes the other way.
        /// </summary>
        private RuleRepository SetModel(RuleRepositoryInfo rule)
        {
            //Criar objeto a ser enviado na API.
            return SetModelFirstLevel(rule, typeof(UserInfoManager), new Util.UserInfoManagerHelper());
        }

        /// <summary>
        /// Copies the fields one to one, formats PublishDate with ToShortDateTime and converts each
        /// rule with SetRuleModel(Rule), which sorts its parts by Order. Null Rules or Policies
        /// stay null. Policies are reduced to their distinct Value entries in first-seen order, so
        /// values A, B, A give A, B.
        /// </summary>
        private RuleRepository SetModelFirstLevel(RuleRepositoryInfo rule, Type userInfoManagerType, IUserInfoManagerHelper helper)
        {
            //Criar objeto a ser enviado na API.
            return new RuleRepository
            {
                AreaId = rule.AreaId,
                FamilyIdentifier = rule.FamilyIdentifier,
                Id = rule.Id,
                Identifier = rule.Identifier,
                Name = rule.Name,
                Parameters = rule.Parameters,
                PublishDate = rule.PublishDate.ToShortDateTime(),
                Publisher = rule.Publisher,
                Rules = rule.Rules?.Select(r => SetRuleModel(r)).ToArray(),
                Version = rule.Version,
                PublisherName = rule.PublisherName,
                Policies = rule.Policies?.GroupBy(p => new { p.Value }).Select(p => p.Key.Value).ToArray()
            };
        }

        private RuleRepositoryInfo SetModel(RuleRepositoryRequest info, RuleRepository rule = null)
        {
            //Criar objeto a ser enviado na API.
            var model = new RuleRepositoryInfo();

            // The current repository is copied first, so any field that info leaves unset keeps
            // its present value. PublishDate is not carried over.
            if (rule != null)
            {
                model.AreaId = rule.AreaId;
                model.FamilyIdentifier = rule.FamilyIdentifier;
                model.Id = rule.Id;
                model.Identifier = rule.Identifier;
                model.Name = rule.Name;
                model.Parameters = rule.Parameters;
                model.Publisher = rule.Publisher;
                model.Rules = rule.Rules?.Select(r => SetRuleModel(r)).ToArray();
                model.Version = rule.Version;
                model.PublisherName = rule.PublisherName;
            }

            // An AreaId of zero or below in info keeps the current area. For example, info 0 over
            // rule 7 gives 7.
            if (info.AreaId > 0)
            {
                model.AreaId = info.AreaId;
            }

            // Name, Parameters and Rules are replaced only when info supplies a non-null value. An
            // empty array still replaces, which is how the request builders clear parameters or
            // rules.
            model.Name = info.Name ?? model.Name;
            model.Parameters = info.Parameters ?? model.Parameters;
            model.Rules = info.Rules?.Select(r => SetRuleModel(r)).ToArray() ?? model.Rules;

            return model;
        }


        private Models.Rules.Operator SetOperatorModel(Lorvavex.Workflow.Rules.Objects.Expressions.Operator op)
        {
            var model =
            new Models.Rules.Operator(op.Alias, op.Text);
            // An operator without a given parameter gets an empty string in that slot, so the
            // expression shows only the placeholders it uses.
            var param1 = "";
            var param2 = "";
            if (op.HasParam1)
                param1 = "{param1}";
            if (op.HasParam2)
                param2 = "{param2}";
            // The expression is rendered with the placeholder text {variable}, {param1} and
            // {param2} instead of real values.
            model.Expression = op.ToExpression("{variable}", param1, param2);
            model.HasParam1 = op.HasParam1;
            model.HasParam2 = op.HasParam2;
            return model;
        }

        private Models.Rules.ParamTypeDef SetParamTypeDefModel(Lorvavex.Workflow.Rules.Objects.ParamTypeDef param)
        {
            // GetParamType fills this list through the ref argument. It stays empty for every type
            // except Boolean, so InputOptions is then an empty array, not null.
            var list = new List<InputOptions>();
            var model = new Models.Rules.ParamTypeDef
            {
                Name = param.Name,
                Type = param.Type,
                InputType = GetParamType(param.Type, ref list),
                InputOptions = list?.ToArray()
            };

            // Decimal inputs get a step of 0.01, allowing two decimal places.
            if (model.Type == SchemaPropertyType.Decimal)
            {
                model.Step = "0.01";
            }

            return model;
        }

        /// <summary>
        /// Maps a schema type to an HTML input type name. Integer and Decimal both give number, and
        /// any type not listed gives text.
        /// </summary>
        internal static string GetParamType(SchemaPropertyType type, ref List<InputOptions> inputOptions)
        {
            switch (type)
            {
                // Boolean is the only case that adds options: two radio choices with values true
                // and false, appended to whatever the list already holds.
                case SchemaPropertyType.Boolean:
                    inputOptions.Add(new InputOptions
                    {
                        Text = "Sim",
                        Value = "true"
                    });
                    inputOptions.Add(new InputOptions
                    {
                        Text = "Não",
                        Value = "false"
                    });
                    return "radio";
                case SchemaPropertyType.String:
                    return "text";
                case SchemaPropertyType.Decimal:
                    return "number";
                case SchemaPropertyType.DateTime:
                    return "datetime-local";
                case SchemaPropertyType.Integer:
                    return "number";
                case SchemaPropertyType.Time:
                    return "time";
                case SchemaPropertyType.Date:
                    return "date";
                default:
                    return "text";
            }
        }

        /// <summary>
        /// Unlike GetParamValue, this has no catch. A default that does not convert to its type,
        /// such as abc for Integer, throws out of this method.
        /// </summary>
        internal static RuleParameterDTO SetRuleParameterModel(RuleParameter param)
        {
            object defVal = null;
            // A null default, or one whose text is empty, gives a null DefaultValue.
            if (param.DefaultValue != null && !string.IsNullOrEmpty(param.DefaultValue.ToString()))
            {
                switch (param.Type)
                {
                    case SchemaPropertyType.String:
                        defVal = param.DefaultValue.ToString();
                        break;
                    case SchemaPropertyType.Integer:
                        defVal = Convert.ToInt32(param.DefaultValue);
                        break;
                    case SchemaPropertyType.Decimal:
                        defVal = Convert.ToDecimal(param.DefaultValue);
                        break;
                    case SchemaPropertyType.Date:
                        // Date, Time and DateTime defaults come back as formatted strings, not as
                        // DateTime values.
                        defVal = StringExtensions.ToShortDate(Convert.ToDateTime(param.DefaultValue));
                        break;
                    case SchemaPropertyType.Time:
                        defVal = StringExtensions.ToShortTime(Convert.ToDateTime(param.DefaultValue));
                        break;
                    case SchemaPropertyType.DateTime:
                        defVal = StringExtensions.ToShortDateTime(Convert.ToDateTime(param.DefaultValue));
                        break;
                    case SchemaPropertyType.Boolean:
                        defVal = Convert.ToBoolean(param.DefaultValue);
                        break;
                    default:
                        defVal = param.DefaultValue;
                        break;
                }
            }
            return new RuleParameterDTO
            {
                DefaultValue = defVal,
                Name = param.Name,
                Type = param.Type
            };
        }

        /// <summary>
        /// Copies DefaultValue as stored, with no per-type conversion.
        /// </summary>
        private IEnumerable<RuleParameterDTO> SetRuleParameterListModel(RuleRepositoryInfo info)
        {
            var list = new List<RuleParameterDTO>();
            if (info.Parameters != null && info.Parameters.Any())
            {
                foreach (RuleParameter param in info.Parameters)
                {
                    list.Add(new RuleParameterDTO
                    {
                        DefaultValue = param.DefaultValue,
                        Name = param.Name,
                        Type = param.Type
                    });
                }
            }
            return list;
        }

        /// <summary>
        /// Builds a request whose parameter list is exactly info, taking area, name and rules from
        /// the current repository.
        /// </summary>
        private RuleRepositoryRequest SetRuleRepositoryRequestModel(IEnumerable<RuleParameterRequest> info, RuleRepository rule)
        {
            List<RuleParameter> list = new List<RuleParameter>();
            if (info != null && info.Any())
            {
                foreach (RuleParameterRequest param in info)
                {
                    list.Add(new RuleParameter
                    {
                        DefaultValue = param.DefaultValue,
                        Name = param.Name,
                        Type = param.Type
                    });
                }
            }
            return new RuleRepositoryRequest
            {
                AreaId = rule.AreaId,
                Name = rule.Name,
                Parameters = list.ToArray(),
                PublisherName = rule.PublishDate,
                Rules = rule.Rules
            };
        }

        /// <summary>
        /// Applies one rule change to a copy of the repository's rules and returns the full
        /// request. An info.Id of zero or below adds a rule; otherwise the rule with that Id is
        /// updated or removed.
        /// </summary>
        private RuleRepositoryRequest SetRuleRepositoryRequestModel(RuleRequest info, RuleRepository rule)
        {
            List<Rule> list = new List<Rule>();

            if (info != null)
            {
                if (rule.Rules != null && rule.Rules.Any())
                {
                    // The rules become domain Rule objects for editing and are turned back into
                    // RuleDTO when the request is built.
                    list = rule.Rules.Select(r => SetRuleModel(r)).ToList();
                }
                int ordernum = info.Id;
                if (ordernum <= 0)
                {
                    // The new Id is one above the highest existing Id. With rules 1, 2 and 4
                    // the new one gets Id 5.
                    ordernum = list.Select(r => r.Id).DefaultIfEmpty(0).Max() + 1;
                    list.Add(new Rule
                    {
                        Id = ordernum,
                        Content = info.Content?.Select(i => SetRulePartModel(i)).ToArray(),
                        Alias = info.Alias
                    });
                }
                else
                {
                    Rule ruleToRemove = null;
                    foreach (Rule r in list)
                    {
                        // Every rule with a matching Id is updated. With Delete set, the last
                        // match is removed after the loop, because a list cannot be changed while
                        // foreach walks it. An Id that matches nothing leaves the list unchanged.
                        if (r.Id == ordernum && !info.Delete)
                        {
                            // Content is replaced, not merged, so a null Content leaves the rule
                            // with no parts.
                            r.Content = info.Content?.Select(i => SetRulePartModel(i)).ToArray();
                            r.Alias = info.Alias;
                        }
                        else if (r.Id == ordernum && info.Delete)
                        {
                            ruleToRemove = r;
                        }
                    }

                    if (ruleToRemove != null)
                    {
                        list.Remove(ruleToRemove);
                    }
                }
            }

            return new RuleRepositoryRequest
            {
                AreaId = rule.AreaId,
                Name = rule.Name,
                Parameters = rule.Parameters,
                PublisherName = rule.PublishDate,
                Rules = list.Select(r => SetRuleModel(r)).ToArray()
            };
        }

        /// <summary>
        /// Converts an incoming part to a domain part. Param1 and Param2 become their ToString
        /// text, so a number 5 is stored as "5", and ParamsType is not set here.
        /// </summary>
        private Lorvavex.Workflow.Rules.Objects.RulePart SetRulePartModel(IRulePart rule) =>
        new Lorvavex.Workflow.Rules.Objects.RulePart
        {
            Level = rule.Level,
            OperatorAlias = rule.OperatorAlias,
            Order = rule.Order,
            Param1 = rule.Param1?.ToString(),
            Param2 = rule.Param2?.ToString(),
            Variable = rule.Variable
        };

        /// <summary>
        /// Turns a domain part into a DTO, converting Param1 and Param2 to the type named by
        /// ParamsType.
        /// </summary>
        private RulePartDTO SetRulePartModel(RulePart rule) =>
        new RulePartDTO
        {
            Level = rule.Level,
            OperatorAlias = rule.OperatorAlias,
            Order = rule.Order,
            Param1 = GetParamValue(rule.ParamsType, rule.Param1),
            Param2 = GetParamValue(rule.ParamsType, rule.Param2),
            Variable = rule.Variable,
            ParamsType = rule.ParamsType
        };

        /// <summary>
        /// A value that fails to convert is returned unchanged instead of throwing. With Integer,
        /// "12" gives 12 but "abc" stays "abc". Date, Time and DateTime all give a DateTime value,
        /// and null gives null.
        /// </summary>
        private object GetParamValue(SchemaPropertyType type, object defaultValue)
        {
            object result = null;
            if (defaultValue != null)
            {
                try
                {
                    switch (type)
                    {
                        case SchemaPropertyType.String:
                            result = defaultValue.ToString();
                            break;
                        case SchemaPropertyType.Integer:
                            result = Convert.ToInt32(defaultValue);
                            break;
                        case SchemaPropertyType.Decimal:
                            result = Convert.ToDecimal(defaultValue);
                            break;
                        case SchemaPropertyType.Date:
                            result = Convert.ToDateTime(defaultValue);
                            break;
                        case SchemaPropertyType.Time:
                            result = Convert.ToDateTime(defaultValue);
                            break;
                        case SchemaPropertyType.DateTime:
                            result = Convert.ToDateTime(defaultValue);
                            break;
                        case SchemaPropertyType.Boolean:
                            result = Convert.ToBoolean(defaultValue);
                            break;
                        default:
                            result = defaultValue;
                            break;
                    }
                }
                catch
                {
                    result = defaultValue;
                }
            }
            return result;
        }

        /// <summary>
        /// Text is copied only in this direction; the reverse overload below leaves it unset. Both
        /// overloads sort parts by Order.
        /// </summary>
        private RuleDTO SetRuleModel(Rule rule) =>
        new RuleDTO
        {
            Id = rule.Id,
            Alias = rule.Alias,
            Text = rule.Text,
            Content = rule.Content?.Select(r => SetRulePartModel(r)).OrderBy(r => r.Order).ToArray(),
        };

        /// <summary>
        /// Used whenever a DTO goes back to the domain, including the round trips inside the
        /// request builders and SetModel.
        /// </summary>
        private Rule SetRuleModel(RuleDTO rule) =>
        new Rule
        {
            Id = rule.Id,
            Alias = rule.Alias,
            Content = rule.Content?.Select(r => SetRulePartModel(r)).OrderBy(r => r.Order).ToArray(),
        };
        #endregion
    }
}
