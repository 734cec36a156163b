/*
 * Plain data holder for the outcome of running a function: a success flag, result text, arguments,
 * function name and code.
 */
using System.Collections.Generic;

namespace ElriZa.Robin.Calculations.AddEdit
{
	public class CodeExecutionResult
	{
		public  bool    Success                 { get; set; }
		public  string  Result                  { get; set; }
		public  List<string>    Args                    { get; set; }
		public  string  FunctionName            { get; set; }
		public  string  FunctionCode            { get; set; }
	}
}
