' Builds the service container once and stores it on ServiceLocator: MediatR handlers are scanned
' from this assembly and from the one holding PasteWithFieldsHandler, and automation services get
' the currency code and app options from settings.
Imports MediatR
Imports Microsoft.Extensions.DependencyInjection
Imports ElriZa.Services.DI
Imports BrilaTro
Imports BrilaTro.My

Public Class DependencyInjection

    Public Shared Sub Bootstrap()
        Dim oServiceProvider As IServiceCollection = New ServiceCollection()
        oServiceProvider.AddMediatR(Sub(cfg) cfg.RegisterServicesFromAssemblyContaining(GetType(DependencyInjection)))
        oServiceProvider.AddMediatR(Sub(cfg) cfg.RegisterServicesFromAssemblyContaining(GetType(PasteWithFieldsHandler)))
        oServiceProvider.AddAutomationServices(AutomationSettings.CurrencyCode, AutomationSettings.GetAppOptions())
        ServiceLocator.ServiceProvider = oServiceProvider.BuildServiceProvider()
    End Sub
End Class
