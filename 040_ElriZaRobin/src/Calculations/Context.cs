using Prism.Events;

namespace ElriZa.Robin.Calculations
{

	/// <summary>
	/// Settings shared by the calculations views for one document, held through IContext.
	/// </summary>
	public class Context : IContext
	{
		public int NextCalculationIndex { get; set; }
		public bool ContentDevelopmentEnabled { get; set; }
		public IEventAggregator EventAggregator { get; set; }
	}
}
