/*
 * Result type for document calculation evaluation; it adds no fields to the base result.
 */
namespace ValbeLio.Api.Model
{
    public class DocumentCalculationResult<T> : BaseResult<T>
    {
    }
}
