' Returns the localized billable or not-billable label. It resolves the culture from the host
' application type, then looks up one of two fixed resource keys, passing both the culture's
' resource set and the default set.
Imports System.Globalization
Imports System.Resources

Public Module LabelUtils
    Public Function GetBillableTextFromResourceFile(ByVal isBillable As Boolean, ByVal appType As HostApplicationTypes, ByVal resourceManager As ResourceManager) As String
        Dim cultureInfo As CultureInfo = Modules.Misc.LanguageUtils.GetCurrentCultureInfo(appType)
        Dim resourceSet As ResourceSet = Modules.Misc.LanguageUtils.GetResourceSet(resourceManager, cultureInfo)
        Dim defaultResourceSet As ResourceSet = Modules.Misc.LanguageUtils.GetDefaultResourceSet(resourceManager)
        Return Modules.Misc.LanguageUtils.GetResourceString(If(isBillable, "IsBillable_Billable_Label", "IsBillable_NotBillable_Label"), resourceSet, defaultResourceSet)
    End Function
End Module
