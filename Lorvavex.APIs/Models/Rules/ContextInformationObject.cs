using DrataVia.Library.ContextManagement;

namespace Lorvavex.APIs.Models.Rules
{
    /// <summary>
    /// A context value a rule may use, as the rule editor lists it: RuleText is the placeholder to
    /// insert (e.g. "%%Date.CurrentDate%%"), DropDownText its name.
    /// </summary>
    public class ContextInformationObject : DrataVia.WFWorkflow.Objects.Interfaces.IContextInformation
    {
        public ContextInformationObject(ContextVariable variable)
        {
            Value = variable.Path;
            RuleText = variable.Path;
            DropDownText = variable.Name;
            ItemType = variable.Category;
            ImageURL = variable.Icon;
            ModuleName = variable.ContextIdentifier;
        }

        public string Value { get; set; }
        public string RuleText { get; set; }
        public string DropDownText { get; set; }
        public string ItemType { get; set; }
        public string ImageURL { get; set; }
        public string ModuleName { get; set; }
    }
}
