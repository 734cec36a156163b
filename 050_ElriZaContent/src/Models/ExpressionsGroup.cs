/*
 * Renders a list of boolean expressions as one text line joined by each expression's operator
 * description, optionally wrapped in parentheses.
 */
using ElriZa.Content.Models;
using System.Collections.Generic;
using System.Text;
using System.Xml.Serialization;

namespace ElriZa.Content.Models
{
    public class ExpressionsGroup
    {
        [XmlArrayItem("Expression")]
        public List<BooleanExpression> Expressions { get; set; } = new List<BooleanExpression>();
        [XmlElement]
        public LogicalOperators LogicalOperator { get; set; }
        public string ToString(bool includeParenthesis, List<LeapFunctionParameter> parameters)
        {
            var sb = new StringBuilder();
            var hasMultipleGroup = this.Expressions.Count > 1;
            for (var i = 0; i < this.Expressions.Count; i++)
            {
                var expr = this.Expressions[i];
                if (i > 0)
                {
                    // The joining word comes from the operator on the expression that follows it,
                    // not from the group's own LogicalOperator. So with A, B(Or), C(And) the text
                    // reads "A <or-desc> B <and-desc> C".
                    sb.Append(" " + expr.LogicalOperator.GetDescription() + " ");
                }
                // Every expression receives the same flag, which is true whenever the group has
                // two or more expressions.
                sb.Append(expr.ToString(hasMultipleGroup, parameters));
            }
            var result = includeParenthesis ? $"({sb.ToString()})" : sb.ToString();
            return result;
        }
    }
}
