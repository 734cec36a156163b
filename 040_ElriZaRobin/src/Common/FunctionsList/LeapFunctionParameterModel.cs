/*
 * Bindable wrapper for one function parameter that copies its name into DisplayText and its data
 * type into DataType. Only DisplayText raises change notifications.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using Prism.Mvvm;

namespace ElriZa.Robin.Common.FunctionsList
{
    public class LeapFunctionParameterModel : BindableBase
    {
        private string _DisplayText;
        public string DisplayText
        {
            get => _DisplayText;
            set => SetProperty(ref _DisplayText, value);
        }
        public DataType DataType { get; set; }

        public LeapFunctionParameterModel(LeapFunctionParameter param)
        {
            DisplayText = param.Name;
            DataType = param.DataType;
        }
    }
}
