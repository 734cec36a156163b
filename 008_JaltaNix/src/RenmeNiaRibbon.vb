' Adds two private Boolean flags to the partial ribbon class, each explicitly starting as False.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Tools.Ribbon


Imports ElriZa.Services.Contracts
Imports ElriZa.Robin
Imports ElriZa.Services

Imports JaltaNix.Resources
Imports System

Partial Public Class RenmeNiaRibbon

    Private _robinOpened As Boolean = False
    Private _controlsShouldBeEnabled As Boolean = False

End Class
