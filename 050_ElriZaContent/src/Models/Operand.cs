/*
 * Represents one side of an expression: either a literal, which is a text value with a data type,
 * or a field, which refers to a function parameter by id. It is serialised through DataContract
 * under camel-case member names. Validate checks only that a field carries an id.
 * ToString(parameters) turns the operand into expression text, quoting literals by type and
 * replacing a parameter id with that parameter's name.
 */
using ElriZa.Content.Contracts.Models;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ElriZa.Content.Models
{
    [DataContract]
    public class Operand
    {
        public Operand()
        {
        }

        /// <summary>
        /// Copies all four members, whatever kind of operand the source is.
        /// </summary>
        public Operand(Operand operand)
        {
            Type = operand.Type;
            ParameterId = operand.ParameterId;
            LiteralValue = operand.LiteralValue;
            LiteralDataType = operand.LiteralDataType;
        }

        public Operand(string literalValue, DataType literalDataType)
        {
            Type = OperandTypes.Literal;
            LiteralValue = literalValue;
            LiteralDataType = literalDataType;
        }

        /// <summary>
        /// A single string argument builds a field operand, and the literal value and data type
        /// keep their defaults.
        /// </summary>
        public Operand(string parameterId)
        {
            Type = OperandTypes.Field;
            ParameterId = parameterId;
        }

        [DataMember(Name = "type")]
        public OperandTypes Type { get; set; }

        [DataMember(Name = "parameterId")]
        public string ParameterId { get; set; }

        [DataMember(Name = "literalValue")]
        public string LiteralValue { get; set; }

        [DataMember(Name = "literalDataType")]
        public DataType LiteralDataType { get; set; }

        /// <summary>
        /// Literal operands are not checked.
        /// </summary>
        public void Validate()
        {
            if (Type == OperandTypes.Field && string.IsNullOrEmpty(ParameterId))
            {
                throw new System.ApplicationException("Field is required");
            }
        }

        /// <summary>
        /// A field whose id is not in parameters throws, and an operand without an id gives an
        /// empty string.
        /// </summary>
        public string ToString(List<LeapFunctionParameter> parameters)
        {
            if (Type == OperandTypes.Literal)
            {
                return GetLiteralValue();
            }

            if (!string.IsNullOrEmpty(ParameterId))
            {
                var foundParameter = parameters.Find(a => a.Id == ParameterId);

                if (foundParameter == null)
                {
                    throw new System.ApplicationException("Cannot find parameter with ID = " + ParameterId);
                }

                return foundParameter.Name;
            } 

            return string.Empty;
        }

        /// <summary>
        /// For example, a String literal abc gives "abc" with its quotes, a number 5 gives 5, and a
        /// blank non-string value gives two quote marks.
        /// </summary>
        public string GetLiteralValue()
        {
            if (LiteralDataType == DataType.String)
            {
                return "\"" + LiteralValue + "\"";
            }
            else if (string.IsNullOrWhiteSpace(LiteralValue))
            {
                return "\"\"";
            }

            return LiteralValue;
        }
    }
}
