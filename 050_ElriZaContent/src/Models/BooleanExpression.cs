/*
 * Holds one comparison, a left operand, a comparison operator and a right operand, plus a logical
 * operator for linking it to another expression, all serialized as XML elements. Both non-default
 * constructors build new Operand objects from the ones given.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ElriZa.Content.Models
{
    public class BooleanExpression
    {
        [XmlElement]
        public Operand LeftOperand { get; set; }

        [XmlElement]
        public ComparisonOperators ComparisonOperator { get; set; }

        [XmlElement]
        public Operand RightOperand { get; set; }

        [XmlElement]
        public LogicalOperators LogicalOperator { get; set; }

        public BooleanExpression() { }

        /// <summary>
        /// Copies by building fresh Operand instances from the source's operands, so the copy and
        /// the source never share Operand objects; the enum operators are copied as values.
        /// </summary>
        public BooleanExpression(BooleanExpression booleanExpression)
        {
            LeftOperand = new Operand(booleanExpression.LeftOperand);
            ComparisonOperator = booleanExpression.ComparisonOperator;
            RightOperand = new Operand(booleanExpression.RightOperand);
            LogicalOperator = booleanExpression.LogicalOperator;
        }

        public BooleanExpression(Operand leftOperand, ComparisonOperators comparisonOperator, Operand rightOperand, LogicalOperators logicalOperator)
        {
            LeftOperand =  new Operand(leftOperand);
            ComparisonOperator = comparisonOperator;
            RightOperand = new Operand(rightOperand);
            LogicalOperator = logicalOperator;
        }

        /// <summary>
        /// Renders "left op right", with the operator's description as op, optionally wrapped as
        /// "(left op right)". LogicalOperator is not written, so the caller joins expressions.
        /// </summary>
        public String ToString(bool includeParenthesis, List<LeapFunctionParameter> parameters)
        {
            String str = LeftOperand.ToString(parameters) + " " + ComparisonOperator.GetDescription() + " " + RightOperand.ToString(parameters);

            if (includeParenthesis)
            {
                str = "(" + str + ")";
            }

            return str;
        }

    }
}
