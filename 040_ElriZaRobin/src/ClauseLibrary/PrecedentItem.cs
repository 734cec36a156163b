/*
 * View model for one entry in the precedent library list. Its plain properties raise no change
 * notifications. IconPath and PreviewIconPath build pack URIs into the assembly's Resources
 * folder, and the icon is chosen from Type, IsShortcut and Class.
 */
using ElriZa.Robin.ClauseLibrary.Interfaces;
using ReactiveUI;

namespace ElriZa.Robin.ClauseLibrary
{
    public class PrecedentItem : ReactiveObject
    {
        #region PROPS
        /// <summary>
        /// WPF pack URI to the Resources folder of the ElriZa.Robin assembly.
        /// </summary>
        const string resourcesPath = "pack://application:,,,/ElriZa.Robin;component/Resources";

        public string Id { get; set; }

        public string Name { get; set; }

        public string Code { get; set; }

        public string Type { get; set; }

        public string MatterTypeId { get; set; }

        public string Class { get; set; }

        public bool IsCustomOrFirmPrecedent { get; set; }

        public bool IsShortcut { get; set; }

        public string LatestDocVersion { get; set; }
        public string PrecedentType { get; set; }

        /// <summary>
        /// The path is worked out again on every read, so changing Type, Class or IsShortcut sends
        /// no notification for it.
        /// </summary>
        public string IconPath
        {
            get
            {
                return GetIcon();
            }
        }

        public string GetIcon()
        {
            // Type is checked before Class, so an item with Type "Folder" and Class "Clause" still
            // gets a folder icon. Any other Type and Class, null included, falls through to the
            // generic document icon.
            if (Type == "Folder" || Type == "MatterType")
            {
                if (!IsShortcut)
                {
                    // Non-shortcut folders get the plain folder icon; shortcuts get the "-sc"
                    // variant below.
                    return resourcesPath + "/Folders/folder-empty@2x.png";
                }

                return resourcesPath + "/Folders/folder-empty-sc.png";
            }
            else if (Class == "Clause")
            {
                return resourcesPath + "/FileTypeIcons/doctype-clause-precedent.png";

            }
            return resourcesPath + "/FileTypeIcons/doctype-doc.png";
        }

        public string PreviewIconPath
        {
            get
            {
                return resourcesPath + "/preview3.png";
            }
        }

        #endregion
    }
}
