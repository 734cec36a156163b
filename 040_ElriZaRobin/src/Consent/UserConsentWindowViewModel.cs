/*
 * Exposes the consent window's title and icon from the shared context, converting the stored
 * bitmap to a WPF BitmapImage once, at construction.
 */
using ElriZa.Robin.Utility;
using Prism.Mvvm;
using System.Windows.Media.Imaging;

namespace ElriZa.Robin.Consent
{
    public class UserConsentWindowViewModel : BindableBase
    {
        private readonly IContext _context;
        public string Title { get; set; }
        public BitmapImage WindowIcon { get; set; }
        public string Url { get; set; }

        public UserConsentWindowViewModel(IContext context)
        {
            _context = context;
            Title = context.WindowTitle;
            WindowIcon = ImageUtil.ConvertToBitmapImage(context.WindowIcon);
        }
    }
}
