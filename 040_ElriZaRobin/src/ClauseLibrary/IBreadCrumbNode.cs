/*
 * A breadcrumb entry for the clause library. Each node links to its parent node and records its
 * id, parent folder id, name and display width.
 */
using ElriZa.Robin.ClauseLibrary;
using ElriZa.Robin.ClauseLibrary.Interfaces;
using ElriZa.Robin.PrismCommon;
using ElriZa.Services.Contracts.Model;
using Prism.Commands;
using Prism.Mvvm;
using System;
using System.Windows;

namespace ElriZa.Robin.ClauseLibrary
{
    public interface IBreadCrumbNode
    {
        IBreadCrumbNode Parent { get; set; }

        string Id { get; set; }

        String ParentFolderId { get; set; }

        string Name { get; set; }

        double Width { get; set; }
    }
}
