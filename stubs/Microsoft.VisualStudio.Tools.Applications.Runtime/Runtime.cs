// Stand-in for the VSTO runtime (Microsoft.VisualStudio.Tools.Applications.Runtime): the add-in's start-up marker,
// the entry point a host calls to start and stop an add-in, and the data cache the generated code asks about.
using System;

namespace Microsoft.VisualStudio.Tools.Applications.Runtime
{
    [AttributeUsage(AttributeTargets.Class)]
    public sealed partial class StartupObjectAttribute : Attribute
    {
        public StartupObjectAttribute(int index) { Index = index; }
        public int Index { get; }
    }

    /// <summary>How a host starts an add-in (Initialize, InitializeDataBindings, FinishInitialization) and stops it (OnShutdown).</summary>
    public interface IEntryPoint
    {
        void Initialize(IServiceProvider hostContext);
        void InitializeDataBindings();
        void FinishInitialization();
        void OnShutdown();
    }

    /// <summary>The document's data cache; add-ins have none, so an add-in's DataHost is Nothing.</summary>
    public interface ICachedDataProvider
    {
        bool IsCacheInitialized { get; }
        void FillCachedData(object hostItem);
        bool IsCached(object hostItem, string memberName);
        bool NeedsFill(object hostItem, string memberName);
        void StartCaching(object hostItem, string memberName);
        void StopCaching(object hostItem, string memberName);
    }
}
