/*
 * Input bag for the parameter-editing window, which reads its WindowTitle from WindowInputBase and
 * hands the whole object to its view model's InitData.
 */
using Prism.Events;
using System.Collections.Generic;
using ElriZa.Robin.Common.Mapping;
using ElriZa.Robin.PrismCommon;

namespace ElriZa.Robin.InputParameter
{
	public class InputParameterInput : WindowInputBase, IContext
	{
		public string Mode { get; set; }
		public string Action { get; set; }
		public object Parameter { get; set; }
		public MappingInputContract MappingInputContract { get; set; }
		public List<string> OtherParameterNames { get; set; }
		public IEventAggregator EventAggregator { get; set; }
	}
}
