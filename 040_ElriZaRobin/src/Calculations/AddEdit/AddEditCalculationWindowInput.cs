/*
 * Holds what the calculation dialog receives. Action is "add" or "edit" here, and Tree and
 * NextIndex are filled only for add.
 */
using ElriZa.Robin.Common.FunctionsList;
using System.Collections.ObjectModel;

namespace ElriZa.Robin.Calculations.AddEdit
{
	public class AddEditCalculationWindowInput
	{
		public LeapFunctionModel CurrentItem { get; set; }
		public int NextIndex { get; set; }
		public ObservableCollection<LeapFunctionModel> Tree { get; set; }
		public string Action { get; set; }
        public bool ContentDevelopmentEnabled { get; set; }
        public IContext CurrentDocumentContext { get; set; }
	}
}
