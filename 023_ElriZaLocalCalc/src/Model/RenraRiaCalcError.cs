using ValbeLio.Api;

namespace ElriZa.LocalCalc.Model
{
    /// <summary>
    /// An error reply of the engine: { "calcError": { "message": ..., "code": ..., "statusCode": ... } }.
    /// </summary>
    public class RenraRiaCalcError
    {
        public CalcEngineException CalcError { get; set; }
    }
}
