namespace ValbeLio.Api.Model
{
    /// <summary>
    /// Marks a JSON body sent to the calculation engine.
    /// </summary>
    public interface ICalcRequestBody
    {
    }
}
