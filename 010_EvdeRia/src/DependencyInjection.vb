Imports Microsoft.Extensions.DependencyInjection
Imports ElriZa.Services.DI

''' <summary>
''' Registers the services of the automation (056's AddAutomationServices) and publishes them through
''' ServiceLocator, as the Word and Outlook add-ins do.
''' </summary>
Public Class DependencyInjection
    Public Shared Sub Bootstrap()
        Dim collection As New ServiceCollection
        collection.AddAutomationServices(BrilaTro.My.AutomationSettings.CurrencyCode, BrilaTro.My.AutomationSettings.GetAppOptions)
        ServiceLocator.ServiceProvider = collection.BuildServiceProvider()
    End Sub
End Class
