''' <summary>
''' One test for each operation, called as the web service calls it, through the example's host.
''' </summary>
Public Class OperationTests

    <Fact>
    Public Sub BookTicketOrderItems()
        ' Each test starts from a new Host and books before calling any operation that needs
        ' permissions, and the later assertions rely on that order of calls.
        Dim host As New Host()
        host.Book()
        ' Error code 0 is ErrorCodeEnum.NoError, because GetErrorInfo puts the enum value into the
        ' ErrorInformation it builds.
        Assert.All(host.Item.TicketItems, Sub(t) Assert.Equal(0, t.Confirmation.ErrorCode))
        ' SetConfirmation writes the access system's validation ids into ACReservationNumber,
        ' numbered 1 and 2 in item order.
        Assert.Equal({"1", "2"}, host.Item.TicketItems.Select(Function(t) t.ACReservationNumber))
        ' PSN-1 belongs to the first ticket item and PSN-2 to the second, and the other tests look
        ' permissions up by these serials.
        Assert.Equal({"PSN-1", "PSN-2"}, host.AccessSystem.Permissions.Select(Function(p) p.Item.G7PermissionId.Upid))
    End Sub

    <Fact>
    Public Sub CancelTicketOrderItem()
        Dim host As New Host()
        host.Book()
        ' An empty CancelationError array means both items were canceled, and both permissions
        ' then leave the access system.
        Assert.Empty(host.Service.CancelTicketOrderItem("R", host.Item))
        Assert.Empty(host.AccessSystem.Permissions)
    End Sub

    <Fact>
    Public Sub GetPermissions()
        Dim host As New Host()
        host.Book()
        ' The card holds only the first item, so only PSN-1 falls in the one-day window; the
        ' second item is held by a barcode.
        Dim p As Permission = Assert.Single(host.Service.GetPermissions("R", host.Card, Today, True, Today.AddDays(1), True, True))
        Assert.Equal("PSN-1", p.SerialNumber)
        Assert.Equal(7, p.ValidityCategoryId)
        ' ValidTo lies three days on, the same count as the PurchasedDays value sent at booking.
        Assert.Equal(Today.AddDays(3), p.ValidTo)
    End Sub

    <Fact>
    Public Sub GetPermission()
        Dim host As New Host()
        host.Book()
        Dim p As Permission = host.Service.GetPermission("R", "PSN-2")
        Assert.Equal("PSN-2", p.SerialNumber)
        ' With no entry recorded, IsUsed is false and the remaining amount equals the full three
        ' days.
        Assert.False(p.IsUsed)
        Assert.Equal(ValueUnitEnum.Days, p.ValueInfoList(0).Total.Unit)
        Assert.Equal(3, p.ValueInfoList(0).Remaining.Amount)
    End Sub

    <Fact>
    Public Sub CheckIdentifiersConsumptionStatus()
        Dim host As New Host()
        host.Book()
        ' Only PSN-1 gets an entry, so the statuses come back as Used then NotUsed, in the order
        ' the identifiers were asked for.
        host.AccessSystem.RecordEntry("PSN-1")
        Dim items As ConsumptionItem() = host.Service.CheckIdentifiersConsumptionStatus("R", New List(Of ConsumptionIdentifier) From {host.Identifier(0), host.Identifier(1)})
        Assert.Equal({PermissionStatusEnum.Used, PermissionStatusEnum.NotUsed}, items.Select(Function(i) i.Status))
        ' The reservation id reported is the identifier's own, not the permission serial.
        Assert.Equal("RES-T1", items(0).ReservationId)
    End Sub

    <Fact>
    Public Sub CheckOnlineStatus()
        Dim host As New Host()
        Dim location As AccessLocationItem = Assert.Single(host.Service.CheckOnlineStatus("R"))
        ' The host gives one location, and its id is the partner's company code.
        Assert.Equal(host.Partner.CompanyCode.Value, location.AccessLoccationId)
        Assert.True(location.SystemOnlineFlag)
        ' An access system that is reachable but offline still reports its location, with the flag
        ' false.
        host.AccessSystem.Online = False
        Assert.False(host.Service.CheckOnlineStatus("R")(0).SystemOnlineFlag)
        ' An unreachable access system yields an empty array rather than an error.
        Assert.Empty(New Host(False).Service.CheckOnlineStatus("R"))
    End Sub

    <Fact>
    Public Sub BlockPermissions()
        Dim host As New Host()
        host.Book()
        ' Blocking by serial alone, with no start, end or reason specified, succeeds and blocks
        ' PSN-2 only.
        Assert.Empty(host.Service.BlockPermissions("R", {New BlockPermissionCallItem With {.PermissionSerialNumber = "PSN-2"}}))
        Assert.True(host.AccessSystem.Permissions(1).IsBlocked)
        Assert.False(host.AccessSystem.Permissions(0).IsBlocked)
    End Sub

    <Fact>
    Public Sub UnblockPermissions()
        Dim host As New Host()
        host.Book()
        host.Service.BlockPermissions("R", {New BlockPermissionCallItem With {.PermissionSerialNumber = "PSN-2"}})
        ' Unblocking the same serial clears the block set by the previous call.
        Assert.Empty(host.Service.UnblockPermissions("R", {"PSN-2"}))
        Assert.False(host.AccessSystem.Permissions(1).IsBlocked)
    End Sub

    <Fact>
    Public Sub BlockIdentifications()
        Dim host As New Host()
        Dim item As New BlockIdentificationCallItem With {.Identification = host.Card}
        Assert.Empty(host.Service.BlockIdentifications("R", {item}))
        ' The blocked carrier is stored as this single string, built from the card's fields.
        Assert.Equal({"3 A1B2C3-7"}, host.AccessSystem.BlockedCarriers)
        ' Blocking the same card again gives one error with code 3, CouldNotFindPermission, and
        ' that error holds the very Identification instance passed in.
        Dim e As IdentificationError = Assert.Single(host.Service.BlockIdentifications("R", {item}))
        Assert.Same(host.Card, e.Identification)
        Assert.Equal(3, e.ErrorInformation.ErrorCode)
    End Sub

    <Fact>
    Public Sub UnblockIdentifications()
        Dim host As New Host()
        ' Unblocking a card that was not blocked gives code 4, NoDatacarrierIdentification.
        Assert.Equal(4, Assert.Single(host.Service.UnblockIdentifications("R", {host.Card})).ErrorInformation.ErrorCode)
        host.Service.BlockIdentifications("R", {New BlockIdentificationCallItem With {.Identification = host.Card}})
        Assert.Empty(host.Service.UnblockIdentifications("R", {host.Card}))
        Assert.Empty(host.AccessSystem.BlockedCarriers)
    End Sub

End Class
