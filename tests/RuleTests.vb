''' <summary>
''' The rules, branches and error paths the operations rest on, grouped by operation.
''' </summary>
Public Class BookingRules

    <Fact>
    Public Sub UncontrolledTicketAndItemWithoutIdentificationAreConfirmedWithoutRequest()
        Dim host As New Host()
        ' An uncontrolled ticket confirms every item with NoError, and nothing reaches the access
        ' system.
        host.Ticket.IsControlled.Value = False
        host.Book()
        Assert.All(host.Item.TicketItems, Sub(t) Assert.Equal(0, t.Confirmation.ErrorCode))
        Assert.Empty(host.AccessSystem.Permissions)

        ' In the second booking the ticket is controlled but the first item is booked without
        ' identification. That item gets no reservation number, and only the second item is sent,
        ' still with serial PSN-2.
        host.Ticket.IsControlled.Value = True
        host.Item.TicketItems(0).IsBookingWithoutIdentification = True
        host.Book()
        Assert.Null(host.Item.TicketItems(0).ACReservationNumber)
        Assert.Equal("PSN-2", Assert.Single(host.AccessSystem.Permissions).Item.G7PermissionId.Upid)
    End Sub

    <Fact>
    Public Sub SerialNumbersGoOnForOnePartnerAcrossServices()
        Dim host As New Host()
        host.Book()
        ' A second service over the same session goes on from 3, so the numbering is not held by
        ' the service instance.
        Dim second As New GWSDTAServiceHS2.GService(host.Session)
        second.BookTicketOrderItems("R", "O1", "S1", New List(Of TicketOrderItem) From {host.Item})
        Assert.Equal({"3", "4"}, host.Item.TicketItems.Select(Function(t) t.ACReservationNumber))
    End Sub

    <Fact>
    Public Sub UnreachableAccessSystemThrows()
        Dim host As New Host(False)
        ' An unreachable access system makes Book throw, yet the first item already carries error
        ' code 10061 when the exception leaves.
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() host.Book())
        Assert.Equal("Handshake server is not reachable", ex.Message)
        Assert.Equal(10061, host.Item.TicketItems(0).Confirmation.ErrorCode)
    End Sub

    <Fact>
    Public Sub RefusalOrUnreadableItemDoesNotThrow()
        Dim host As New Host()
        ' A blocked carrier and an unreadable barcode fail only their own items, and Book returns
        ' normally. The card item gets 3, CouldNotFindPermission, and the barcode item gets 99,
        ' MiscellaneousProcessingError.
        host.AccessSystem.BlockedCarriers.Add("3 A1B2C3-7")
        ' The stub barcode reader rejects text without exactly one hyphen, and this text has none.
        CType(host.Item.TicketItems(1).Identification, BarcodeIdentification).Identificator = "unreadable"
        host.Book()
        Assert.Equal(3, host.Item.TicketItems(0).Confirmation.ErrorCode)
        Assert.Equal(99, host.Item.TicketItems(1).Confirmation.ErrorCode)
    End Sub

    <Fact>
    Public Sub OrderItemAttributesWinAndB2BCodeIsSent()
        Dim host As New Host()
        ' Zone is set on both the order item (A) and the first ticket item (B). The order item's
        ' value is the one sent, while Seat, set only on the ticket item, passes through.
        host.Item.Attributes.Add(New StringAttribute With {.Key = "Zone", .Value = "A"})
        host.Item.TicketItems(0).Attributes.Add(New StringAttribute With {.Key = "Zone", .Value = "B"})
        host.Item.TicketItems(0).Attributes.Add(New StringAttribute With {.Key = "Seat", .Value = "12"})
        host.Book()
        Dim sent As GDTASaleAPI.OrderItemView = host.AccessSystem.Permissions(0).Item
        Assert.Equal("A", sent.Attributes("Zone").Value)
        Assert.Equal("12", sent.Attributes("Seat").Value)
        ' The booking also carries the B2B customer id K-100, and it carries the ticket's
        ' PurchasedDays value 3 as a DTA property.
        Assert.Equal("K-100", sent.G7B2BCustomerId)
        Assert.Equal("3", sent.DTAProperties("PurchasedDays").Value)
    End Sub

End Class

Public Class IdentificationRules

    <Fact>
    Public Sub BarcodeGivesSerialLuhnAndSymbology()
        Dim host As New Host()
        host.Book()
        ' The same item is booked twice, first as Code128 and then as QRCode, so two PSN-2
        ' permissions exist.
        CType(host.Item.TicketItems(1).Identification, BarcodeIdentification).Symbology = GDta.GDTAPersist.BarcodeSymbologyEnum.QRCode
        host.Book()
        Dim carriers = host.AccessSystem.Permissions.Where(Function(p) p.Item.G7PermissionId.Upid = "PSN-2").Select(Function(p) p.Item.DatacarrierId)
        ' The carrier text is the same for both bookings. Only the symbology differs, mapped to
        ' the matching SymbologyEnum value in booking order.
        Assert.All(carriers, Sub(c) Assert.Equal("Barcode 0050001234-4", c.ToString()))
        Assert.Equal({GDTASaleAPI.SymbologyEnum.Code128Symbology, GDTASaleAPI.SymbologyEnum.QRCodeSymbology}, carriers.Select(Function(c) c.Symbology))
    End Sub

    <Fact>
    Public Sub IdentificationOfNoKnownKindThrows()
        Dim host As New Host()
        ' With neither Barcode nor SerialNumber set, GetPersistIdentification returns Nothing.
        ' Unblocking then throws with the enum name as its message, unlike GetPermissions with no
        ' identification, which only logs a warning.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() host.Service.UnblockIdentifications("R", {New Identification()}))
        Assert.Equal("NoDatacarrierIdentification", ex.Message)
    End Sub

End Class

Public Class BlockingRules

    <Fact>
    Public Sub PastStartBecomesNowAndEndIsCappedAtOneYear()
        Dim host As New Host()
        host.Book()
        Dim before As Date = Now
        ' The start is five days back and the end two years ahead. The start becomes the moment of
        ' the call, and the end is capped at one year after it.
        host.Service.BlockPermissions("R", {New BlockPermissionCallItem With {.PermissionSerialNumber = "PSN-1",
            .ValidityStartDate = before.AddDays(-5), .ValidityStartDateSpecified = True, .ValidityEndDate = before.AddYears(2), .ValidityEndDateSpecified = True}})
        Dim blocked As GDTASaleAPI.BookedPermission = host.AccessSystem.Permissions(0)
        ' The ranges allow for the clock moving between before and the moment the call returns.
        Assert.InRange(blocked.BlockedFrom, before, Now)
        Assert.InRange(blocked.BlockedTo, before.AddYears(1), Now.AddYears(1))
    End Sub

    <Fact>
    Public Sub UnknownPermissionIsReportedWithoutRequest()
        Dim host As New Host(False)
        ' Even with an unreachable access system, an unknown serial comes back as one
        ' CouldNotFindPermission error instead of a throw. So the serial is checked before any
        ' request.
        Dim e As PermissionError = Assert.Single(host.Service.BlockPermissions("R", {New BlockPermissionCallItem With {.PermissionSerialNumber = "PSN-9"}}))
        Assert.Equal("PSN-9", e.PermissionSerialNumber)
        Assert.Equal("CouldNotFindPermission", e.ErrorInformation.ErrorMessage)
    End Sub

End Class

Public Class ReadingRules

    <Fact>
    Public Sub ValueInfoPicksDaysThenPointsThenTime()
        Dim host As New Host()
        ' Together with the host's PurchasedDays, PurchasedPoints 10 and PurchasedTime 5 give the
        ' ticket all three value properties.
        host.Ticket.Properties.Add(New GDta.GPublishedProperty With {.PKey = New GBString("PurchasedPoints"), .PValue = New GBString("10")})
        host.Ticket.Properties.Add(New GDta.GPublishedProperty With {.PKey = New GBString("PurchasedTime"), .PValue = New GBString("5")})
        host.Book()
        Dim sent As GDTASaleAPI.StringPropertyViewCollection = host.AccessSystem.Permissions(0).Item.DTAProperties
        Dim units As ValueUnitEnum() = {ValueUnitEnum.Days, ValueUnitEnum.Points, ValueUnitEnum.Trips}
        Dim keys As String() = {"PurchasedDays", "PurchasedPoints", "PurchasedTime"}
        For i As Integer = 0 To 2
            ' Each pass reads the permission, then deletes the matched key from the access
            ' system's stored view: Days wins while PurchasedDays exists, then Points, then Trips
            ' for PurchasedTime. Because editing that view changes the answer, GetPermission reads
            ' the properties sent at booking.
            Assert.Equal(units(i), Assert.Single(host.Service.GetPermission("R", "PSN-1").ValueInfoList).Total.Unit)
            sent.Remove(keys(i))
        Next
        ' Once none of the three keys is left, ValueInfoList is Nothing, not an empty array.
        Assert.Null(host.Service.GetPermission("R", "PSN-1").ValueInfoList)
    End Sub

    <Fact>
    Public Sub HistoryStartsWithSaleAndListsEachEntry()
        Dim host As New Host()
        host.Book()
        host.AccessSystem.RecordEntry("PSN-1")
        host.AccessSystem.RecordEntry("PSN-1")
        Dim p As Permission = host.Service.GetPermission("R", "PSN-1")
        Assert.True(p.IsUsed)
        ' Two entries against three purchased days leave 3 - 2 = 1 remaining.
        Assert.Equal(1, p.ValueInfoList(0).Remaining.Amount)
        ' History starts with one Sold entry, stamped with the order's insert date and using the
        ' serial as its id. One EnteredLocation follows for each recorded entry.
        Assert.Equal({UsageEnum.Sold, UsageEnum.EnteredLocation, UsageEnum.EnteredLocation}, p.HistoryList.Select(Function(h) h.Usage))
        Assert.Equal(host.Order.InsertDate.Value, p.HistoryList(0).UsageTime)
        Assert.Equal("PSN-1", p.HistoryList(0).Id)
    End Sub

    <Fact>
    Public Sub MissingIdentificationOrPermissionGivesNothingAndWarning()
        Dim host As New Host()
        ' A missing identification and an unknown serial each give Nothing rather than an
        ' exception.
        Assert.Null(host.Service.GetPermissions("R", Nothing, Nothing, False, Nothing, False, False))
        Assert.Null(host.Service.GetPermission("R", "PSN-9"))
        ' Each warning is written as type, colon, then message. The serial is appended in
        ' parentheses, as GLogMaker.GetStateWithId formats it.
        Assert.Equal({"Warning: NoDatacarrierIdentification", "Warning: CouldNotFindPermission (PSN-9)"}, host.Session.AuditLog)
    End Sub

End Class

Public Class ConsumptionAndCancelRules

    <Fact>
    Public Sub NonNumericReservationIdIsLoggedAndLeftOut()
        Dim host As New Host()
        Dim identifier As ConsumptionIdentifier = host.Identifier(0)
        identifier.ACReservationId = "x"
        ' A reservation id that isn't numeric is dropped from the result and logged as a warning
        ' that names it, and the call still returns normally.
        Assert.Empty(host.Service.CheckIdentifiersConsumptionStatus("R", New List(Of ConsumptionIdentifier) From {identifier}))
        Assert.Equal({"Warning: Invalid numeric reservation number (x)"}, host.Session.AuditLog)
    End Sub

    <Fact>
    Public Sub CancelWithNothingGivesOneNoPersistentOrderItemError()
        Dim host As New Host()
        ' A Nothing order item gives exactly one error, NoPersistentOrderItem.
        Dim e As CancelationError = Assert.Single(host.Service.CancelTicketOrderItem("R", Nothing))
        Assert.Equal("NoPersistentOrderItem", e.ErrorInformation.ErrorMessage)
    End Sub

    <Fact>
    Public Sub UsedPermissionComesBackAsCancelationError()
        Dim host As New Host()
        host.Book()
        host.AccessSystem.RecordEntry("PSN-1")
        ' With PSN-1 already used, cancel reports item T1 with reservation 1. PSN-1 stays booked
        ' while PSN-2 is removed.
        Dim e As CancelationError = Assert.Single(host.Service.CancelTicketOrderItem("R", host.Item))
        Assert.Equal("T1", e.TicketItemId)
        Assert.Equal("1", e.ReservationNumber)
        Assert.Equal("PSN-1", Assert.Single(host.AccessSystem.Permissions).Item.G7PermissionId.Upid)
    End Sub

End Class

Public Class FlowLogRules

    <Fact>
    Public Sub TracesAreStoredOnlyWithFlowLog()
        Dim host As New Host()
        host.Book()
        ' With IsFlowLog off, neither the booking nor the online check stores a flow line, because
        ' the location trace checks the flag itself.
        host.Service.CheckOnlineStatus("R")
        Assert.Empty(host.Session.FlowLog)

        host.Session.IsFlowLog = True
        host.Service.CancelTicketOrderItem("R", host.Item)
        ' With the flag on, canceling the two booked items stores four lines. Each comes from an
        ' overload taking a booker request id, so it reads R/ followed by a ticket item id, and
        ' each traced payload is serialized XML.
        Assert.Equal(4, host.Session.FlowLog.Count)
        Assert.All(host.Session.FlowLog, Sub(line) Assert.StartsWith("R/T", line))
        Assert.All(host.Session.FlowLog, Sub(line) Assert.Contains("<?xml version=""1.0"" encoding=""utf-8""?>", line))
    End Sub

End Class
