/*
 * Associates a parameter name with its schema property type.
 */
using DrataVia.WFWorkflow.Objects.Schema;
using System;

namespace Lorvavex.Workflow.Rules.Objects
{
    [Serializable]
    public class ParamTypeDef
    {
        public string Name { get; set; }

        public SchemaPropertyType Type { get; set; }
    }
}
