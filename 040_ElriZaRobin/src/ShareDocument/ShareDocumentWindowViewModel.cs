/*
 * View model for the share-document window exposing a localised title. The constructor looks up
 * the title resource once, and SetProperty raises change notification only when the value differs.
 */
using ElriZa.Robin.Common.Localisation;
using Prism.Mvvm;

namespace ElriZa.Robin.ShareDocument
{
    public class ShareDocumentWindowViewModel : BindableBase
    {
        private string _titleResource;
        public ShareDocumentWindowViewModel() 
        {
            SetLocalisationResources();
        }
        public string TitleResource
        {
            get => _titleResource;
            set
            {
                SetProperty(ref _titleResource, value);
            }
        }
        private void SetLocalisationResources()
        {
            TitleResource = LocalisationUtils.GetResource("shareDocumentWindow_Title");
        }
    }
}
