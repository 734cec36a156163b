/*
 * Result of the parameter-editing window, holding the edited parameter.
 */
namespace ElriZa.Robin.InputParameter
{
    public class InputParameterOutput
    {
        public object EditedParameter { get; set; }
    }
}
