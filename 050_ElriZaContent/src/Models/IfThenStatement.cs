/*
 * Holds a list of boolean expressions and the value to use when they hold, with a copy constructor
 * for duplicating a statement.
 */
using System.Collections.Generic;

namespace ElriZa.Content.Models
{
    public class IfThenStatement
    {
        public List<BooleanExpression> Expressions { get; set; } = new List<BooleanExpression>();
        public string TrueValue { get; set; }

        public IfThenStatement()
        {
        }

        public IfThenStatement(IfThenStatement ifThenStatement)
        {
            // Each expression goes through BooleanExpression's copy constructor, so the new list
            // is a separate list from the source's.
            Expressions = ifThenStatement.Expressions.ConvertAll((expression) => new BooleanExpression(expression));
            TrueValue = ifThenStatement.TrueValue;
        }
    }
}
