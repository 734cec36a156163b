// Stand-in for Prism.Wpf's RegisterDialogWindow extension: only the member the parts call.
using Prism.Ioc;

namespace Prism.Services.Dialogs
{
    public static class DialogWindowRegistryExtensions
    {
        /// <summary>Makes TWindow the window that hosts every dialog shown by the dialog service.</summary>
        public static IContainerRegistry RegisterDialogWindow<TWindow>(this IContainerRegistry registry) where TWindow : IDialogWindow
        {
            return registry.Register(typeof(IDialogWindow), typeof(TWindow));
        }
    }
}
