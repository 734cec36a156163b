/*
 * Bindable wrapper around a LeapFunction for display in the function tree. The constructor copies
 * the name into DisplayText, along with the description and return type, and keeps the source
 * function. It also builds one parameter model per source parameter, in the source's order. Every
 * property except SourceLeapFunction raises change notifications through SetProperty, so bound
 * views update when values are reassigned.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using Prism.Mvvm;
using System.Collections.ObjectModel;
using System.Linq;

namespace ElriZa.Robin.Common.FunctionsList
{
    public class LeapFunctionModel : BindableBase
    {
        private string _DisplayText;
        /// <summary>
        /// The text that is displayed in the list 
        /// </summary>
        public string DisplayText
        {
            get => _DisplayText;
            set => SetProperty(ref _DisplayText, value);
        }

        /// <summary>
        /// The data type returned by the function
        /// </summary>
        private DataType _returnDataType;
        public DataType ReturnDataType
        {
            get => _returnDataType;
            set => SetProperty(ref _returnDataType, value);
        }

        private string _description;
        /// <summary>
        /// Description returned by the function
        /// </summary>
        public string Description
        {
            get => _description;
            set => SetProperty(ref _description, value);
        }

        public LeapFunction SourceLeapFunction { get; set; }

        private ObservableCollection<LeapFunctionParameterModel> _parameters;
        public ObservableCollection<LeapFunctionParameterModel> Parameters
        {
            get => _parameters;
            set => SetProperty(ref _parameters, value);
        }

        /// <summary>
        /// Enumerates leapFunction.Parameters once, so the Parameters collection is a snapshot of
        /// the parameters at construction time.
        /// </summary>
        public LeapFunctionModel(LeapFunction leapFunction)
        {
            this.DisplayText = leapFunction.Name;
            this.Description = leapFunction.Description;
            this.SourceLeapFunction = leapFunction;
            // The parameter models become the child rows that the drag-and-drop code maps back to
            // this function.
            this.Parameters = new ObservableCollection<LeapFunctionParameterModel>(leapFunction.Parameters.Select(a=> new LeapFunctionParameterModel(a)));
            this.ReturnDataType = leapFunction.ReturnDataType;
        }
    }
}
