/*
 * Models a user-defined function whose JavaScript body is stored in Code and whose inputs are
 * typed parameters, each bound to a source through a LeapValue mapping. GetDependencies must run
 * before Evaluate, because Evaluate only proceeds once every mapped source in ContentValues
 * reports Resolved, and an empty Dependencies list counts as nothing outstanding. Evaluate then
 * wraps the decoded Code in a function named func, turns each parameter's resolved value into a
 * typed argument, runs it through the supplied IValueProvider, and stores the outcome in Value and
 * Resolved. Basic-mode functions are turned into a JavaScript body from IfThenStatement lists by
 * GenerateBasicModeCode. Copy duplicates a function with fresh parameter ids and points field
 * operands in its statements at those new ids.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;
using ElriZa.Content.Evaluator.Exceptions;
using System.Xml.Serialization;
using ElriZa.Content.Contracts.Models;
using ValbeLio.Api.Model;
using Newtonsoft.Json;
using System;
using ElriZa.JS.Contracts.Models;
using ElriZa.Utilities.Extensions;
using System.Xml.Linq;
using Newtonsoft.Json.Linq;

namespace ElriZa.Content.Models
{
    /// <summary>
    /// Serialized under the XML type name LEAPFunction; members marked XmlIgnore are rebuilt or
    /// defaulted after deserialization rather than read from XML.
    /// </summary>
    [XmlType(TypeName = "LEAPFunction")]
    public class LeapFunction : IValueSource, IJsPathSource, ITemplateDataSource, ILeapValueSource, IValueEquatable<LeapFunction>, ILeapEntity
    {
        [XmlElement]
        public string Id { get; set; }

        [XmlElement]
        public string Name { get; set; }

        [XmlElement]
        public string Description { get; set; }

        /// <summary>
        /// Joins the return type's description and Name with a single space; computed on each read
        /// and not serialized.
        /// </summary>
        [XmlIgnore]
        public string DisplayText 
        { 
            get 
            {
                return ReturnDataType.GetDescription() + " " + Name; 
            } 
        }

        [XmlElement]
        public string Code { get; set; }

        /// <summary>
        /// Defaults to Text, which is the only return type for which GenerateBasicModeCode emits a
        /// full if/else chain.
        /// </summary>
        [XmlElement]
        public DataType ReturnDataType { get; set; } = DataType.Text;

        [XmlArrayItem("LEAPFunctionParameter")]
        public List<LeapFunctionParameter> Parameters { get; set; } = new List<LeapFunctionParameter>();

        /// <summary>
        /// Holds the result of the last successful Evaluate; ValueEquals compares functions on this
        /// alone.
        /// </summary>
        [XmlElement]
        public string Value { get; set; }

        /// <summary>
        /// Set to true by Evaluate after a result is stored; other functions that depend on this
        /// one read it through ValueSources in HasUnresolvedDependencies.
        /// </summary>
        [XmlElement]
        public bool Resolved { get; set; }

        /// <summary>
        /// Returned by the final else branch when this value is passed to GenerateBasicModeCode for
        /// a Text function.
        /// </summary>
        [XmlElement]
        public string FalseValue { get; set; }

        [XmlElement]
        public bool IsHidden { get; set; }

        /// <summary>
        /// Passed to LeapValue.Resolve together with Name for every parameter.
        /// </summary>
        [XmlIgnore]
        public string TypeName { get; set; } = "Function";

        /// <summary>
        /// Mapping keys of the parameters this function waits on; not serialized, so it is an empty
        /// list after deserialization until GetDependencies rebuilds it.
        /// </summary>
        [XmlIgnore]
        public IList<string> Dependencies { get; set; } = new List<string>();

        [XmlElement]
        public LeapFunctionModes Mode { get; set; } = LeapFunctionModes.Advance;

        [XmlArrayItem("IfThenStatement")]
        public List<IfThenStatement> IfThenStatements { get; set; } = new List<IfThenStatement>();

        #region Public Methods

        /// <summary>
        /// Returns false without running anything while a dependency is unresolved, so the caller
        /// can retry after other sources resolve, and true once Value is stored. A dependency id
        /// missing from ValueSources throws ApplicationException from outside the try block, so it
        /// is not wrapped.
        /// </summary>
        public bool Evaluate(ContentValues values, IValueProvider ScriptRunner, SelriTixter.ISelriTixter fieldFormatter, IContext context, string token, string totp,string currencySymbol, bool isNew = false)
        {
            // Check if the function has actually been resolved
            if (!HasUnresolvedDependencies(values.ValueSources))
            {
                // Declared outside the try so the general catch can report the parameter values;
                // paramObjs stays null when failure happens before GetParamValues returns, and the
                // message then shows null.
                string function = string.Empty;
                IList<object> paramObjs = null;
                try
                {
                    // First get the contend for the function given its code and  list
                    // of parameters.
                    function = BuildJavaScriptFunction();

                    // Second resolve the list of parameter values to pass to the function.
                    paramObjs = GetParamValues(values, fieldFormatter, currencySymbol);
                    // Blocks on the asynchronous call with Result, so a failure inside the script
                    // run arrives as an AggregateException and is handled by the first catch.
                    Value = ScriptRunner.ExecuteAsync(context, token, totp, function, paramObjs.ToArray(), ReturnDataType).Result;
                    Resolved = true;

                    return true;
                }
                catch (AggregateException ae)
                {
                    // Flattens nested aggregates and keeps only the first line of the inner
                    // message, e.g. "x is not defined\n    at func" becomes "x is not defined"; a
                    // message that starts with a newline (pos 0) or has none is kept whole.
                    AggregateException ex = ae.Flatten();
                    var pos = ex.InnerException.Message.IndexOf("\n");
                    string message;
                    if (pos > 0)
                        message = ex.InnerException.Message.Substring(0, pos);
                    else
                        message = ex.InnerException.Message;
                    throw new FunctionExecutionException("Error executing function '" + Name + "'.\n\n" + message);
                }
                catch (Exception ex)
                {
                    // Any other failure, such as malformed table XML or a decoding error, is
                    // rethrown with the full exception text plus the JSON of the argument list.
                    throw new System.ApplicationException("Error Evaluating Function - Error: " + ex.ToString() + ", Parameters:" + Newtonsoft.Json.JsonConvert.SerializeObject( paramObjs ));
                }
            }
            return false;
        }

        /// <summary>
        /// An empty statement list yields an empty string. For Text the statements become an
        /// if/else chain; for any other return type only the first statement's conditions are used,
        /// as "return &lt;condition&gt;;", and falseValue and later statements are ignored.
        /// </summary>
        public string GenerateBasicModeCode(List<IfThenStatement> statements, DataType returnType, string falseValue, List<LeapFunctionParameter> ParameterList)
        {
            string functionCode = string.Empty;

            if (statements.Count > 0)
            {
                if (returnType == DataType.Text)
                {
                    functionCode = ParseIfThenElseStatements(statements, falseValue, ParameterList);
                }
                else
                {
                    string ifCondition = ParseExpressions(statements[0].Expressions, ParameterList);

                    functionCode = "return " + ifCondition + ";";
                }
            }

            return functionCode;
        }

        /// <summary>
        /// Each statement becomes "if(cond)" followed by a return of its TrueValue in backticks,
        /// later ones prefixed with else, and after the last one an else returning falseValue; two
        /// statements give if(c1) return `A`; else if(c2) return `B`; else return `F`;. The
        /// backticks make the values JavaScript template literals, so ${...} inside them is
        /// evaluated by the script.
        /// </summary>
        public string ParseIfThenElseStatements(List<IfThenStatement> statements, string falseValue, List<LeapFunctionParameter> ParameterList)
        {
            StringBuilder functionCodeBuilder = new StringBuilder();
            for (int index = 0; index < statements.Count; index++)
            {
                IfThenStatement statement = statements[index];
                if (index > 0)
                {
                    functionCodeBuilder.Append("else ");
                }

                functionCodeBuilder.Append("if(");
                functionCodeBuilder.Append(ParseExpressions(statement.Expressions, ParameterList));
                functionCodeBuilder.AppendLine(")");
                functionCodeBuilder.Append("    return `");
                functionCodeBuilder.Append(statement.TrueValue);
                functionCodeBuilder.AppendLine("`;");

                if (index == statements.Count - 1)
                {
                    functionCodeBuilder.AppendLine("else");
                    functionCodeBuilder.Append("    return `");
                    functionCodeBuilder.Append(falseValue);
                    functionCodeBuilder.AppendLine("`;");
                }
            }

            return functionCodeBuilder.ToString();
        }

        /// <summary>
        /// Joins the conditions in order, placing each later condition's own LogicalOperator
        /// description before it, so the first condition's operator is never written; three
        /// conditions give "e1 op2 e2 op3 e3". Each condition is asked to add parentheses only when
        /// there is more than one.
        /// </summary>
        public string ParseExpressions(List<BooleanExpression> conditions, List<LeapFunctionParameter> ParameterList)
        {
            StringBuilder expressionBuilder = new StringBuilder();
            bool useParenthesesInExpression = conditions.Count > 1;
            for(int index = 0;index < conditions.Count;index++)
            {
                BooleanExpression expression = conditions[index];
                if (index > 0)
                {
                    expressionBuilder.Append(" " + expression.LogicalOperator.GetDescription() + " ");
                }

                expressionBuilder.Append(expression.ToString(useParenthesesInExpression, ParameterList));
            }

            return expressionBuilder.ToString();
        }

        /// <summary>
        /// Returns true at the first dependency whose source is not Resolved, false when all are
        /// resolved or the list is empty, and throws ApplicationException for an id absent from
        /// ValueSources.
        /// </summary>
        public bool HasUnresolvedDependencies(Dictionary<string, IValueSource> ValueSources)
        {
            foreach (string depParamId in Dependencies)
            {
                if (ValueSources.ContainsKey(depParamId))
                {
                    IValueSource valueSource = ValueSources[depParamId];
                    if (valueSource.Resolved == false)
                        return true;
                }
                else
                    throw new System.ApplicationException("Dependency " + depParamId + " not found in  ValueSources.");
            }
            return false;
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Parameter names become the positional argument list in Parameters order, so
        /// GetParamValues must produce values in the same order; parameters a and b give "function
        /// func( a ,b){", the output of Code.Base64Decode() on its own line, then "}".
        /// </summary>
        private string BuildJavaScriptFunction()
        {
            StringBuilder funcBuilder = new StringBuilder();
            // function <name>( list of comma separated param names)
            funcBuilder.Append("function func( ");
            // Write all the parameter names
            int i = 0;
            foreach (LeapFunctionParameter param in Parameters)
            {
                if (i > 0) funcBuilder.Append(" ,");
                funcBuilder.Append(param.Name);
                i++;
            }
            funcBuilder.Append(")");
            funcBuilder.AppendLine("{");

            funcBuilder.AppendLine(Code.Base64Decode());

            funcBuilder.AppendLine("}");

            return funcBuilder.ToString();
        }

        /// <summary>
        /// Resolves every parameter's DefaultValue in place, fills empty values with a per-type
        /// default, then converts the text into a typed argument for the script runner; the list
        /// order matches Parameters and therefore the names in BuildJavaScriptFunction.
        /// </summary>
        private IList<object> GetParamValues(ContentValues values, SelriTixter.ISelriTixter fieldFormatter, string currencySymbol)
        {
            List<object> paramList = new List<object>();

            foreach (LeapFunctionParameter param in Parameters)
            {
                // Resolve the parameters
                param.DefaultValue.Resolve(Name, TypeName, values, fieldFormatter, currencySymbol);

                // If the default value for the parameter doesn't have a value give it a value
                if (string.IsNullOrEmpty(param.DefaultValue.Value))
                {
                    // Empty values become "0" for Number, "false" for Boolean, an empty string for
                    // Text and "[]" for Table; other data types keep their null or empty value.
                    if (param.DataType == DataType.Number)
                    {
                        param.DefaultValue.Value = "0";
                    }
                    else if (param.DataType == DataType.Boolean)     // If its a boolean set its value to false
                    {
                        param.DefaultValue.Value = "false";
                    }
                    else if(param.DataType == DataType.Text)  // just leave it to empty string for now as it is of type string
                    {
                        param.DefaultValue.Value = string.Empty;
                    }
                    else if(param.DataType == DataType.Table)
                    {
                        param.DefaultValue.Value = "[]"; // empty json array
                    }
                }
                // Append it to the param list.

                // If its a boolean then we don't need the ' and just put true or false
                if (param.DataType == DataType.Boolean)
                {
                    // Only the exact, case-sensitive text "true" becomes true; "True", "1" or
                    // anything else passes false.
                    if (param.DefaultValue.Value == "true")
                        paramList.Add(true);
                    else
                        paramList.Add(false);
                }
                else if (param.DataType == DataType.Number)
                {
                    // if its a number then we don't need the '
                    double dValue;
                    // Parsing follows the current culture; "12.5" passes the double 12.5 while
                    // unparsable text such as "abc" is passed on as the original string.
                    if(double.TryParse(param.DefaultValue.Value, out dValue))
                         paramList.Add(dValue);
                    else
                        paramList.Add(param.DefaultValue.Value);
                }
                else if (param.DataType == DataType.Table)
                {
                    JArray tableData;
                    // Non-empty template-data tables are expected as XML and are converted to JSON.
                    // All other values must hold a JSON array, and anything unparsable becomes an
                    // empty array.
                    if (param.DefaultValue.MappingType == MappingType.TemplateData && param.DefaultValue.Value != "[]")
                    {
                        // Note: this check is a fallback incase the mapping is to table template data
                        tableData = ConvertTableValueXmlToJson(param.DefaultValue.Value);
                    }
                    else
                    {
                        // A value that TryParseJson cannot read as an array, including plain text,
                        // is replaced by an empty JArray instead of failing.
                        if (!param.DefaultValue.Value.TryParseJson(out tableData))
                        {
                            tableData = new JArray();
                        }
                    }
                    paramList.Add(tableData);
                }
                else
                {
                    paramList.Add(param.DefaultValue.Value);
                }
            }
            
            return paramList;
        }

        /// <summary>
        /// Treats each child element of the root as a row and each of its attributes as a column,
        /// keeping values as strings; rows without attributes and nested child elements are
        /// dropped. For &lt;t&gt;&lt;r a="1" b="x"/&gt;&lt;r/&gt;&lt;/t&gt; the result is
        /// [{"a":"1","b":"x"}]. Malformed XML throws from XElement.Parse.
        /// </summary>
        private JArray ConvertTableValueXmlToJson(string xml)
        {
            // handle table data
            XElement tableData = XElement.Parse(xml, LoadOptions.PreserveWhitespace);
            JArray arr = new JArray();
            // start with row elements
            foreach (var row in tableData.Elements())
            {
                var rowCellData = row.Attributes();
                if (rowCellData.Count() > 0) // rows with no cells we can just skip
                {
                    JObject o = new JObject();
                    foreach (var rowCellDatum in rowCellData)
                    {
                        o.Add(rowCellDatum.Name.ToString(), rowCellDatum.Value);
                    }
                    arr.Add(o);
                }
            }
            return arr;
        }

        private string BuildJavaScriptFunctionCall(ContentValues values, SelriTixter.ISelriTixter fieldFormatter,string currencySymbol)
        {
            StringBuilder funcBuilder = new StringBuilder();
            // Add the function call
            funcBuilder.Append("func( ");
            // Now build the function call using the parameter values
            int i = 0;
            foreach (LeapFunctionParameter param in Parameters)
            {
                // Add the comma seperator
                if (i > 0) funcBuilder.Append(" ,");

                param.DefaultValue.Resolve(Name, TypeName, values, fieldFormatter, currencySymbol);
                // If the default value for the parameter doesn't have a value give it a value
                if (string.IsNullOrEmpty(param.DefaultValue.Value))
                {
                    if (param.DataType == DataType.Number)
                    {
                        param.DefaultValue.Value = "0";
                    }
                    else if (param.DataType == DataType.Boolean)     // If its a boolean set its value to false
                    {
                        param.DefaultValue.Value = "false";
                    }
                    else if (param.DataType == DataType.Text)  // just leave it to empty string for now as it is of type string
                    {
                        param.DefaultValue.Value = string.Empty;
                    }
                    else if(param.DataType == DataType.Table)
                    {
                        param.DefaultValue.Value = "[]"; // empty json array
                    }
                }
                // Append it to the param list.
                if (param.DataType == DataType.Text)  // Don't escape numbers
                {
                    funcBuilder.Append("'" + EscapeSpecialCharacter(param.DefaultValue.Value) + "'");
                }
                else
                {
                    funcBuilder.Append(param.DefaultValue.Value);
                }
                i++;
            }
            funcBuilder.Append(");");
            return funcBuilder.ToString();
        }
        private string EscapeSpecialCharacter(string value)
        {
            if (string.IsNullOrEmpty(value))
                return string.Empty;

            return value.Replace("'", "\\'").Replace("\r", "\\r").Replace("\n", "\\n");
        }
        #endregion

        /// <summary>
        /// Rebuilds Dependencies from the parameters' Mapping keys, excluding Information mappings
        /// always and TemplateData mappings unless includeTemplateData is true; two parameters with
        /// the same mapping add the key twice.
        /// </summary>
        public void GetDependencies(bool includeTemplateData = false)
        {
            Dependencies.Clear();
            foreach (LeapFunctionParameter param in Parameters)
            {
                // Only add to dependencies if mapping type is not an ifnormation, template types
                // are only available after dependencies are resolved
                if (  param.DefaultValue.MappingType != MappingType.Information &&
                    (includeTemplateData || param.DefaultValue.MappingType != MappingType.TemplateData))
                {
                    Dependencies.Add(param.DefaultValue.Mapping);
                }
            }
        }

        /// <summary>
        /// Collects the Information mappings that GetDependencies leaves out, skipping parameters
        /// without a DefaultValue or Mapping.
        /// </summary>
        public IList<string> GetJsPaths()
        {
            var jsPaths = new List<string>();
            foreach (var parameter in Parameters)
            {
                if (parameter.DefaultValue == null)
                    continue;

                if (parameter.DefaultValue.MappingType == MappingType.Information)
                {
                    if (parameter.DefaultValue.Mapping != null)
                        jsPaths.Add(parameter.DefaultValue.Mapping);
                }
            }
            return jsPaths;
        }

        /// <summary>
        /// Collects TemplateData mappings, skipping parameters without a DefaultValue or Mapping.
        /// </summary>
        public IList<string> GetPaths()
        {
            var paths = new List<string>();
            foreach (var parameter in Parameters)
            {
                if (parameter.DefaultValue == null)
                    continue;

                if (parameter.DefaultValue.MappingType == MappingType.TemplateData)
                {
                    if (parameter.DefaultValue.Mapping != null)
                        paths.Add(parameter.DefaultValue.Mapping);
                }
            }
            return paths;
        }

        /// <summary>
        /// The function keeps its Id unless generateNewId is set, but every parameter always gets a
        /// new Guid id and a copied DefaultValue. Parameter ids must be unique, since adding a
        /// repeated id to the map throws ArgumentException.
        /// </summary>
        public LeapFunction Copy(bool generateNewId)
        {
            LeapFunction copyFunction = new LeapFunction
            {
                Id = generateNewId ? Guid.NewGuid().ToString() : Id,
                Name = Name,
                Code = Code,
                Description = Description,
                ReturnDataType = ReturnDataType,
                Value = Value,
                Parameters = new List<LeapFunctionParameter>()                
            };

            Dictionary<string, string> oldToNewParamIdDict = new Dictionary<string, string>();
            foreach(LeapFunctionParameter parameter in Parameters)
            {
                LeapFunctionParameter copyParameter = new LeapFunctionParameter
                {
                    Id = Guid.NewGuid().ToString(),
                    Name = parameter.Name,
                    DataType = parameter.DataType,
                    DefaultValue = parameter.DefaultValue.Copy()
                };
                copyFunction.Parameters.Add(copyParameter);
                oldToNewParamIdDict.Add(parameter.Id, copyParameter.Id);
            }

            copyFunction.FalseValue = FalseValue;
            // Statements are copied first and only then remapped, because the old-to-new id map is
            // complete only after the parameter loop.
            copyFunction.IfThenStatements = IfThenStatements.ConvertAll(statement => new IfThenStatement(statement));
            copyFunction.Mode = this.Mode;
            UpdateExpressionParamIds(copyFunction.IfThenStatements, oldToNewParamIdDict);

            return copyFunction;
        }

        /// <summary>
        /// Only operands of type Field carry parameter ids, so other operands are left alone; a
        /// null statement list does nothing.
        /// </summary>
        private void UpdateExpressionParamIds(List<IfThenStatement> statements, Dictionary<string, string> oldToNewParamIdDict)
        {
            if (statements != null)
            {
                foreach(IfThenStatement statement in statements)
                {
                    foreach(BooleanExpression expression in statement.Expressions)
                    {
                        if(expression.LeftOperand.Type == OperandTypes.Field)
                        {
                            UpdateOperandParamId(expression.LeftOperand, oldToNewParamIdDict);
                        }
                        if(expression.RightOperand.Type == OperandTypes.Field)
                        {
                            UpdateOperandParamId(expression.RightOperand, oldToNewParamIdDict);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Ids not present in the map, such as a reference to a parameter this function doesn't
        /// own, are left unchanged.
        /// </summary>
        private void UpdateOperandParamId(Operand operand, Dictionary<string, string> oldToNewParamIdDict)
        {
            if(oldToNewParamIdDict.ContainsKey(operand.ParameterId))
            {
                operand.ParameterId = oldToNewParamIdDict[operand.ParameterId];
            }
        }

        /// <summary>
        /// Returns the parameters' own DefaultValue objects in parameter order, so changes made
        /// through the list affect this function.
        /// </summary>
        public IList<LeapValue> GetLeapValues()
        {
            List<LeapValue> leapValues = new List<LeapValue>();
            foreach(LeapFunctionParameter parameter in Parameters)
            {
                leapValues.Add(parameter.DefaultValue);
            }
            return leapValues;
        }

        /// <summary>
        /// Ordinal string comparison of Value only; name, code and parameters are not compared.
        /// </summary>
        public bool ValueEquals(LeapFunction other)
        {
            return Value == other.Value;
        }
    }

    [XmlType(TypeName = "LEAPFunctionParameter")]
    public class LeapFunctionParameter : IEquatable<LeapFunctionParameter>, ICloneable
    {
        public string Id { get; set; }

        public string Name { get; set; }

        public DataType DataType { get; set; }

        public LeapValue DefaultValue { get; set; }

        [XmlIgnore]
        public string DisplayText => DataType.GetDescription() + " " + Name;

        /// <summary>
        /// Starts from a shallow member-wise copy, keeping the same Id, then replaces the
        /// DefaultValue reference with the result of DefaultValue.Clone().
        /// </summary>
        public object Clone()
        {
            var cloned = (LeapFunctionParameter)this.MemberwiseClone();
            cloned.DefaultValue = (LeapValue)this.DefaultValue.Clone();
            return cloned;
        }

        /// <summary>
        /// Compares DataType, DefaultValue and Name but not Id, so a parameter and its copy from
        /// LeapFunction.Copy, which has a new id, can still be equal.
        /// </summary>
        public bool Equals(LeapFunctionParameter other)
        {
            // If parameter is null, return false
            if (other == null)
                return false;

            return other.DataType == DataType
                && other.DefaultValue.Equals(DefaultValue)
                && other.Name == Name;
        }
    }
}
