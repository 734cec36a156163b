Imports System.Reflection
Imports System.Xml.Linq
Imports Microsoft.Office.Core
Imports Xunit

' The ribbon Office loads: GetCustomUI gives one XML document per Outlook window, and every callback it names must be a
' public method of the ribbon with the parameter Office passes, or Office drops the whole document.
Public Class RibbonXmlTests

    Private Shared ReadOnly Callbacks As String() = {"onAction", "getLabel", "getVisible", "getEnabled", "getImage"}

    <Fact>
    Public Sub EachWindowsRibbonNamesOnlyCallbacksTheRibbonHolds()
        Dim ribbon As IRibbonExtensibility = New DalvaZa.RenmeNiaRibbon()
        For Each ribbonId In DalvaZaHost.OutlookHost.RibbonIds
            Dim xml = XDocument.Parse(ribbon.GetCustomUI(ribbonId))
            Assert.Equal("Ribbon_Load", CStr(xml.Root.Attribute("onLoad")))
            Dim ids = xml.Descendants().Select(Function(e) CStr(e.Attribute("id"))).Where(Function(id) id IsNot Nothing).ToList()
            Assert.Equal(ids.Count, ids.Distinct().Count())
            For Each element In xml.Descendants()
                For Each attribute In Callbacks
                    Dim name = CStr(element.Attribute(attribute))
                    If name Is Nothing Then Continue For
                    Dim method = GetType(DalvaZa.RenmeNiaRibbon).GetMethod(name, BindingFlags.Instance Or BindingFlags.Public)
                    Assert.True(method IsNot Nothing, $"{ribbonId}: {element.Attribute("id")} names {attribute}={name}, which the ribbon lacks")
                    Assert.Equal(GetType(IRibbonControl), method.GetParameters().Single().ParameterType)
                    If attribute = "getLabel" Then Assert.Equal(GetType(String), method.ReturnType)
                    If attribute = "getVisible" OrElse attribute = "getEnabled" Then Assert.Contains(method.ReturnType, {GetType(Boolean), GetType(Object)})
                Next
            Next
        Next
    End Sub

    <Fact>
    Public Sub AWindowWithoutAnAddInRibbonGetsNone()
        Dim ribbon As IRibbonExtensibility = New DalvaZa.RenmeNiaRibbon()
        Assert.Equal("", ribbon.GetCustomUI("Microsoft.Outlook.Contact"))
    End Sub

End Class
