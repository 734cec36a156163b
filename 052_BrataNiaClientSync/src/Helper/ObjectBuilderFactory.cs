/*
 * Hands out object builders through one static factory instance; each GetBuilder call returns a
 * new NInjectObjectBuilder, yet all of them resolve from one shared kernel.
 */
namespace BrataNia.Client.Sync.Helper
{
    public class ObjectBuilderFactory : IObjectBuilderFactory
    {
        // Singleton
        private static readonly IObjectBuilderFactory factory = new ObjectBuilderFactory();
        private ObjectBuilderFactory(){}

        // Return builder factory.
        public static IObjectBuilderFactory Instance()
        {
            return factory;
        }

        // Return object builder.
        public IObjectBuilder GetBuilder()
        {
            return new NInjectObjectBuilder();
        }
    }
}
