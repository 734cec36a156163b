using System;
using System.Collections.Generic;
using Prism.Mvvm;

namespace ElriZa.Robin.Model;

/// <summary>
/// Tree node for a folder or a document. Level sets the indent, and ParentNode drives the
/// parent-folder lookup.
/// </summary>
public class DocumentNodeModel : BindableBase
{
    public string NodeId { get; set; }

    public string Name { get; set; }

    public string Ext { get; set; }

    public int? DocTypeId { get; set; }

    public string StaffInitials { get; set; }

    public DateTime? CreateDate { get; set; }

    public string CreatedBy { get; set; }

    public DateTime? LastModified { get; set; }

    public string ParentId { get; set; }

    public string LatestVersionId { get; set; }
    
    public IList<DocumentNodeModel> DocumentNodes { get; set; }

    public int Level { get; set; }
        
    public DocumentNodeModel ParentNode { get; set; }

    /// <summary>
    /// A flag in the backed needed to update the expand collapase icon
    /// </summary>
    private bool _isNodeExpanded;

    /// <summary>
    /// Gets or sets a value indicating whether gets whether the node is expanded or collapsed
    /// </summary>
    public bool IsNodeExpanded
    {
        get { return _isNodeExpanded; }
        set
        {
            // The flag is stored first because the branch below reads it back through the getter.
            SetProperty(ref _isNodeExpanded, value);
            string imagePath = "";
            if (IsNodeExpanded)
            {
                imagePath = "../Resources/chevron-down@2x.png";
            }
            else
            {
                imagePath = "../Resources/chevron-right@2x.png";
            }
            ExpandCollapseIcon = imagePath;
        }
    }


    /// <summary>
    /// Starts at the collapsed icon to match the default IsNodeExpanded value of false.
    /// </summary>
    private string _expandCollapseIcon = "../Resources/chevron-right@2x.png";

    /// <summary>
    /// Used to display the icon aligned with the treeview expand collapse icon.
    /// </summary>
    public string ExpandCollapseIcon
    {
        get
        {
            return _expandCollapseIcon;
        }
        set
        {
            SetProperty(ref _expandCollapseIcon, value);
        }
    }


    /// <summary>
    /// Used to display the icon aligned with the treeview expand collapse icon. This is to display the backgorund of folder and file
    /// </summary>
    public bool IsFolder
    {
        // Any node without a DocTypeId counts as a folder.
        get { return !DocTypeId.HasValue; }
    }

    /// <summary>
    /// Used to set width of space before treeview icon to give the impresion of nested items
    /// </summary>
    public int NodeWidth
    {
        // 25 units per level, so Level 2 gives an indent of 50.
        get { return Level * 25; }
    }

    /// <summary>
    /// Used to format the createdate based upon the user's display settings
    /// </summary>
    public string CreateDateDisplay
    {
        get
        {
            if(!CreateDate.HasValue)
            {
                return string.Empty;
            }
            else
            {
                // Day, the current culture's abbreviated month name and a four-digit year. With no
                // CreateDate the result is empty.
                return CreateDate.Value.ToString("dd MMM yyyy");
            }
        }
    }

    /// <summary>
    /// Gets what icon should be display based upon the extension the model stores. More extensions will be added to this list as needed.
    /// </summary>
    public string ItemIconSource
    {
        get
        {
            string itemIconSource = string.Empty;
            // Folders always get the folder icon, whatever Ext holds.
            if (this.IsFolder)
            {
                itemIconSource = $"../Resources/Folders/folder-empty@2x.png";
            }
            else
            {
                if (string.IsNullOrEmpty(this.Ext))
                {
                    itemIconSource = $"../Resources/FileTypeIcons/doctype-default.png";
                }
                else
                {
                    // The cases have no leading dot, so an Ext of ".pdf" falls to the default
                    // icon. ToLower lets "PDF" match.
                    switch (this.Ext.ToLower())
                    {
                        case "doc":
                        case "docx":
                            itemIconSource = $"../Resources/FileTypeIcons/doctype-doc.png";
                            break;
                        case "tiff":
                        case "tif":
                        case "jpg":
                        case "gif":
                        case "png":
                            itemIconSource = $"../Resources/FileTypeIcons/doctype-image.png";
                            break;
                        case "mp3":
                        case "wav":
                        case "flac":
                        case "aac":
                            itemIconSource = $"../Resources/FileTypeIcons/doctype-audio.png";
                            break;
                        case "msg":
                        case "eml":
                            itemIconSource = $"../Resources/FileTypeIcons/doctype-email-default.png";
                            break;
                        case "oft":
                            itemIconSource = $"../Resources/FileTypeIcons/doctype-email-create.png";
                            break;
                        case "xls":
                        case "xlsx":
                            itemIconSource = $"../Resources/FileTypeIcons/doctype-excel.png";
                            break;
                        case "pdf":
                            itemIconSource = $"../Resources/FileTypeIcons/doctype-pdf.png";
                            break;
                        case "html":
                            itemIconSource = $"../Resources/FileTypeIcons/doctype-code.png";
                            break;
                        default:
                            itemIconSource = $"../Resources/FileTypeIcons/doctype-default.png";
                            break;
                    }
                }
            }

            return itemIconSource;
        }
    }

    /// <summary>
    /// A flag in the backed needed to update the node selected
    /// </summary>
    private bool _isNodeSelected;

    /// <summary>
    ///  Gets or sets  whether the node is selected
    /// </summary>
    public bool IsNodeSelected
    {
        get => _isNodeSelected;
        set
        {
            SetProperty(ref _isNodeSelected, value);
        }
    }

    public bool IsObvoLio { get; set; }

    public DocumentNodeModel()
    {
       
    }

    /// <summary>
    /// Walks up past non-folder ancestors to the nearest folder and returns null if there is none.
    /// The node itself is never returned, even when it is a folder.
    /// </summary>
    public DocumentNodeModel GetParentFolder()
    {
        var parentNode = this.ParentNode;
        while (parentNode != null && !parentNode.IsFolder)
        {
            parentNode = parentNode.ParentNode;
        }

        if (parentNode!=null && parentNode.IsFolder == true)
        {
            return parentNode;

        }
        else
        {
            return null;
        }


    }
}
