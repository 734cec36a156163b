' Builds the service container once at startup from the configured currency code and app options,
' publishes the provider through ServiceLocator, then preloads the address book.
Imports Microsoft.Extensions.DependencyInjection
Imports ElriZa.Services.DI

Public Class DependencyInjection
    Public Shared Sub Bootstrap()
        Dim collection As New ServiceCollection
        collection.AddAutomationServices(BrilaTro.My.AutomationSettings.CurrencyCode, BrilaTro.My.AutomationSettings.GetAppOptions)
        ServiceLocator.ServiceProvider = collection.BuildServiceProvider()
        Dim service As New ElriZa.Robin.Facade.UIApplicationFacadeService
        service.PreLoadAddressBook()
    End Sub
End Class
