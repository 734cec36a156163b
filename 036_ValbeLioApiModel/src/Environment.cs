/*
 * Deployment environments; the last line's aliases share values, so Test and TEST both equal 2.
 */
namespace ValbeLio.Api.Model
{
    public enum Environment
    {
        LIVE,
        LIVEB,
        TEST,
        DEV,
        Production,
        PreviewProduction,
        Mock,
        Test = TEST, Live = LIVE, LiveB = LIVEB, Development = DEV
    }
}
