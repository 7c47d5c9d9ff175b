''' <summary>The service catalog and its pricing.</summary>
Public Class CatalogTests
    Private ReadOnly _dataManager As New AccountDataManager()

    <Fact>
    Public Sub InsertServiceStoresItWithItsPricing()
        Dim service = StoredService("Voice")

        ' The service is read back through a separate lookup, so every field and every price comes
        ' from storage rather than from the inserted object.
        Dim stored = _dataManager.GetServiceById(service.Id)

        Assert.Equal(Tuple.Create("SKU-Voice", "Voice", "Voice plan", "All of Voice", "QB-Voice", BillingCycle.Monthly, ServiceType.Recurring),
            Tuple.Create(stored.ProductId, stored.ServiceName, stored.DisplayText, stored.ServiceDescription, stored.QuickBooksProductId,
                stored.BillingCycle, stored.ServiceType))
        Assert.False(stored.IsDisabled)
        ' Pricing rows return in insertion order, each with its price, both descriptions, its
        ' count and its comparison operator.
        Assert.Equal({Tuple.Create(10.5D, "Base", "B1", 1, "="), Tuple.Create(8.25D, "Bulk", "B2", 10, ">=")},
            stored.ServicePricing.Select(Function(pricing) Tuple.Create(pricing.Price, pricing.PriceDescription, pricing.BSCDescription, pricing.Count, pricing.PricingOperator)))
        ' Other tests share the catalog, so this only checks that the new service appears among
        ' all services.
        Assert.Contains(service.Id, _dataManager.GetAllServices().Select(Function(catalogService) catalogService.Id))
    End Sub

    <Fact>
    Public Sub UpdateServiceStoresItsFieldsAndPricing()
        ' The inserted object is edited directly: its name, billing cycle, disabled flag, one
        ' existing price and one added price.
        Dim service = StoredService("Video")
        service.ServiceName = "Video HD"
        service.BillingCycle = BillingCycle.Yearly
        service.IsDisabled = True
        service.ServicePricing(0).Price = 12D
        service.ServicePricing.Add(New ServicePricing With {.Price = 6D, .PriceDescription = "Partner", .Count = 50, .PricingOperator = ">"})

        _dataManager.UpdateService(service)

        Dim stored = _dataManager.GetServiceById(service.Id)
        Assert.Equal(Tuple.Create("Video HD", BillingCycle.Yearly, True), Tuple.Create(stored.ServiceName, stored.BillingCycle, stored.IsDisabled))
        ' 12 replaces the first price, 8.25 is untouched and 6 is the new row. The update must
        ' therefore change existing pricing rows in place and append the new one.
        Assert.Equal({12D, 8.25D, 6D}, stored.ServicePricing.Select(Function(pricing) pricing.Price))
        Assert.Equal("Partner", stored.ServicePricing(2).PriceDescription)
    End Sub
End Class
