Imports MediatR
Imports Microsoft.Extensions.DependencyInjection
Imports ElriZa.Services.DI

''' <summary>
''' Registers the services of the automation (056's AddAutomationServices, which also registers the events, content
''' and Robin services) and publishes them through ServiceLocator, as the Outlook add-in and the utility do.
''' </summary>
Public Class DependencyInjection
    Public Shared Sub Bootstrap()
        Dim collection As New ServiceCollection
        ' 007's MediatR handlers (UpdateFieldsHandler, ...) answer the document builder's events, as 028 registers them.
        collection.AddMediatR(Sub(cfg) cfg.RegisterServicesFromAssemblyContaining(GetType(BrilaTro.UpdateFieldsHandler)))
        collection.AddAutomationServices(BrilaTro.My.AutomationSettings.CurrencyCode, BrilaTro.My.AutomationSettings.GetAppOptions)
        ServiceLocator.ServiceProvider = collection.BuildServiceProvider()
    End Sub
End Class
