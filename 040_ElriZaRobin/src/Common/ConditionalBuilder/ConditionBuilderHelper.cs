/*
 * Builds and checks the condition lists of if-then statements. CreateDefaultIfThenStatement wraps
 * one blank expression from CreateDefaultExpression. IsExpressionsEmpty reports whether no left
 * operand has text. ValidateExpressions validates every operand and turns the first failure into a
 * localised ValidationException.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using ElriZa.Services.Logging;
using ElriZa.Robin.Common.Localisation;
using System;
using System.Linq;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using DataType = ElriZa.Content.Contracts.Models.DataType;

namespace ElriZa.Robin.Common.ConditionalBuilder
{
    public class ConditionBuilderHelper
    {
        static readonly ILogger _logger = LoggerFactory.Create("ConditionBuilderHelper");

        public static IfThenStatement CreateDefaultIfThenStatement()
        {
            var newExpressions = new List<BooleanExpression> { CreateDefaultExpression() };
            return new IfThenStatement()
            {
                Expressions = newExpressions,
                TrueValue = string.Empty
            };
        }
        public static BooleanExpression CreateDefaultExpression()
        {
            var defaultLeftOperand = new Operand(string.Empty);
            // The right operand also carries a data type, set here to the enum's default value,
            // while the left operand is built from the text alone.
            var defaultRightOperand = new Operand(string.Empty, default(DataType));
            return new BooleanExpression
            {
                LeftOperand = defaultLeftOperand,
                ComparisonOperator = ComparisonOperators.Equals,
                RightOperand = defaultRightOperand,
            };
        }
        public static bool IsExpressionsEmpty(List<IfThenStatement> statements, List<LeapFunctionParameter> parameters)
        {
            if(statements.Count == 0)
                return true;
            if (statements.All(s => s.Expressions.Count == 0))
                return true;
            // A statement with no expressions passes this check too, so the result is true
            // whenever no expression anywhere has a non-empty left operand. For example, one
            // statement with no expressions plus one statement whose only left operand is blank
            // still returns true.
            if (statements.All(s => s.Expressions.All(exp => string.IsNullOrEmpty(exp.LeftOperand.ToString(parameters)))))
                return true;
            return false;
        }

        public static void ValidateExpressions(List<IfThenStatement> statements)
        {
            // The message is fetched once, every failure reports this same text, and the original
            // exception reaches only the log.
            var errorMessage = LocalisationUtils.GetResource("messageBox_EmptyConditions_Error");

            for (var i = 0; i < statements.Count; i++)
            {
                var statement = statements[i];

                for (var j = 0; j < statement.Expressions.Count; j++)
                {
                    var expression = statement.Expressions[j];
                    try
                    {
                        // Left is checked before right, and the first throw ends the whole loop,
                        // so later expressions are not validated.
                        expression.LeftOperand.Validate();
                    }
                    catch(Exception exc)
                    {
                        _logger.Error(exc);
                        throw new ValidationException(errorMessage);
                    }
                    try
                    {
                        expression.RightOperand.Validate();
                    }
                    catch (Exception exc)
                    {
                        _logger.Error(exc);
                        throw new ValidationException(errorMessage);
                    }
                }
            }
        }
    }
}
